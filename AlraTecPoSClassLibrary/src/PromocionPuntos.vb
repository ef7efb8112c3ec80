''' <summary>
''' Holds one PromocionPuntos record as plain settable properties: status, audience and type keys,
''' Porcentaje and Monto values, a date range with optional hours and per-weekday flags, Web and PoS
''' flags, and GenerarCodigos and CantidadCodigos. Reference properties point to related objects,
''' and five collections hold its PromocionPuntosCategoria, Codigo, Producto, Segmento and Sucursal
''' rows.
''' </summary>
Public Class PromocionPuntos
    Public Property IdPromocionPuntos As Integer
    Public Property Nombre As String
    Public Property Texto As String
    Public Property IdStatus As String
    Public Property IdTipoPublico As String
    Public Property IdTipoPromocion As String
    Public Property IdTipoCatProdSegCompra As String
    Public Property IdTipoCatProdSegDescuento As String
    ''' <summary>
    ''' Porcentaje and Monto are both Nullable(Of Double), so either can be left without a value;
    ''' nothing in this class requires exactly one of them to be set.
    ''' </summary>
    Public Property Porcentaje As Nullable(Of Double)
    Public Property Monto As Nullable(Of Double)
    Public Property TodasSucursales As Nullable(Of Boolean)
    ''' <summary>
    ''' The dates are non-nullable DateTime, so a new instance starts at DateTime.MinValue; only the
    ''' hour bounds below may be absent.
    ''' </summary>
    Public Property FechaInicial As DateTime
    Public Property FechaFinal As DateTime
    Public Property HoraInicial As Nullable(Of DateTime)
    Public Property HoraFinal As Nullable(Of DateTime)
    ''' <summary>
    ''' One Boolean per weekday from Domingo to Sabado, each False on a new instance.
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
    ''' <summary>
    ''' Automatica is an Integer rather than a Boolean, so it can store values other than 0 and 1.
    ''' </summary>
    Public Property Automatica As Integer
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
    Public Property Web As Boolean
    Public Property PoS As Boolean
    Public Property AplicaProductoMenorPrecio As Boolean
    Public Property IdCliente As String
    Public Property GenerarCodigos As Nullable(Of Boolean)
    Public Property CantidadCodigos As Nullable(Of Integer)
    Public Property IdAlmacenSAP As String
    Public Property IdAlmacenTraspaso As String
    Public Property AplicaAcumulacion As Nullable(Of Boolean)
    Public Property AplicaCanje As Nullable(Of Boolean)

    ''' <summary>
    ''' Two references of the same type; the class itself does not fill either one from
    ''' IdArchivoImagenPoS or IdArchivoImagenWeb.
    ''' </summary>
    Public Overridable Property Archivo As Archivo
    Public Overridable Property Archivo1 As Archivo
    Public Overridable Property Cliente As Cliente
    Public Overridable Property Status As Status
    ''' <summary>
    ''' Three TipoCatProdSeg references stand beside only two IdTipoCatProdSeg keys, and nothing
    ''' here links them.
    ''' </summary>
    Public Overridable Property TipoCatProdSeg As TipoCatProdSeg
    Public Overridable Property TipoCatProdSeg1 As TipoCatProdSeg
    Public Overridable Property TipoCatProdSeg2 As TipoCatProdSeg
    Public Overridable Property TipoPromocion As TipoPromocion
    Public Overridable Property TipoPublico As TipoPublico

    ''' <summary>
    ''' Each child collection starts as an empty HashSet, so a new object can be enumerated or added
    ''' to without a null check. Adding an item the set already holds, by the element type's
    ''' equality, leaves the set unchanged.
    ''' </summary>
    Public Overridable Property PromocionPuntosCategoria As ICollection(Of PromocionPuntosCategoria) = New HashSet(Of PromocionPuntosCategoria)
    Public Overridable Property PromocionPuntosCodigo As ICollection(Of PromocionPuntosCodigo) = New HashSet(Of PromocionPuntosCodigo)
    Public Overridable Property PromocionPuntosProducto As ICollection(Of PromocionPuntosProducto) = New HashSet(Of PromocionPuntosProducto)
    Public Overridable Property PromocionPuntosSegmento As ICollection(Of PromocionPuntosSegmento) = New HashSet(Of PromocionPuntosSegmento)
    Public Overridable Property PromocionPuntosSucursal As ICollection(Of PromocionPuntosSucursal) = New HashSet(Of PromocionPuntosSucursal)

End Class
