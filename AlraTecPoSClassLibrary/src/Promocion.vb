''' <summary>
''' Holds one promotion record: its text, status, audience and type codes, discount values, date and
''' hour window, weekday flags, image references, channel flags and code-generation settings, plus
''' links to related objects. Each Id property is a plain auto-property separate from the linked
''' object of the same kind, so assigning a key never fills the object and assigning the object
''' never changes the key. Related objects and collections are Overridable, so a derived type can
''' supply them. Every collection property starts as an empty HashSet, so a new instance can be
''' enumerated or added to without a Nothing check.
''' </summary>
Public Class Promocion
    Public Property IdPromocion As Integer
    Public Property Nombre As String
    Public Property Texto As String
    Public Property IdStatus As String
    Public Property IdTipoPublico As String
    Public Property IdTipoPromocion As String
    Public Property IdTipoCatProdSegCompra As String
    Public Property IdTipoCatProdSegDescuento As String
    ''' <summary>
    ''' Porcentaje and Monto are both nullable and nothing here makes them exclusive, so a promotion
    ''' can carry either, both or neither.
    ''' </summary>
    Public Property Porcentaje As Nullable(Of Double)
    Public Property Monto As Nullable(Of Double)
    Public Property TodasSucursales As Nullable(Of Boolean)
    ''' <summary>
    ''' FechaInicial and FechaFinal cannot be Nothing, so an unset instance holds Date.MinValue in
    ''' both, while HoraInicial and HoraFinal stay Nothing until set.
    ''' </summary>
    Public Property FechaInicial As Date
    Public Property FechaFinal As Date
    Public Property HoraInicial As Nullable(Of Date)
    Public Property HoraFinal As Nullable(Of Date)
    ''' <summary>
    ''' One flag per weekday, each False until set.
    ''' </summary>
    Public Property Domingo As Boolean
    Public Property Lunes As Boolean
    Public Property Martes As Boolean
    Public Property Miercoles As Boolean
    Public Property Jueves As Boolean
    Public Property Viernes As Boolean
    Public Property Sabado As Boolean
    Public Property UrlImagenPoS As String
    Public Property UrlImagenWeb As String
    Public Property IdArchivoImagenPoS As Nullable(Of Integer)
    Public Property IdArchivoImagenWeb As Nullable(Of Integer)
    Public Property Automatica As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Web As Boolean
    Public Property PoS As Boolean
    Public Property AplicaProductoMenorPrecio As Boolean
    Public Property IdCliente As String
    Public Property GenerarCodigos As Nullable(Of Boolean)
    Public Property CantidadCodigos As Nullable(Of Integer)
    Public Property IdAlmacenSAP As String
    Public Property IdAlmacenTraspaso As String

    ''' <summary>
    ''' Almacen and Almacen1, Archivo and Archivo1, and the three TipoCatProdSeg properties are
    ''' independent references, and this class ties none of them to a particular Id property.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Archivo As Archivo
    Public Overridable Property Archivo1 As Archivo
    Public Overridable Property Cliente As Cliente
    Public Overridable Property Status As Status
    Public Overridable Property TipoCatProdSeg As TipoCatProdSeg
    Public Overridable Property TipoCatProdSeg1 As TipoCatProdSeg
    Public Overridable Property TipoCatProdSeg2 As TipoCatProdSeg
    Public Overridable Property TipoPromocion As TipoPromocion
    Public Overridable Property TipoPublico As TipoPublico
    Public Overridable Property PromocionCategoria As ICollection(Of PromocionCategoria) = New HashSet(Of PromocionCategoria)
    Public Overridable Property PromocionCodigo As ICollection(Of PromocionCodigo) = New HashSet(Of PromocionCodigo)
    Public Overridable Property PromocionProducto As ICollection(Of PromocionProducto) = New HashSet(Of PromocionProducto)
    Public Overridable Property PromocionSegmento As ICollection(Of PromocionSegmento) = New HashSet(Of PromocionSegmento)
    Public Overridable Property PromocionSucursal As ICollection(Of PromocionSucursal) = New HashSet(Of PromocionSucursal)
    Public Overridable Property Almacen1 As Almacen
    Public Overridable Property VentaProducto As ICollection(Of VentaProducto) = New HashSet(Of VentaProducto)

End Class
