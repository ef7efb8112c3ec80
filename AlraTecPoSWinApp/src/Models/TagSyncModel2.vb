' Property-only data holder with no logic; new instances start with zero integers, False, the
' default Date and Nothing strings.
Namespace Models
Public Class TagSyncModel2

    Public Property IdTag() As Integer
    Public Property IdPedido() As Integer
    Public Property RecepcionEnSucursal() As Boolean
    Public Property CantidadRecibidaEnSucursal() As Integer
    Public Property FechaRecepcion() As Date
    Public Property FechaRecepcionTxt() As String
    Public Property UsuarioRecepcion() As String

End Class
End Namespace
