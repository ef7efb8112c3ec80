''' <summary>
''' Holds a device's numeric id, number, UUID text and name.
''' </summary>
Public Class Dispositivo

    Public Property IdDispositivo As Integer
    Public Property NumeroDispositivo As Integer
    Public Property UUID As String
    Public Property Nombre As String

End Class
