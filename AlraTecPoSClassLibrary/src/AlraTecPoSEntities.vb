' Exposes an Entity Framework 6 database-first context whose sets cover the point-of-sale model,
' from catalogues and SAT fiscal codes to sales, transfers, promotions and stock. The caller picks
' a connection string by its configuration name, either a name it supplies or the default entry.
' EF then reads the table mapping from the model metadata carried in that string. Building the
' model from the classes is refused at runtime, so every set must match an entity already
' described in that metadata. Queries and saves go through the DbSet properties and the
' SaveChanges inherited from DbContext.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

''' <summary>
''' The context tracks every entity it loads or adds until it is disposed, and DbContext is not
''' thread-safe. Keep one instance per unit of work and dispose it, for example with a Using block.
''' </summary>
Public Class AlraTecPoSEntities
    Inherits DbContext

    ''' <summary>
    ''' Lets the same assembly reach different databases by choosing the configuration entry at
    ''' runtime. For example, cnxName "PosLocal" resolves to the connectionStrings entry named
    ''' PosLocal.
    ''' </summary>
    Public Sub New(cnxName As String)
        ' The "name=" prefix makes EF treat the argument only as a configuration key. A missing
        ' entry therefore raises an error instead of falling back to a database named by
        ' convention. A Nothing cnxName concatenates to "name=" and fails the same way.
        MyBase.New("name=" + cnxName)
    End Sub

    ''' <summary>
    ''' Uses the configuration entry keyed "AlraTecPoSEntities". That entry must be an Entity
    ''' Framework connection string carrying the model metadata, for the reason given on
    ''' OnModelCreating.
    ''' </summary>
    Public Sub New()
        MyBase.New("name=AlraTecPoSEntities")
    End Sub

    ''' <summary>
    ''' EF calls this only when it has to build the model from the entity classes. With a metadata
    ''' connection string the model comes from the mapping files, so this is never reached. Throwing
    ''' UnintentionalCodeFirstException makes a plain or mistyped connection string fail at once,
    ''' rather than letting EF infer its own model and possibly create or mismatch tables.
    ''' </summary>
    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        Throw New UnintentionalCodeFirstException()
    End Sub

    ''' <summary>
    ''' EF assigns each of these properties when the context is constructed, because they have
    ''' public setters, so none is Nothing on a live context. Each set's table and columns come from
    ''' the model metadata, not from the property name. The type argument must be an entity type of
    ''' that model, or the first use of the set fails. Overridable lets a subclass supply its own
    ''' sets, such as in-memory ones.
    ''' </summary>
    Public Overridable Property UsuarioPerfil As DbSet(Of UsuarioPerfil)
    Public Overridable Property Log As DbSet(Of Log)
    Public Overridable Property Status As DbSet(Of Status)
    Public Overridable Property Dispositivo As DbSet(Of Dispositivo)
    Public Overridable Property Fecha As DbSet(Of Fecha)
    Public Overridable Property ListaPrecio As DbSet(Of ListaPrecio)
    Public Overridable Property ListaPrecioSucursal As DbSet(Of ListaPrecioSucursal)
    Public Overridable Property PromocionSucursal As DbSet(Of PromocionSucursal)
    Public Overridable Property TipoPromocion As DbSet(Of TipoPromocion)
    Public Overridable Property TipoPublico As DbSet(Of TipoPublico)
    Public Overridable Property Almacen As DbSet(Of Almacen)
    Public Overridable Property TipoAlmacen As DbSet(Of TipoAlmacen)
    Public Overridable Property TipoPago As DbSet(Of TipoPago)
    Public Overridable Property TipoSucursal As DbSet(Of TipoSucursal)
    Public Overridable Property VentaPago As DbSet(Of VentaPago)
    Public Overridable Property TipoMovimiento As DbSet(Of TipoMovimiento)
    Public Overridable Property TipoProceso As DbSet(Of TipoProceso)
    Public Overridable Property SucursalInventario As DbSet(Of SucursalInventario)
    Public Overridable Property TipoInventario As DbSet(Of TipoInventario)
    Public Overridable Property SucursalInventarioProducto As DbSet(Of SucursalInventarioProducto)
    Public Overridable Property Categoria As DbSet(Of Categoria)
    Public Overridable Property PedidoProducto As DbSet(Of PedidoProducto)
    Public Overridable Property ListaPrecioProducto As DbSet(Of ListaPrecioProducto)
    Public Overridable Property TipoConfiguracion As DbSet(Of TipoConfiguracion)
    Public Overridable Property Configuracion As DbSet(Of Configuracion)
    Public Overridable Property SucursalProducto As DbSet(Of SucursalProducto)
    Public Overridable Property SucursalConfiguracion As DbSet(Of SucursalConfiguracion)
    ''' <summary>
    ''' Error is a reserved word in Visual Basic, so the property and its type are both bracketed
    ''' here. After a dot, as in context.Error, the brackets can be omitted.
    ''' </summary>
    Public Overridable Property [Error] As DbSet(Of [Error])
    Public Overridable Property SATMetodoPago As DbSet(Of SATMetodoPago)
    Public Overridable Property SATMoneda As DbSet(Of SATMoneda)
    Public Overridable Property SATUsoCFDI As DbSet(Of SATUsoCFDI)
    Public Overridable Property SATProductoServicio As DbSet(Of SATProductoServicio)
    Public Overridable Property SATUnidad As DbSet(Of SATUnidad)
    Public Overridable Property Pedido As DbSet(Of Pedido)
    Public Overridable Property TipoPedido As DbSet(Of TipoPedido)
    Public Overridable Property TipoTurno As DbSet(Of TipoTurno)
    Public Overridable Property Sync As DbSet(Of Sync)
    Public Overridable Property Concesion As DbSet(Of Concesion)
    Public Overridable Property RutaConfiguracion As DbSet(Of RutaConfiguracion)
    Public Overridable Property RutaConfiguracionCamion As DbSet(Of RutaConfiguracionCamion)
    Public Overridable Property RutaConfiguracionDetalle As DbSet(Of RutaConfiguracionDetalle)
    Public Overridable Property Camion As DbSet(Of Camion)
    Public Overridable Property Chofer As DbSet(Of Chofer)
    Public Overridable Property Archivo As DbSet(Of Archivo)
    Public Overridable Property SucursalCaja As DbSet(Of SucursalCaja)
    Public Overridable Property TipoVenta As DbSet(Of TipoVenta)
    Public Overridable Property CajaApertura As DbSet(Of CajaApertura)
    Public Overridable Property CajaCorte As DbSet(Of CajaCorte)
    Public Overridable Property SucursalActiva As DbSet(Of SucursalActiva)
    Public Overridable Property TipoZona As DbSet(Of TipoZona)
    Public Overridable Property TipoDevolucion As DbSet(Of TipoDevolucion)
    Public Overridable Property TipoDevolucionCategoria As DbSet(Of TipoDevolucionCategoria)
    Public Overridable Property TipoFrecuencia As DbSet(Of TipoFrecuencia)
    Public Overridable Property TipoLineaEmpaque As DbSet(Of TipoLineaEmpaque)
    Public Overridable Property TipoLineaPanificacion As DbSet(Of TipoLineaPanificacion)
    Public Overridable Property TipoRuta As DbSet(Of TipoRuta)
    Public Overridable Property TipoSabor As DbSet(Of TipoSabor)
    Public Overridable Property TipoTamano As DbSet(Of TipoTamano)
    Public Overridable Property Version As DbSet(Of Version)
    Public Overridable Property ProductoWeb As DbSet(Of ProductoWeb)
    Public Overridable Property TipoSegmento As DbSet(Of TipoSegmento)
    Public Overridable Property ProductoWebTamano As DbSet(Of ProductoWebTamano)
    Public Overridable Property PromocionCategoria As DbSet(Of PromocionCategoria)
    Public Overridable Property PromocionProducto As DbSet(Of PromocionProducto)
    Public Overridable Property PromocionSegmento As DbSet(Of PromocionSegmento)
    Public Overridable Property TipoCompraDescuento As DbSet(Of TipoCompraDescuento)
    Public Overridable Property TipoCatProdSeg As DbSet(Of TipoCatProdSeg)
    Public Overridable Property TraspasoCV As DbSet(Of TraspasoCV)
    Public Overridable Property TraspasoCVProducto As DbSet(Of TraspasoCVProducto)
    Public Overridable Property ProductoKit As DbSet(Of ProductoKit)
    ''' <summary>
    ''' EF does not depend on the order of these properties, so a new set can be placed anywhere in
    ''' the list.
    ''' </summary>
    Public Overridable Property Sucursal As DbSet(Of Sucursal)
    Public Overridable Property CategoriaWeb As DbSet(Of CategoriaWeb)
    Public Overridable Property TraspasoSucursalProducto As DbSet(Of TraspasoSucursalProducto)
    Public Overridable Property SucursalMovimiento As DbSet(Of SucursalMovimiento)
    Public Overridable Property TraspasoSucursal As DbSet(Of TraspasoSucursal)
    Public Overridable Property Baja As DbSet(Of Baja)
    Public Overridable Property TipoBaja As DbSet(Of TipoBaja)
    Public Overridable Property BajaProducto As DbSet(Of BajaProducto)
    Public Overridable Property TraspasoPT As DbSet(Of TraspasoPT)
    Public Overridable Property TraspasoPTProducto As DbSet(Of TraspasoPTProducto)
    Public Overridable Property CodigoPostal As DbSet(Of CodigoPostal)
    Public Overridable Property Colonia As DbSet(Of Colonia)
    Public Overridable Property Estado As DbSet(Of Estado)
    Public Overridable Property Municipio As DbSet(Of Municipio)
    Public Overridable Property Pais As DbSet(Of Pais)
    Public Overridable Property Cliente As DbSet(Of Cliente)
    Public Overridable Property SATFormaPago As DbSet(Of SATFormaPago)
    Public Overridable Property SATImpuesto As DbSet(Of SATImpuesto)
    Public Overridable Property SATRegimenFiscal As DbSet(Of SATRegimenFiscal)
    Public Overridable Property SATTipoComprobante As DbSet(Of SATTipoComprobante)
    Public Overridable Property TipoFactura As DbSet(Of TipoFactura)
    Public Overridable Property LogSAP As DbSet(Of LogSAP)
    Public Overridable Property LogSAPItem As DbSet(Of LogSAPItem)
    Public Overridable Property FacturaVenta As DbSet(Of FacturaVenta)
    Public Overridable Property Alta As DbSet(Of Alta)
    Public Overridable Property AltaProducto As DbSet(Of AltaProducto)
    Public Overridable Property TipoAlta As DbSet(Of TipoAlta)
    Public Overridable Property PromocionCodigo As DbSet(Of PromocionCodigo)
    Public Overridable Property Promocion As DbSet(Of Promocion)
    Public Overridable Property LogSync As DbSet(Of LogSync)
    Public Overridable Property StatusVentaWeb As DbSet(Of StatusVentaWeb)
    Public Overridable Property CarritoProducto As DbSet(Of CarritoProducto)
    Public Overridable Property Carrito As DbSet(Of Carrito)
    Public Overridable Property TipoTemporada As DbSet(Of TipoTemporada)
    Public Overridable Property SucursalPedido As DbSet(Of SucursalPedido)
    Public Overridable Property TipoNivelPedido As DbSet(Of TipoNivelPedido)
    Public Overridable Property TipoPlataforma As DbSet(Of TipoPlataforma)
    Public Overridable Property ListaPuntos As DbSet(Of ListaPuntos)
    Public Overridable Property ListaPuntosProducto As DbSet(Of ListaPuntosProducto)
    Public Overridable Property ListaPuntosSucursal As DbSet(Of ListaPuntosSucursal)
    Public Overridable Property PromocionPuntos As DbSet(Of PromocionPuntos)
    Public Overridable Property PromocionPuntosCategoria As DbSet(Of PromocionPuntosCategoria)
    Public Overridable Property PromocionPuntosCodigo As DbSet(Of PromocionPuntosCodigo)
    Public Overridable Property PromocionPuntosProducto As DbSet(Of PromocionPuntosProducto)
    Public Overridable Property PromocionPuntosSegmento As DbSet(Of PromocionPuntosSegmento)
    Public Overridable Property PromocionPuntosSucursal As DbSet(Of PromocionPuntosSucursal)
    Public Overridable Property VentaPuntos As DbSet(Of VentaPuntos)
    Public Overridable Property StockSugerido As DbSet(Of StockSugerido)
    Public Overridable Property StockSugeridoCalendario As DbSet(Of StockSugeridoCalendario)
    Public Overridable Property StockSugeridoProducto As DbSet(Of StockSugeridoProducto)
    Public Overridable Property StockSugeridoProductoFecha As DbSet(Of StockSugeridoProductoFecha)
    Public Overridable Property LogKeyPressed As DbSet(Of LogKeyPressed)
    Public Overridable Property UsuarioWeb As DbSet(Of UsuarioWeb)
    Public Overridable Property Producto As DbSet(Of Producto)
    Public Overridable Property SATMeses As DbSet(Of SATMeses)
    Public Overridable Property SATPeriodicidad As DbSet(Of SATPeriodicidad)
    Public Overridable Property Tag As DbSet(Of Tag)
    Public Overridable Property Factura As DbSet(Of Factura)
    Public Overridable Property FacturaConProblema As DbSet(Of FacturaConProblema)
    Public Overridable Property Venta As DbSet(Of Venta)
    Public Overridable Property VentaProducto As DbSet(Of VentaProducto)
    Public Overridable Property Perfil As DbSet(Of Perfil)
    Public Overridable Property Usuario As DbSet(Of Usuario)
    Public Overridable Property Aviso As DbSet(Of Aviso)
    ''' <summary>
    ''' To add a table, update the model metadata first and then add its set here. A set added
    ''' alone, for a type the metadata does not map, fails when used, because OnModelCreating will
    ''' not build the mapping.
    ''' </summary>
    Public Overridable Property Existencia As DbSet(Of Existencia)

End Class
