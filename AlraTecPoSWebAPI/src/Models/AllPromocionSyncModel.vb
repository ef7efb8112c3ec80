Namespace Models
''' <summary>
''' Groups every promotion-related record set into one object, with one list per record kind; each
''' list stays Nothing until assigned, so callers must check for Nothing before iterating.
''' </summary>
Public Class AllPromocionSyncModel
    Public Property AllPromocion As List(Of PromocionSyncModel)
    Public Property AllPromocionCategoria As List(Of PromocionCategoriaSyncModel)
    Public Property AllPromocionProducto As List(Of PromocionProductoSyncModel)
    Public Property AllPromocionSegmento As List(Of PromocionSegmentoSyncModel)
    Public Property AllPromocionSucursal As List(Of PromocionSucursalSyncModel)
    Public Property AllPromocionCodigo As List(Of PromocionCodigoSyncModel)
    Public Property AllTipoPromocion As List(Of TipoPromocionSyncModel)
    Public Property AllArchivos As List(Of ArchivoSyncModel)
End Class

''' <summary>
''' Holds one promotion row; each Nullable(Of ...) member can be Nothing, which callers must tell
''' apart from False or zero, while plain Date, Boolean and Integer members default to their zero
''' value.
''' </summary>
Public Class PromocionSyncModel
    Public Property IdPromocion As Integer
    Public Property Nombre As String
    Public Property Texto As String
    Public Property IdStatus As String
    Public Property IdTipoPromocion As String
    Public Property IdTipoPublico As String
    Public Property AplicaProductoMenorPrecio As Nullable(Of Boolean)
    Public Property Porcentaje As Nullable(Of Double)
    Public Property Monto As Nullable(Of Double)
    Public Property IdTipoCatProdSegCompra As String
    Public Property IdTipoCatProdSegDescuento As String
    Public Property TodasSucursales As Nullable(Of Boolean)
    ''' <summary>
    ''' The date bounds are plain Date values but the time bounds are Nullable(Of Date), so a time
    ''' window may be absent while the date range may not.
    ''' </summary>
    Public Property FechaInicial As Date
    Public Property FechaFinal As Date
    Public Property HoraInicial As Nullable(Of Date)
    Public Property HoraFinal As Nullable(Of Date)

    ''' <summary>
    ''' Uses one Boolean per weekday, each defaulting to False when unset.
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
    ''' <summary>
    ''' Each image is described by both a URL string and a nullable file id, and nothing here keeps
    ''' the two consistent.
    ''' </summary>
    Public Property IdArchivoImagenPoS As Nullable(Of Integer)
    Public Property IdArchivoImagenWeb As Nullable(Of Integer)
    Public Property PoS As Boolean
    Public Property Web As Boolean
    ''' <summary>
    ''' Is an Integer, unlike the Boolean PoS and Web flags, so it can hold more than two values.
    ''' </summary>
    Public Property Automatica As Integer
    Public Property IdCliente As String
    Public Property GenerarCodigos As Nullable(Of Boolean)
    Public Property CantidadCodigos As Nullable(Of Integer)
    Public Property IdAlmacenTraspaso As String

    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
End Class


''' <summary>
''' IdPromocion has the same Integer type as PromocionSyncModel.IdPromocion, so rows can be matched
''' to their promotion; the product, segment, branch and code rows below follow the same pattern.
''' </summary>
Public Class PromocionCategoriaSyncModel
    Public Property IdPromocionCategoria As Integer
    Public Property IdPromocion As Integer
    Public Property IdCategoria As String
    Public Property IdTipoCompraDescuento As String
End Class

Public Class PromocionProductoSyncModel
    Public Property IdPromocionProducto As Integer
    Public Property IdPromocion As Integer
    ''' <summary>
    ''' A product is identified both by its numeric id and by its text code.
    ''' </summary>
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property IdTipoCompraDescuento As String
End Class

Public Class PromocionSegmentoSyncModel
    Public Property IdPromocionSegmento As Integer
    Public Property IdPromocion As Integer
    Public Property IdTipoSegmento As String
    Public Property IdTipoCompraDescuento As String
End Class

Public Class PromocionSucursalSyncModel
    Public Property IdPromocionSucursal As Integer
    Public Property IdPromocion As Integer
    Public Property IdSucursal As String
End Class


Public Class PromocionCodigoSyncModel
    Public Property IdPromocionCodigo As Integer
    Public Property IdPromocion As Integer
    Public Property Codigo As String
    Public Property IdSucursal As String
    ''' <summary>
    ''' Is nullable, so the used state can be True, False or Nothing.
    ''' </summary>
    Public Property Usado As Nullable(Of Boolean)
    Public Property FechaUso As Nullable(Of Date)
    Public Property UsuarioUso As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
End Class


End Namespace
