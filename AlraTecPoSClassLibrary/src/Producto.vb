''' <summary>
''' Product record holding scalar values plus navigation properties to related records. The
''' constructor fills every collection property with an empty HashSet, so a new instance can be
''' added to or enumerated at once, while single-object references such as Archivo or Categoria
''' start as Nothing. All navigation properties are Overridable, so a derived type can replace how
''' they are read or set. No method here validates or links the values; any consistency between
''' fields is left to callers.
''' </summary>
Public Class Producto
    ''' <summary>
    ''' Empty sets remove the need for null checks on a fresh instance. Adding the same element
    ''' twice keeps one entry under that element type's equality. The setters are public, so a
    ''' caller can later assign Nothing or a different collection.
    ''' </summary>
    Public Sub New()
        Me.AltaProducto = New HashSet(Of AltaProducto)()
        Me.BajaProducto = New HashSet(Of BajaProducto)()
        Me.ListaPrecioProducto = New HashSet(Of ListaPrecioProducto)()
        Me.ListaPuntosProducto = New HashSet(Of ListaPuntosProducto)()
        Me.PedidoProducto = New HashSet(Of PedidoProducto)()
        Me.ProductoKit = New HashSet(Of ProductoKit)()
        ' ProductoKit and ProductoKit1 are separate sets of the same element type; an item added
        ' to one does not appear in the other.
        Me.ProductoKit1 = New HashSet(Of ProductoKit)()
        Me.ProductoWebTamano = New HashSet(Of ProductoWebTamano)()
        Me.PromocionProducto = New HashSet(Of PromocionProducto)()
        Me.PromocionPuntosProducto = New HashSet(Of PromocionPuntosProducto)()
        Me.StockSugeridoProducto = New HashSet(Of StockSugeridoProducto)()
        Me.StockSugeridoProductoFecha = New HashSet(Of StockSugeridoProductoFecha)()
        Me.SucursalInventarioProducto = New HashSet(Of SucursalInventarioProducto)()
        Me.SucursalMovimiento = New HashSet(Of SucursalMovimiento)()
        ' SucursalMovimiento and SucursalMovimiento1 are likewise independent sets of one element
        ' type.
        Me.SucursalMovimiento1 = New HashSet(Of SucursalMovimiento)()
        Me.SucursalProducto = New HashSet(Of SucursalProducto)()
        Me.TraspasoCVProducto = New HashSet(Of TraspasoCVProducto)()
        Me.TraspasoPTProducto = New HashSet(Of TraspasoPTProducto)()
        Me.TraspasoSucursalProducto = New HashSet(Of TraspasoSucursalProducto)()
        Me.VentaPuntos = New HashSet(Of VentaPuntos)()
        Me.Tag = New HashSet(Of Tag)()
        Me.VentaProducto = New HashSet(Of VentaProducto)()
        Me.Existencia = New HashSet(Of Existencia)()
    End Sub

    ''' <summary>
    ''' A non-nullable Integer, so a new instance reads 0 until it is assigned.
    ''' </summary>
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property Nombre As String
    Public Property IdCategoria As String
    Public Property IdTipoSegmento As String
    Public Property IdStatus As String
    Public Property Barcode As String
    ''' <summary>
    ''' Nullable Booleans have three states, and Nothing is distinct from False. Reading .Value
    ''' while it is Nothing throws InvalidOperationException; use GetValueOrDefault or HasValue
    ''' first.
    ''' </summary>
    Public Property Caducidad As Nullable(Of Boolean)
    Public Property DiasCaducidad As Nullable(Of Integer)
    Public Property Refrigeracion As Nullable(Of Boolean)
    Public Property NombreEtiqueta As String
    Public Property UtilizaTagRFID As Boolean
    ''' <summary>
    ''' A plain Integer, so it starts at 0 even when UtilizaTagRFID is True.
    ''' </summary>
    Public Property ProductosPorTagRFID As Integer
    Public Property Imagen As String
    Public Property UrlImagenPoS As String
    Public Property UrlImagenWeb As String
    ''' <summary>
    ''' In VB, arithmetic on Nullable(Of Double) gives Nothing when either operand is Nothing. For
    ''' example, a price multiplied by an IVA of Nothing yields Nothing, not the price.
    ''' </summary>
    Public Property IEPS As Nullable(Of Double)
    Public Property IVA As Nullable(Of Double)
    Public Property IdClaveProdServicio As String
    Public Property IdClaveUnidad As String
    Public Property Sucursal As Boolean
    Public Property PedidoManual As Boolean
    Public Property PedidoAutomatico As Boolean
    Public Property ProduccionPanificacion As Nullable(Of Boolean)
    Public Property ProduccionEmpaque As Nullable(Of Boolean)
    ''' <summary>
    ''' These three limits are non-nullable and start at 0. The setters accept any values, so any
    ''' ordering among Maximo, Medio and Minimo rests on callers.
    ''' </summary>
    Public Property MaximoSucursal As Integer
    Public Property MedioSucursal As Integer
    Public Property MinimoSucursal As Integer
    Public Property Tanda As Nullable(Of Integer)
    Public Property TemperaturaHorno As Nullable(Of Integer)
    Public Property IdLineaPanificacion As String
    Public Property PosicionPanificacion As Nullable(Of Integer)
    Public Property IdLineaEmpaque As String
    Public Property PosicionEmpaque As Nullable(Of Integer)
    Public Property IdSabor As String
    Public Property PanEnRefrigerador As Nullable(Of Boolean)
    Public Property CantidadPorDiaInventario As Nullable(Of Integer)
    ''' <summary>
    ''' Unlike the Sucursal limits, these three are nullable, so "not set" can be told apart from 0.
    ''' </summary>
    Public Property MaximoAlmacen As Nullable(Of Integer)
    Public Property MedioAlmacen As Nullable(Of Integer)
    Public Property MinimoAlmacen As Nullable(Of Integer)
    Public Property PesoEnKilos As Double
    ''' <summary>
    ''' An unassigned Date holds Date.MinValue, not Nothing, whereas FechaEdicion below can be
    ''' Nothing.
    ''' </summary>
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Kit As Nullable(Of Boolean)
    Public Property IdArchivoImagenPoS As Nullable(Of Integer)
    Public Property IdArchivoImagenWeb As Nullable(Of Integer)
    Public Property MostrarEnWeb As Nullable(Of Boolean)
    Public Property MostrarEnApp As Nullable(Of Boolean)

    ''' <summary>
    ''' Collection-typed navigation properties get a HashSet in the constructor. Single-object ones,
    ''' such as Archivo or Status, stay Nothing until assigned.
    ''' </summary>
    Public Overridable Property AltaProducto As ICollection(Of AltaProducto)
    ''' <summary>
    ''' Archivo and Archivo1 are two independent references of the same type.
    ''' </summary>
    Public Overridable Property Archivo As Archivo
    Public Overridable Property Archivo1 As Archivo
    Public Overridable Property BajaProducto As ICollection(Of BajaProducto)
    Public Overridable Property Categoria As Categoria
    Public Overridable Property ListaPrecioProducto As ICollection(Of ListaPrecioProducto)
    Public Overridable Property ListaPuntosProducto As ICollection(Of ListaPuntosProducto)
    Public Overridable Property PedidoProducto As ICollection(Of PedidoProducto)
    Public Overridable Property SATProductoServicio As SATProductoServicio
    Public Overridable Property SATUnidad As SATUnidad
    Public Overridable Property Status As Status
    Public Overridable Property TipoLineaEmpaque As TipoLineaEmpaque
    Public Overridable Property TipoLineaPanificacion As TipoLineaPanificacion
    Public Overridable Property TipoSabor As TipoSabor
    Public Overridable Property TipoSegmento As TipoSegmento
    Public Overridable Property ProductoKit As ICollection(Of ProductoKit)
    Public Overridable Property ProductoKit1 As ICollection(Of ProductoKit)
    Public Overridable Property ProductoWebTamano As ICollection(Of ProductoWebTamano)
    Public Overridable Property PromocionProducto As ICollection(Of PromocionProducto)
    Public Overridable Property PromocionPuntosProducto As ICollection(Of PromocionPuntosProducto)
    Public Overridable Property StockSugeridoProducto As ICollection(Of StockSugeridoProducto)
    Public Overridable Property StockSugeridoProductoFecha As ICollection(Of StockSugeridoProductoFecha)
    Public Overridable Property SucursalInventarioProducto As ICollection(Of SucursalInventarioProducto)
    Public Overridable Property SucursalMovimiento As ICollection(Of SucursalMovimiento)
    Public Overridable Property SucursalMovimiento1 As ICollection(Of SucursalMovimiento)
    Public Overridable Property SucursalProducto As ICollection(Of SucursalProducto)
    Public Overridable Property TraspasoCVProducto As ICollection(Of TraspasoCVProducto)
    Public Overridable Property TraspasoPTProducto As ICollection(Of TraspasoPTProducto)
    Public Overridable Property TraspasoSucursalProducto As ICollection(Of TraspasoSucursalProducto)
    Public Overridable Property VentaPuntos As ICollection(Of VentaPuntos)
    ''' <summary>
    ''' Tag is both the property name and its element type; inside this class an unqualified Tag in
    ''' an expression resolves to the property.
    ''' </summary>
    Public Overridable Property Tag As ICollection(Of Tag)
    Public Overridable Property VentaProducto As ICollection(Of VentaProducto)
    Public Overridable Property Existencia As ICollection(Of Existencia)
End Class
