''' <summary>
''' Data holder for one inventory header with a required Fecha and FechaCreacion, nullable edit,
''' inventory and sync stamps, and a nullable Sync flag and IdSync. String ids sit beside
''' Overridable references of the matching types. The SucursalInventarioProducto collection starts
''' as an empty HashSet, so lines can be added to a new instance without first creating the set.
''' </summary>
Public Class SucursalInventario
    Public Property IdSucursalInventario As Integer
    Public Property IdTipoInventario As String
    Public Property Fecha As Date
    Public Property IdSucursal As String
    Public Property IdAlmacen As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As DateTime?
    Public Property UsuarioEdicion As String
    Public Property FechaInventario As DateTime?
    Public Property Sync As Boolean?
    Public Property FechaSync As DateTime?
    Public Property IdSync As Integer?

    Public Overridable Property Almacen As Almacen
    Public Overridable Property Status As Status
    Public Overridable Property TipoInventario As TipoInventario
    Public Overridable Property SucursalInventarioProducto As ICollection(Of SucursalInventarioProducto) = New HashSet(Of SucursalInventarioProducto)
    Public Overridable Property Sucursal As Sucursal

End Class
