''' <summary>
''' Holds one branch record as plain data with no logic or validation: string identifiers, nullable
''' ordering values, contact and address fields, map coordinates, audit fields and integer counters,
''' plus references and collections of related records. Each `Id*` string sits beside a matching
''' object property, such as `IdAlmacen` with `Almacen`, but nothing links them, so setting one
''' leaves the other unchanged. Every collection starts as an empty `HashSet`, so callers can add
''' items without a null check, while single references start as `Nothing`. The `Overridable`
''' members let a derived class override them.
''' </summary>
Public Class Sucursal

    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property IdConcesion As String
    Public Property IdAlmacen As String
    Public Property IdStatus As String
    Public Property IdTipoSucursal As String
    Public Property IdRutaConfiguracion As String
    Public Property Orden As Nullable(Of Integer)
    Public Property OrdenRuta As Nullable(Of Integer)
    Public Property OrdenWeb As Nullable(Of Integer)
    Public Property PedidoColumnIndex As String
    Public Property Ticket As Integer
    Public Property TicketCodigo As String
    Public Property Domicilio As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property HorarioTxt As String
    Public Property IdZona As String
    Public Property Lat As Nullable(Of Double)
    Public Property Lng As Nullable(Of Double)
    Public Property Zoom As Nullable(Of Integer)
    Public Property ColorHEX As String
    Public Property VentaMovil As Nullable(Of Boolean)
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property PalabraClave1 As String
    Public Property PalabraClave2 As String
    Public Property TraspasoSucursal2 As Integer
    Public Property Baja As Integer
    Public Property Factura As Integer
    Public Property Cliente As Integer
    Public Property Calle As String
    Public Property NumeroInterior As String
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property IdMunicipio As String
    Public Property IdEstado As String
    Public Property IdPais As String
    Public Property NumeroExterior As String
    Public Property Alta As Integer
    Public Property Email As String
    Public Property EmailPassword As String
    Public Property EmailFacturas As String
    Public Property Pedido1 As Integer
    Public Property StockSugerido1 As Integer

    Public Overridable Property Almacen As Almacen
    Public Overridable Property CajaApertura As ICollection(Of CajaApertura) = New HashSet(Of CajaApertura)
    Public Overridable Property CajaCorte As ICollection(Of CajaCorte) = New HashSet(Of CajaCorte)
    Public Overridable Property Concesion As Concesion
    Public Overridable Property [Error] As ICollection(Of [Error]) = New HashSet(Of [Error])
    Public Overridable Property ListaPrecioSucursal As ICollection(Of ListaPrecioSucursal) = New HashSet(Of ListaPrecioSucursal)
    Public Overridable Property Pedido As ICollection(Of Pedido) = New HashSet(Of Pedido)
    Public Overridable Property PedidoProducto As ICollection(Of PedidoProducto) = New HashSet(Of PedidoProducto)
    Public Overridable Property PromocionSucursal As ICollection(Of PromocionSucursal) = New HashSet(Of PromocionSucursal)
    Public Overridable Property RutaConfiguracion As RutaConfiguracion
    Public Overridable Property Status As Status
    Public Overridable Property TipoSucursal As TipoSucursal
    Public Overridable Property TipoZona As TipoZona
    Public Overridable Property SucursalCaja As ICollection(Of SucursalCaja) = New HashSet(Of SucursalCaja)
    Public Overridable Property SucursalConfiguracion As ICollection(Of SucursalConfiguracion) = New HashSet(Of SucursalConfiguracion)
    Public Overridable Property SucursalInventario As ICollection(Of SucursalInventario) = New HashSet(Of SucursalInventario)
    Public Overridable Property SucursalProducto As ICollection(Of SucursalProducto) = New HashSet(Of SucursalProducto)
    Public Overridable Property TraspasoCV As ICollection(Of TraspasoCV) = New HashSet(Of TraspasoCV)
    Public Overridable Property SucursalMovimiento As ICollection(Of SucursalMovimiento) = New HashSet(Of SucursalMovimiento)
    Public Overridable Property SucursalMovimiento1 As ICollection(Of SucursalMovimiento) = New HashSet(Of SucursalMovimiento)
    Public Overridable Property SucursalMovimiento2 As ICollection(Of SucursalMovimiento) = New HashSet(Of SucursalMovimiento)
    Public Overridable Property TraspasoSucursal1 As ICollection(Of TraspasoSucursal) = New HashSet(Of TraspasoSucursal)
    Public Overridable Property TraspasoSucursal21 As ICollection(Of TraspasoSucursal) = New HashSet(Of TraspasoSucursal)
    Public Overridable Property Baja1 As ICollection(Of Baja) = New HashSet(Of Baja)
    Public Overridable Property TraspasoPT As ICollection(Of TraspasoPT) = New HashSet(Of TraspasoPT)
    Public Overridable Property CodigoPostal1 As CodigoPostal
    Public Overridable Property Colonia As Colonia
    Public Overridable Property Estado As Estado
    Public Overridable Property Municipio As Municipio
    Public Overridable Property Pais As Pais
    Public Overridable Property Alta1 As ICollection(Of Alta) = New HashSet(Of Alta)
    Public Overridable Property PromocionCodigo As ICollection(Of PromocionCodigo) = New HashSet(Of PromocionCodigo)
    Public Overridable Property CarritoProducto As ICollection(Of CarritoProducto) = New HashSet(Of CarritoProducto)
    Public Overridable Property Carrito As ICollection(Of Carrito) = New HashSet(Of Carrito)
    Public Overridable Property SucursalPedido As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property ListaPuntosSucursal As ICollection(Of ListaPuntosSucursal) = New HashSet(Of ListaPuntosSucursal)
    Public Overridable Property PromocionPuntosCodigo As ICollection(Of PromocionPuntosCodigo) = New HashSet(Of PromocionPuntosCodigo)
    Public Overridable Property PromocionPuntosSucursal As ICollection(Of PromocionPuntosSucursal) = New HashSet(Of PromocionPuntosSucursal)
    Public Overridable Property VentaPuntos As ICollection(Of VentaPuntos) = New HashSet(Of VentaPuntos)
    Public Overridable Property StockSugerido As ICollection(Of StockSugerido) = New HashSet(Of StockSugerido)
    Public Overridable Property Factura1 As ICollection(Of Factura) = New HashSet(Of Factura)
    Public Overridable Property Venta As ICollection(Of Venta) = New HashSet(Of Venta)
    Public Overridable Property Existencia As ICollection(Of Existencia) = New HashSet(Of Existencia)

End Class
