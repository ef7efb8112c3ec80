' Holds one flat row of plain properties with no logic, combining sale, cashier, product,
' discount, tax and invoice fields so a single object carries everything a report line shows. Many
' values come as an Id or number plus a Txt string, and nothing here keeps such pairs consistent.
Namespace Models
Public Class FacturaReporteModel
    Public Property IdVenta As Integer
    Public Property Ticket As String
    ''' <summary>
    ''' Fecha and FechaTxt are set independently; nothing derives the text from the date.
    ''' </summary>
    Public Property Fecha As Date
    Public Property FechaTxt As String
    Public Property SucursalTxt As String
    Public Property CajaTxt As String
    Public Property CajeroTxt As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    Public Property TipoPagoTxt As String
    Public Property CodigoProducto As String
    Public Property ProductoTxt As String
    Public Property CategoriaTxt As String
    Public Property SegmentoTxt As String
    Public Property Cantidad As Integer
    Public Property PrecioLista As Double
    Public Property PrecioPublico As Double
    Public Property PromocionTxt As String
    Public Property DescuentoPorcentaje As Double
    Public Property DescuentoMontoUnitario As Double
    Public Property DescuentoMontoTotal As Double
    Public Property IEPSPorcentaje As Double
    Public Property IEPSMonto As Double
    Public Property IVAPorcentaje As Double
    Public Property IVAMonto As Double
    Public Property SubtotalAntesDeImpuestos As Double
    Public Property Subtotal As Double
    Public Property IdFactura As String
    Public Property UUID As String
    Public Property RFCCliente As String
    Public Property RazonSocialCliente As String
    Public Property IdTipoFactura As String
    Public Property TipoFacturaTxt As String
    Public Property ReceptorRazonSocial As String
    Public Property ReceptorRFC As String
    ''' <summary>
    ''' Unlike the Double fields above, which default to 0, these four are nullable and stay Nothing
    ''' until set, so an unset amount can be told apart from zero.
    ''' </summary>
    Public Property Total As Double?
    Public Property IVAImporte As Double?
    Public Property IEPSImporte As Double?
    Public Property Descuento As Double?
    Public Property ErrorTimbrado As String
End Class
End Namespace
