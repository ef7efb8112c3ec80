' Plain settable record with no logic.
Namespace Models
Public Class TokenModel
    Public Property Token As String
    ''' <summary>
    ''' Kept apart from Fecha; nothing keeps the two consistent.
    ''' </summary>
    Public Property FechaTxt As String
    Public Property Fecha As Date
    Public Property IdUsuario As Integer
    Public Property Usuario As String
    Public Property IP As String
    Public Property DeviceId As String
    ''' <summary>
    ''' False unless set.
    ''' </summary>
    Public Property Valido As Boolean
End Class
End Namespace
