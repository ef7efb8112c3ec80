' Plain record linking a product, by both IdProducto and CodigoProducto, to an IdSucursal. It has
' three integer levels and audit fields, and nothing here relates the three levels to each other.
Namespace Models
    Public Class SucursalProductoSyncModel
        Public Property IdSucursalProducto As Integer
        ''' <summary>
        ''' Fecha is a non-nullable Date, so an unset value reads as the Date default, not Nothing.
        ''' </summary>
        Public Property Fecha As Date
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property Maximo As Integer
        Public Property Medio As Integer
        Public Property Minimo As Integer
        Public Property FechaCreacion As Date?
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
End Namespace
