' Plain data classes with no logic of their own, forming a three-level tree. A save model carries
' header amounts, text fields and two lists, one of which holds sale records that in turn carry
' their own item lists. Any parsing, validation or totalling happens outside these classes, and
' nothing here keeps header totals consistent with the lists.
Namespace Models

    ''' <summary>
    ''' Root of the tree and the only holder of the two lists below. The properties have no
    ''' initializers, so AllVentas and AllVentasPorSucursal stay Nothing until assigned, and callers
    ''' must check them before iterating.
    ''' </summary>
    Public Class FacturaSaveModel
        Public Property IdFactura As String
        Public Property IdVenta As Integer
        Public Property IdCliente As String
        Public Property IdUsoCFDI As String
        Public Property Periodicidad As String
        Public Property Meses As String
        Public Property Año As String
        Public Property IdSucursal As String
        ''' <summary>
        ''' Dates are held as text. This class does no parsing or format check, so a malformed value
        ''' is only caught wherever the text is later converted.
        ''' </summary>
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String
        Public Property ReceptorEmail As String
        Public Property ReceptorEmail2 As String
        Public Property IdPlataforma As String
        Public Property IdTipoPago As String
        Public Property Version As String
        Public Property IdTipoPagoFiltro As String
        ''' <summary>
        ''' Amounts are Nullable(Of Double), so a missing value stays Nothing rather than 0. Reading
        ''' .Value on an unset amount throws InvalidOperationException.
        ''' </summary>
        Public Property SubTotal As Nullable(Of Double)
        Public Property Descuento As Nullable(Of Double)
        Public Property Total As Nullable(Of Double)
        Public Property TotalImpuestosTrasladados As Nullable(Of Double)
        Public Property IVATasa As Nullable(Of Double)
        Public Property IVAImporte As Nullable(Of Double)
        Public Property IEPSTasa As Nullable(Of Double)
        Public Property IEPSImporte As Nullable(Of Double)
        Public Property FechaTransferenciaTxt As String
        Public Property ReferenciaBancaria As String
        Public Property FacturaPlataforma As String

        ''' <summary>
        ''' These eight amounts sit beside the ones above with no computed link, so setting one
        ''' group does not update the other.
        ''' </summary>
        Public Property ComisionPT As Nullable(Of Double)
        Public Property ComisionCV As Nullable(Of Double)
        Public Property SubTotalSinComisiones As Nullable(Of Double)
        Public Property DescuentoSinComisiones As Nullable(Of Double)
        Public Property IVAImporteSinComisiones As Nullable(Of Double)
        Public Property IEPSImporteSinComisiones As Nullable(Of Double)
        Public Property TotalImpuestosTrasladadosSinComisiones As Nullable(Of Double)
        Public Property TotalSinComisiones As Nullable(Of Double)

        Public Property ReceptorRegimenFiscal As String
        Public Property AllVentas As List(Of FacturaVentaModel)
        Public Property AllVentasPorSucursal As List(Of VentaPorSucursalModel)
    End Class


    ''' <summary>
    ''' Per-line tax figures. The same six amount properties also appear on FacturaVentaModel, and
    ''' no code ties a sale's values to the sum of its lines.
    ''' </summary>
    Public Class FacturaVentaProductoModel
        Public Property IdVentaProducto As Integer
        Public Property CodigoProducto As String
        Public Property IEPSMonto As Nullable(Of Double)
        Public Property IEPSPorcentaje As Nullable(Of Double)
        Public Property IVAMonto As Nullable(Of Double)
        Public Property IVAPorcentaje As Nullable(Of Double)
        Public Property Subtotal As Nullable(Of Double)
        Public Property SubtotalAntesDeImpuestos As Nullable(Of Double)
    End Class

    Public Class FacturaVentaModel
        Public Property IdFacturaVenta As String
        Public Property IdFactura As String
        Public Property IdVenta As Integer
        Public Property Ticket As String
        Public Property IdTipoPagoFiltro As String
        Public Property IdTipoFactura As String
        Public Property CodigoProducto As String
        Public Property IdStatus As String
        Public Property UUID As String

        Public Property IEPSMonto As Nullable(Of Double)
        Public Property IEPSPorcentaje As Nullable(Of Double)
        Public Property IVAMonto As Nullable(Of Double)
        Public Property IVAPorcentaje As Nullable(Of Double)
        Public Property SubtotalAntesDeImpuestos As Nullable(Of Double)
        Public Property Subtotal As Nullable(Of Double)
        ''' <summary>
        ''' PagoMixto is a non-nullable Boolean that defaults to False. PagoMixtoTxt is a separate
        ''' string, and nothing keeps the two in agreement.
        ''' </summary>
        Public Property PagoMixto As Boolean
        Public Property PagoMixtoTxt As String

        ''' <summary>
        ''' Child list of line models, Nothing until assigned.
        ''' </summary>
        Public Property AllPartidas As List(Of FacturaVentaProductoModel)
    End Class

End Namespace
