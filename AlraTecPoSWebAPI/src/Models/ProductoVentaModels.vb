' Declares two property-only classes with no logic: ProductoVentaModel2 holds a line's product,
' quantity, prices, discount, IEPS and IVA figures and subtotals, and DescuentoOtroProducto holds
' promotion fields and a discount keyed by CodigoProducto.
Imports AlraTec.PoS.ClassLibrary


Namespace Models
	Public Class ProductoVentaModel2
		Property IdVentaProducto As Int32
		Property IdVenta As Int32
		Property IdProducto As Int32
		Property ProductoTxt As String
		Property CodigoProducto As String
		Property NumeroPartida As Int32
		Property Cantidad As Int32
		Property PrecioLista As Double
		Property PrecioPublico As Double
		
		Property DescuentoPorcentaje As Double
		Property DescuentoMontoUnitario As Double
		Property DescuentoMontoTotal As Double

		Property IEPSPorcentaje As Double
		Property IEPSMonto As Double

		Property IVAPorcentaje As Double
		Property IVAMonto As Double

		''' <summary>
		''' Stored, not computed: nothing here keeps the subtotals consistent with prices, discounts
		''' and taxes.
		''' </summary>
		Property SubtotalAntesDeImpuestos As Double
		Property Subtotal As Double

	End Class

	Public Class DescuentoOtroProducto
		Property CodigoProducto As String
		''' <summary>
		''' Nullable, so a missing IdPromocion is Nothing rather than 0.
		''' </summary>
		Property IdPromocion As Nullable(Of Integer)
		Property PromocionTxt As String
		Property IdTipoPromocion As String
		Property IdTipoPublico As String
		Property AplicaProductoMenorPrecio As Boolean
		Property IdAlmacenTraspaso As String

		Property DescuentoPorcentaje As Double
		Property DescuentoMontoUnitario As Double

	End Class
End Namespace
