' Plain data holders with no logic. The first class carries a product's catalogue, tax, image,
' stock-threshold, production-line and audit fields. The second pairs a purchased product with an
' included product and a quantity. Products are identified by both an integer id and a code, and
' nothing here checks that the two agree.
Namespace Models
  ''' <summary>
  ''' Fields declared nullable (Boolean?, Integer?, Double?) can hold Nothing, which stays distinct
  ''' from False or 0. Non-nullable fields such as UtilizaTagRFID or ProductosPorTagRFID default to
  ''' False or 0 when never set.
  ''' </summary>
  Public Class ProductoSyncModel
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property Nombre As String
    ''' <summary>
    ''' These identifiers are Strings, unlike IdProducto, which is an Integer.
    ''' </summary>
    Public Property IdCategoria As String
    Public Property IdTipoSegmento As String
    Public Property IdStatus As String
    Public Property Barcode As String
    Public Property Caducidad As Boolean?
    Public Property DiasCaducidad As Integer?
    Public Property Refrigeracion As Boolean?
    Public Property NombreEtiqueta As String
    Public Property UtilizaTagRFID As Boolean
    Public Property ProductosPorTagRFID As Integer
    Public Property Imagen As String
    Public Property UrlImagenPoS As String
    Public Property UrlImagenWeb As String
    Public Property IdArchivoImagenPoS As Integer?
    Public Property IdArchivoImagenWeb As Integer?
    Public Property IEPS As Double?
    Public Property IVA As Double?
    Public Property IdClaveProdServicio As String
    Public Property IdClaveUnidad As String
    Public Property Sucursal As Boolean
    Public Property PedidoManual As Boolean
    Public Property PedidoAutomatico As Boolean
    Public Property ProduccionPanificacion As Boolean?
    Public Property ProduccionEmpaque As Boolean?
    ''' <summary>
    ''' Branch thresholds default to 0 when unset, while the warehouse thresholds further down are
    ''' nullable.
    ''' </summary>
    Public Property MaximoSucursal As Integer
    Public Property MedioSucursal As Integer
    Public Property MinimoSucursal As Integer
    Public Property Tanda As Integer?
    Public Property TemperaturaHorno As Integer?
    Public Property IdLineaPanificacion As String
    Public Property PosicionPanificacion As Integer?
    Public Property IdLineaEmpaque As String
    Public Property PosicionEmpaque As Integer?
    Public Property IdSabor As String
    Public Property PanEnRefrigerador As Boolean?
    Public Property CantidadPorDiaInventario As Integer?
    Public Property MaximoAlmacen As Integer?
    Public Property MedioAlmacen As Integer?
    Public Property MinimoAlmacen As Integer?
    Public Property PesoEnKilos As Double
    ''' <summary>
    ''' FechaCreacion cannot be Nothing, so an unset value reads as Date.MinValue; FechaEdicion is
    ''' nullable instead.
    ''' </summary>
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    Public Property Kit As Boolean?
    Public Property MostrarEnWeb As Boolean?
    Public Property MostrarEnApp As Boolean?
  End Class

  ''' <summary>
  ''' Each instance links IdProductoCompra to IdProductoIncluido with a Cantidad, and repeats both
  ''' codes beside their ids.
  ''' </summary>
  Public Class ProductoKitSyncModel
    Public Property IdProductoKit As Integer
    Public Property IdProductoCompra As Integer
    Public Property CodigoProductoCompra As String
    Public Property IdProductoIncluido As Integer
    Public Property CodigoProductoIncluido As String
    Public Property Cantidad As Integer

  End Class
End Namespace
