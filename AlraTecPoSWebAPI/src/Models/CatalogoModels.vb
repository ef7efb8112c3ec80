' Defines plain data classes for a promotion and its linked categories, products, segments and
' codes, with auto-properties only and no logic or validation. PromocionSaveModel holds the whole
' promotion in one flat object, and the other four classes each describe one related row tied back
' to it through IdPromocion.
Imports System.ComponentModel.DataAnnotations
Namespace Models

    ''' <summary>
    ''' Many values come in pairs, an Id string plus a matching Txt string. Dates and hours are kept
    ''' as strings, so nothing here parses or checks them.
    ''' </summary>
    Public Class PromocionSaveModel
        Public Property IdPromocion As Integer

        Public Property IdPromocionDetalle As Integer

        Public Property Nombre As String

        Public Property Texto As String

        Public Property IdTipoPromocion As String

        Public Property TipoPromocionTxt As String

        Public Property IdTipoPublico As String

        Public Property TipoPublicoTxt As String

        ''' <summary>
        ''' Like every Boolean here, this is False unless assigned.
        ''' </summary>
        Public Property AplicaProductoMenorPrecio As Boolean

        Public Property IdTipoCatProdSegCompra As String

        Public Property IdTipoCatProdSegDescuento As String

        Public Property IdStatus As String

        'Fecha Simple
        Public Property Fecha As String

        'Fecha Rango
        Public Property FechaInicial As String
        Public Property FechaFinal As String
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String

        'Días
        Public Property Domingo As Boolean
        Public Property Lunes As Boolean
        Public Property Martes As Boolean
        Public Property Miercoles As Boolean
        Public Property Jueves As Boolean
        Public Property Viernes As Boolean
        Public Property Sabado As Boolean

        'Horario
        Public Property HoraInicialTxt As String
        Public Property HoraFinalTxt As String

        ''' <summary>
        ''' Nullable, so an amount that was never given stays Nothing instead of reading as 0.
        ''' </summary>
        Public Property Monto As Nullable(Of Double)

        Public Property Porcentaje As Nullable(Of Double)

        Public Property IdSucursal As String


        Public Property UrlImagenPoS As String

        Public Property UrlImagenWeb As String

        ''' <summary>
        ''' Nothing means no stored image file is linked. The Url strings alongside are separate
        ''' values and are not kept in step by this class.
        ''' </summary>
        Public Property IdArchivoImagenPoS As Nullable(Of Integer)

        Public Property IdArchivoImagenWeb As Nullable(Of Integer)

        Public Property PoS As Boolean

        Public Property Web As Boolean

        Public Property IdCliente As String

        Public Property GenerarCodigos As Boolean

        ''' <summary>
        ''' This class does not tie this value to GenerarCodigos, so either can be set without the
        ''' other.
        ''' </summary>
        Public Property CantidadCodigos As Nullable(Of Integer)

        Public Property IdAlmacenTraspaso As String
        Public Property AlmacenTraspasoTxt As String

        ''' <summary>
        ''' Typed as Integer, not Boolean, and starts at 0.
        ''' </summary>
        Public Property Automatica As Integer

        ''' <summary>
        ''' Each list is Nothing until assigned, so callers must check before iterating.
        ''' </summary>
        Public Property AllCategoriasCompra As List(Of String)

        Public Property AllCategoriasDescuento As List(Of String)

        Public Property AllProductosCompra As List(Of String)

        Public Property AllProductosDescuento As List(Of String)

        Public Property AllProductosRegalo As List(Of String)

        Public Property AllSegmentosCompra As List(Of String)

        Public Property AllSegmentosDescuento As List(Of String)


        Public Property AllSucursales As List(Of String)
    End Class
    ''' <summary>
    ''' IdTipoCompraDescuento is a string code set by the caller.
    ''' </summary>
    Public Class PromocionCategoriaModel
        Public Property IdPromocionCategoria As Integer

        Public Property IdPromocion As Integer

        Public Property IdCategoria As String

        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class PromocionProductoModel
        Public Property IdPromocionProducto As Integer

        Public Property IdPromocion As Integer

        ''' <summary>
        ''' Carries both a numeric id and a code string for the same product.
        ''' </summary>
        Public Property IdProducto As Integer

        Public Property CodigoProducto As String

        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class PromocionSegmentoModel
        Public Property IdPromocionSegmento As Integer

        Public Property IdPromocion As Integer

        Public Property IdSegmento As String

        Public Property IdTipoCompraDescuento As String
    End Class

    Public Class PromocionCodigoModel
        Public Property IdPromocionCodigo As Integer

        Public Property IdPromocion As Integer

        Public Property Codigo As String

        Public Property IdSucursal As String

        Public Property SucursalTxt As String

        ''' <summary>
        ''' Nullable gives three states: True, False and Nothing, which means not recorded.
        ''' </summary>
        Public Property Usado As Nullable(Of Boolean)

        Public Property FechaUso As Nullable(Of Date)

        Public Property FechaUsoTxt As String

        Public Property UsuarioUso As String

        Public Property CajeroTxt As String

        ''' <summary>
        ''' A Date that is not set keeps Date.MinValue, while FechaEdicion below can stay Nothing.
        ''' </summary>
        Public Property FechaCreacion As Date

        Public Property UsuarioCreacion As String

        Public Property FechaEdicion As Nullable(Of Date)

        Public Property UsuarioEdicion As String
    End Class
End Namespace
