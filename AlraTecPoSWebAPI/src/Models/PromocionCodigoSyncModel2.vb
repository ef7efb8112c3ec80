' Holds one promotion code record as plain properties: integer ids for the code and its promotion,
' Codigo and IdSucursal as text, a nullable Usado flag, and use, creation and edit dates kept as
' strings beside user names.
Namespace Models
Public Class PromocionCodigoSyncModel2

    Public Property IdPromocionCodigo As Integer
    Public Property IdPromocion As Integer
    Public Property Codigo As String
    Public Property IdSucursal As String
    ''' <summary>
    ''' Nullable, so a record can have no Usado value at all, which stays distinct from False.
    ''' </summary>
    Public Property Usado As Boolean?
    Public Property FechaUsoTxt As String
    Public Property UsuarioUso As String
    Public Property FechaCreacionTxt As String
    Public Property UsuarioCreacion As String
    Public Property FechaEdicionTxt As String
    Public Property UsuarioEdicion As String
End Class
End Namespace
