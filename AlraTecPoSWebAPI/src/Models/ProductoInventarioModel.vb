' Declares three plain data classes with no behaviour of their own: an inventory row for a
' product, a minimal id-and-text pair, and a wide record for one product line of a sale. The sale
' record covers price list, promotion, discount, tax, points and validation fields. Nothing in
' these classes computes or checks values. Every derived field, such as the subtotals and tax
' amounts, holds exactly what the filling code assigns. Product ids are Integer, while category,
' segment and status ids are String, so the two kinds cannot be compared without conversion.
Namespace Models
    ''' <summary>
    ''' The three quantity fields are independent integers that default to 0. The class enforces no
    ''' relation between the existences, sale and inventory counts.
    ''' </summary>
    Public Class ProductoInventarioModel
        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property OrdenCategoria As Integer
        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property OrdenTipoSegmento As Integer
        Public Property IdStatus As String
        Public Property Kit As Boolean
        Public Property CantidadExistencias As Integer
        Public Property CantidadVenta As Integer
        Public Property CantidadInventario As Integer
    End Class
    ''' <summary>
    ''' Carries only the id and text of a product, a reduced view of the two fields shared with the
    ''' other classes here.
    ''' </summary>
    Public Class ProductoParaDDLModel
        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
    End Class

    Public Class ProductoVentaModel
        Public Property IdVenta As Integer
        Public Property IdVentaProducto As Integer
        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property Barcode As String
        Public Property Imagen As String

        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property Kit As Boolean

        Public Property NumeroPartida As Integer
        Public Property Cantidad As Integer

        Public Property IdListaPrecio As Integer
        Public Property ListaPrecioTxt As String
        Public Property PrecioLista As Double
        Public Property PrecioPublico As Double

        ''' <summary>
        ''' Unlike the other ids, IdPromocion is nullable, so an unset value stays Nothing and can
        ''' be told apart from a real 0.
        ''' </summary>
        Public Property IdPromocion As Integer?
        Public Property PromocionTxt As String
        Public Property IdTipoPromocion As String
        Public Property IdTipoPublico As String
        Public Property IdAlmacenTraspaso As String
        Public Property AplicaProductoMenorPrecio As Boolean

        Public Property CodigoPromocion As String
        ''' <summary>
        ''' Money and percentage fields are Double, so sums carry binary rounding: 0.1 + 0.2 gives
        ''' 0.30000000000000004. The class applies no rounding of its own.
        ''' </summary>
        Public Property DescuentoPorcentaje As Double
        Public Property DescuentoMontoUnitario As Double
        Public Property DescuentoMontoTotal As Double

        Public Property IEPSPorcentaje As Double
        Public Property IEPSMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property IVAMonto As Double

        Public Property IVAMontoPrecioLista As Double
        Public Property IEPSMontoPrecioLista As Double
        Public Property SubtotalAntesDeImpuestosPrecioLista As Double
        Public Property SubtotalPrecioLista As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Subtotal As Double
        Public Property ValeEmpresarial As Boolean
        Public Property ValeRestante As Double
        ''' <summary>
        ''' Ok and Msg default to False and Nothing, so a line whose result was never set reads as
        ''' not Ok.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String
        Public Property ValidarExistencias As Boolean
        Public Property Existencias As Integer
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property UnidadTxt As String

        ''' <summary>
        ''' DescOtroProducto stays Nothing unless assigned, so readers must check it before using
        ''' its members.
        ''' </summary>
        Public Property DescOtroProducto As DescuentoOtroProducto
        ''' <summary>
        ''' These initializers equal the Boolean default and run at construction, before any caller
        ''' or deserializer assigns the property.
        ''' </summary>
        Public Property NoEditable As Boolean = False
        Public Property NoEditablePendiente As Boolean = False

        'Puntos
        Public Property PuntosAcumulados As Integer?
        ''' <summary>
        ''' The points counts are nullable, so an unset count stays Nothing instead of reading as 0.
        ''' </summary>
        Public Property PuntosAcumulables As Integer?
        Public Property PuntosCanjeados As Integer?
        Public Property PuntosCanjeables As Integer?

        'Fac Plataforma
        Public Property SubtotalAntesDeImpuestosFacPlataforma As Double
        Public Property IVAMontoFacPlataforma As Double
        Public Property IEPSMontoFacPlataforma As Double
        Public Property SubtotalFacPlataforma As Double 'SubtotalConImpuestos
    End Class
End Namespace
