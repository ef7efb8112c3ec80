' Auto-properties for one record, with no logic: its own key is an integer, while IdSucursal is a
' string.
Namespace Models
    Public Class SucursalCajaSyncModel
        Public Property IdSucursalCaja As Integer
        Public Property IdSucursal As String
        Public Property Nombre As String
        Public Property IdStatus As String
        ''' <summary>
        ''' Nullable, so a missing creation or edit date stays Nothing instead of the Date default.
        ''' </summary>
        Public Property FechaCreacion As Date?
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
End Namespace
