' Holds one line of a point-of-sale sale as plain settable properties: product identity, category,
' list and public prices, promotion, discounts, IEPS and IVA taxes, subtotals, voucher balance, a
' status result, stock, fiscal keys and two editability flags, with no validation or calculation
' of its own.
Namespace Models
    Public Class ProductoVentaLineaModel

        ''' <summary>
        ''' A new line starts with both editability flags False, so it is editable until a caller
        ''' sets either flag.
        ''' </summary>
        Public Sub New()
            Me.NoEditable = False
            Me.NoEditablePendiente = False
        End Sub

        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property Barcode As String
        Public Property Imagen As String
        ''' <summary>
        ''' Category, segment and status ids are strings, unlike the integer product id, so they are
        ''' compared as text.
        ''' </summary>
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
        ''' <summary>
        ''' Prices, percentages, tax and discount amounts are Double with no range or rounding
        ''' enforced here; callers compute and round them.
        ''' </summary>
        Public Property PrecioLista As Double
        Public Property PrecioPublico As Double
        ''' <summary>
        ''' Nullable, so Nothing marks a line with no promotion id, separate from the value 0.
        ''' </summary>
        Public Property IdPromocion As Integer?
        Public Property PromocionTxt As String
        Public Property IdTipoPromocion As String
        Public Property IdTipoPublico As String
        Public Property AplicaProductoMenorPrecio As Boolean
        Public Property CodigoPromocion As String
        Public Property DescuentoPorcentaje As Double
        Public Property DescuentoMontoUnitario As Double
        Public Property DescuentoMontoTotal As Double
        Public Property IEPSPorcentaje As Double
        Public Property IEPSMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Subtotal As Double
        Public Property ValeEmpresarial As Boolean
        Public Property ValeRestante As Double
        ''' <summary>
        ''' Ok and Msg are only stored here; this class never sets or reads them.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String
        Public Property ValidarExistencias As Boolean
        Public Property Existencias As Integer

        Public Property IdClaveProdServicio As String

        Public Property IdClaveUnidad As String
        Public Property UnidadTxt As String
        Public Property NoEditable As Boolean
        Public Property NoEditablePendiente As Boolean

    End Class
End Namespace
