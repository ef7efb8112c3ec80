' What the Web API's sync/getAllListasPrecios route sends, with the members the WinApp reads (same JSON names).
Namespace Models
    ''' <summary>
    ''' The three lists are tied together only by shared keys: product rows and branch rows point to
    ''' their price list through IdListaPrecio.
    ''' </summary>
    Public Class AllListaPrecioSyncModel
        Public Property AllListaPrecio As List(Of ListaPrecioSyncModel)
        Public Property AllListaPrecioProducto As List(Of ListaPrecioProductoSyncModel)
        Public Property AllListaPrecioSucursal As List(Of ListaPrecioSucursalSyncModel)
    End Class

    Public Class ListaPrecioSyncModel
        Public Property IdListaPrecio As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        ''' <summary>
        ''' FechaInicial and FechaFinal are not nullable, so an unset value is Date.MinValue rather
        ''' than Nothing. Only FechaEdicion can be absent.
        ''' </summary>
        Public Property FechaInicial As DateTime
        Public Property FechaFinal As DateTime
        Public Property FechaCreacion As DateTime
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
    End Class

    Public Class ListaPrecioProductoSyncModel
        Public Property IdListaPrecioProducto As Integer
        Public Property IdListaPrecio As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        ''' <summary>
        ''' The price is a Double, and CodigoProducto carries the product code next to the Integer
        ''' IdProducto.
        ''' </summary>
        Public Property PrecioLista As Double
    End Class

    Public Class ListaPrecioSucursalSyncModel
        Public Property IdListaPrecioSucursal As Integer
        Public Property IdListaPrecio As Integer
        ''' <summary>
        ''' IdSucursal is a String, unlike the Integer list and product keys in this file.
        ''' </summary>
        Public Property IdSucursal As String
    End Class
End Namespace
