''' <summary>
''' Holds one status record (its identifier, name, ordering values, chart color and text, and
''' creation and edit audit fields) together with collections of the many kinds of records linked to
''' it. The constructor fills every collection with an empty HashSet, so a newly built Status can
''' take added items without a Nothing check, though any later assignment can still replace a set.
''' Tag and Tag1, and Venta and Venta1, are separate collections of the same type, so adding to one
''' leaves the other unchanged. The collections are Overridable, so a derived class may replace
''' their accessors. Orden2 and FechaEdicion are nullable, while Orden and FechaCreacion always
''' carry a value.
''' </summary>
Public Class Status
    Public Sub New()
        Me.ListaPrecio = New HashSet(Of ListaPrecio)
        Me.SucursalInventario = New HashSet(Of SucursalInventario)
        Me.SucursalInventarioProducto = New HashSet(Of SucursalInventarioProducto)
        Me.PedidoProducto = New HashSet(Of PedidoProducto)
        Me.SucursalProducto = New HashSet(Of SucursalProducto)
        Me.Pedido = New HashSet(Of Pedido)
        Me.SucursalCaja = New HashSet(Of SucursalCaja)
        Me.CajaApertura = New HashSet(Of CajaApertura)
        Me.CajaCorte = New HashSet(Of CajaCorte)
        Me.ProductoWeb = New HashSet(Of ProductoWeb)
        Me.TraspasoCV = New HashSet(Of TraspasoCV)
        Me.Sucursal = New HashSet(Of Sucursal)
        Me.TraspasoSucursal = New HashSet(Of TraspasoSucursal)
        Me.Baja = New HashSet(Of Baja)
        Me.TraspasoPT = New HashSet(Of TraspasoPT)
        Me.Cliente = New HashSet(Of Cliente)
        Me.Alta = New HashSet(Of Alta)
        Me.Promocion = New HashSet(Of Promocion)
        Me.ListaPuntos = New HashSet(Of ListaPuntos)
        Me.PromocionPuntos = New HashSet(Of PromocionPuntos)
        Me.UsuarioWeb = New HashSet(Of UsuarioWeb)
        Me.Producto = New HashSet(Of Producto)
        Me.Tag = New HashSet(Of Tag)
        Tag1 = New HashSet(Of Tag)
        Me.Factura = New HashSet(Of Factura)
        Me.Venta = New HashSet(Of Venta)
        Venta1 = New HashSet(Of Venta)
        Me.Usuario = New HashSet(Of Usuario)
        Me.Aviso = New HashSet(Of Aviso)
    End Sub

    Public Property IdStatus As String
    Public Property Nombre As String
    Public Property Entidad As String
    Public Property Orden As Integer
    Public Property Orden2 As Integer?
    Public Property ChartColor As String
    Public Property ChartTexto As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String

    Public Overridable Property ListaPrecio As ICollection(Of ListaPrecio)
    Public Overridable Property SucursalInventario As ICollection(Of SucursalInventario)
    Public Overridable Property SucursalInventarioProducto As ICollection(Of SucursalInventarioProducto)
    Public Overridable Property PedidoProducto As ICollection(Of PedidoProducto)
    Public Overridable Property SucursalProducto As ICollection(Of SucursalProducto)
    Public Overridable Property Pedido As ICollection(Of Pedido)
    Public Overridable Property SucursalCaja As ICollection(Of SucursalCaja)
    Public Overridable Property CajaApertura As ICollection(Of CajaApertura)
    Public Overridable Property CajaCorte As ICollection(Of CajaCorte)
    Public Overridable Property ProductoWeb As ICollection(Of ProductoWeb)
    Public Overridable Property TraspasoCV As ICollection(Of TraspasoCV)
    Public Overridable Property Sucursal As ICollection(Of Sucursal)
    Public Overridable Property TraspasoSucursal As ICollection(Of TraspasoSucursal)
    Public Overridable Property Baja As ICollection(Of Baja)
    Public Overridable Property TraspasoPT As ICollection(Of TraspasoPT)
    Public Overridable Property Cliente As ICollection(Of Cliente)
    Public Overridable Property Alta As ICollection(Of Alta)
    Public Overridable Property Promocion As ICollection(Of Promocion)
    Public Overridable Property ListaPuntos As ICollection(Of ListaPuntos)
    Public Overridable Property PromocionPuntos As ICollection(Of PromocionPuntos)
    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb)
    Public Overridable Property Producto As ICollection(Of Producto)
    Public Overridable Property Tag As ICollection(Of Tag)
    Public Overridable Property Tag1 As ICollection(Of Tag)
    Public Overridable Property Factura As ICollection(Of Factura)
    Public Overridable Property Venta As ICollection(Of Venta)
    Public Overridable Property Venta1 As ICollection(Of Venta)
    Public Overridable Property Usuario As ICollection(Of Usuario)
    Public Overridable Property Aviso As ICollection(Of Aviso)
End Class
