''' <summary>
''' Records one key press with its time, ticket, key code and key.
''' </summary>
Public Class LogKeyPressed
    Public Property IdLogKeyPressed As Int32
    Public Property Fecha As DateTime
    Public Property Ticket As String
    Public Property KeyCode As String
    Public Property Key As String

End Class
