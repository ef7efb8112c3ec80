''' <summary>
''' Data holder for one inventory line, tied to its header by both IdSucursalInventario and a
''' SucursalInventario reference, whose type holds a collection of these lines. It stores
''' CantidadExistencias and CantidadInventario side by side but never compares them. An unset Date
''' field keeps DateTime.MinValue.
''' </summary>
Public Class SucursalInventarioProducto
    Public Property IdSucursalInventarioProducto As Integer
    Public Property IdSucursalInventario As Integer
    Public Property Fecha As Date
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property IdStatus As String
    Public Property CantidadExistencias As Integer
    Public Property CantidadInventario As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As DateTime?
    Public Property UsuarioEdicion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As DateTime?
    Public Property IdSync As Integer?

    Public Overridable Property Status As Status
    Public Overridable Property SucursalInventario As SucursalInventario
    Public Overridable Property Producto As Producto

End Class
