''' <summary>
''' Holds one product's stock record for a branch, keeping the server's count and the branch's count
''' side by side, plus creation and edit audit fields.
''' </summary>
Public Class Existencia
    Public Property IdExistencia As Integer
    Public Property IdSucursal As String
    Public Property ExistenciasServidor As Integer
    Public Property ExistenciasSucursal As Integer
    Public Property Fecha As DateTime
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Unlike FechaCreacion, the edit date may be Nothing.
    ''' </summary>
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String

    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Producto As Producto
End Class
