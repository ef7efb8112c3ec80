' Holds plain data classes with no behaviour, shared state or required call order. One flat class
' gathers a points promotion's settings together with string id lists. Three small row classes
' each pair a category, product or segment with an IdPromocionPuntos value and an
' IdTipoCompraDescuento string. A result class carries an id, text, message and success flag.
Namespace Models
    ''' <summary>
    ''' Dates, times and most ids are held as strings, so any parsing or format checking happens
    ''' outside this class.
    ''' </summary>
    Public Class PromocionPuntosSaveModel
        Public Property IdPromocionPuntos As Integer
        Public Property IdPromocionPuntosDetalle As Integer
        Public Property Nombre As String
        Public Property Texto As String
        Public Property IdTipoPromocion As String
        Public Property TipoPromocionTxt As String
        Public Property IdTipoPublico As String
        Public Property TipoPublicoTxt As String
        Public Property AplicaProductoMenorPrecio As Boolean
        Public Property IdTipoCatProdSegCompra As String
        Public Property IdTipoCatProdSegDescuento As String
        Public Property IdStatus As String
        Public Property Fecha As String
        Public Property FechaInicial As String
        Public Property FechaFinal As String
        ''' <summary>
        ''' Each Txt field sits beside a raw counterpart as an independent auto-property, and
        ''' nothing here keeps the two in step.
        ''' </summary>
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String
        ''' <summary>
        ''' Seven independent weekday flags, so any combination, including none set, can be
        ''' represented.
        ''' </summary>
        Public Property Domingo As Boolean
        Public Property Lunes As Boolean
        Public Property Martes As Boolean
        Public Property Miercoles As Boolean
        Public Property Jueves As Boolean
        Public Property Viernes As Boolean
        Public Property Sabado As Boolean
        Public Property HoraInicialTxt As String
        Public Property HoraFinalTxt As String
        ''' <summary>
        ''' Nullable, so an absent amount or percentage stays Nothing instead of defaulting to 0.
        ''' </summary>
        Public Property Monto As Nullable(Of Double)
        Public Property Porcentaje As Nullable(Of Double)
        Public Property IdSucursal As String
        Public Property UrlImagenPoS As String
        Public Property UrlImagenWeb As String
        Public Property IdArchivoImagenPoS As Nullable(Of Integer)
        Public Property IdArchivoImagenWeb As Nullable(Of Integer)
        Public Property PoS As Boolean
        Public Property Web As Boolean
        Public Property IdCliente As String
        Public Property GenerarCodigos As Boolean
        ''' <summary>
        ''' The class does not link this count to GenerarCodigos, so a count can be present while
        ''' that flag is False.
        ''' </summary>
        Public Property CantidadCodigos As Nullable(Of Integer)
        Public Property IdAlmacenTraspaso As String
        Public Property AlmacenTraspasoTxt As String
        ''' <summary>
        ''' An Integer rather than a Boolean like the surrounding flags, so values other than 0 and
        ''' 1 can be carried.
        ''' </summary>
        Public Property Automatica As Integer
        ''' <summary>
        ''' These list properties have no initializer and are Nothing until assigned, so check them
        ''' before iterating.
        ''' </summary>
        Public Property AllCategoriasCompra As List(Of String)
        Public Property AllCategoriasDescuento As List(Of String)
        Public Property AllProductosCompra As List(Of String)
        Public Property AllProductosDescuento As List(Of String)
        Public Property AllProductosRegalo As List(Of String)
        Public Property AllSegmentosCompra As List(Of String)
        Public Property AllSegmentosDescuento As List(Of String)
        Public Property AllSucursales As List(Of String)

        Public Property AplicaAcumulacion As Boolean
        Public Property AplicaCanje As Boolean
    End Class

    Public Class PromocionPuntosCategoriaModel
        Public Property IdPromocionPuntosCategoria As Integer
        Public Property IdPromocionPuntos As Integer
        Public Property IdCategoria As String
        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class PromocionPuntosProductoModel
        Public Property IdPromocionPuntosProducto As Integer
        Public Property IdPromocionPuntos As Integer
        ''' <summary>
        ''' Unlike the category and segment rows, a product row carries both an Integer id and a
        ''' string code.
        ''' </summary>
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class PromocionPuntosSegmentoModel
        Public Property IdPromocionPuntosSegmento As Integer
        Public Property IdPromocionPuntos As Integer
        Public Property IdSegmento As String
        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class ReporteModel

        Public Property IdReporte As String
        Public Property ReporteTxt As String
        Public Property Descripcion As String
        Public Property Msg As String
        ''' <summary>
        ''' A new instance starts with Ok as False until it is set.
        ''' </summary>
        Public Property Ok As Boolean

    End Class

End Namespace
