' Builds an in-memory CFDI 4.0 global invoice from the invoice header, the sales it covers and a
' list of configuration entries. Each sale with a positive pre-tax subtotal becomes one concept,
' and its IVA and IEPS bases are read from that ticket's product rows through the controller's
' shared _dbEntities context. The method then groups the concepts' transfers by rate into
' document-level summary lines. Running subtotal and discount accumulators, filled in the loop,
' produce the final SubTotal, Descuento and Total.
Imports System.Data.Entity
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI_v4

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

#Region "Propiedades"

#End Region

#Region "Funciones Generador XML v4"

        ''' <summary>
        ''' fac supplies the header, issuer and receiver data. allConfig must hold exactly one entry
        ''' for each of the three FacturaGlobal keys, or Single throws; those lookups run only once
        ''' a sale passes the subtotal filter.
        ''' </summary>
        Public Function generarXMLComprobanteGlobal_v4(ByVal fac As Factura, allVentas As List(Of Venta), allConfig As List(Of ConfiguracionModel)) As Comprobante

            Dim bill = New Comprobante With {
                    .Version = "4.0",
                    .TipoDeComprobante = fac.TipoDeComprobante,
                    .Fecha = GlobalFunctions.FechaCFDI(Now),
                    .Serie = fac.Serie,
                    .Folio = fac.Folio,
                    .CondicionesDePago = "CONTADO",
                    .MetodoPago = fac.IdMetodoPago,
                    .FormaPago = fac.IdFormaPago,
                    .Moneda = fac.IdMoneda,
                    .Exportacion = "01",
                    .LugarExpedicion = fac.LugarExpedicion
                }

            ' The year is narrowed to UShort, so a value outside 0–65535 makes the conversion
            ' throw.
            bill.InformacionGlobal = New ComprobanteInformacionGlobal() With {.Meses = fac.Meses, .Año = CUShort(fac.Año), .Periodicidad = fac.Periodicidad}

            ' Names are upper-cased, so a Nothing name throws here.
            bill.Emisor = New ComprobanteEmisor() With {.Rfc = fac.EmisorRFC, .Nombre = fac.EmisorRazonSocial.ToUpper(), .RegimenFiscal = fac.EmisorRegimenFiscal}
            bill.Receptor = New ComprobanteReceptor() With {.Rfc = fac.ReceptorRFC, .Nombre = fac.ReceptorRazonSocial.ToUpper(), .UsoCFDI = fac.IdUsoCFDI, .DomicilioFiscalReceptor = fac.ReceptorCodigoPostal, .RegimenFiscalReceptor = fac.ReceptorRegimenFiscal}

            Dim conceptos As New List(Of ComprobanteConcepto)
            Dim subtotal As Double = 0.00
            Dim descuento As Double = 0.00

            With bill

                'Conceptos. Hay uno por cada venta
                For Each venta As Venta In allVentas
                    ' Sales with zero or negative pre-tax subtotal produce no concept and add
                    ' nothing to the subtotal or discount accumulators.
                    If venta.SubtotalAntesDeImpuestos <= 0.0 Then
                        Continue For
                    End If
                    Dim concepto As New ComprobanteConcepto() With {.NoIdentificacion = venta.Ticket}
                    concepto.Descripcion = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalDescripcion" Select p.Valor).Single
                    concepto.ClaveProdServ = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalClaveProducto" Select p.Valor).Single
                    concepto.ClaveUnidad = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalClaveUnidad" Select p.Valor).Single
                    concepto.Unidad = _dbEntities.SATUnidad.Where(Function(s) s.IdClaveUnidad = concepto.ClaveUnidad).Select(Function(s) s.Nombre).FirstOrDefault
                    ' With quantity 1, the unit value and the amount are both the gross amount
                    ' before discount. For example, subtotal 100 and discount 10 give 110.0000
                    ' here and 10.0000 as Descuento. The final False turns off digit grouping, so
                    ' no thousands separator reaches later numeric conversions.
                    concepto.ValorUnitario = FormatNumber(venta.SubtotalAntesDeImpuestos + venta.DescuentoMonto, 4, , , False)
                    concepto.Descuento = FormatNumber(venta.DescuentoMonto, 4, , , False)
                    concepto.Cantidad = 1
                    concepto.Importe = FormatNumber(venta.SubtotalAntesDeImpuestos + venta.DescuentoMonto, 4, , , False)
                    ' "02" is the default and is replaced by "01" below when the sale carries no
                    ' tax.
                    concepto.ObjetoImp = "02"

                    ' These accumulators feed SubTotal, Descuento and Total at the end of the
                    ' method.
                    descuento += venta.DescuentoMonto
                    subtotal += venta.SubtotalAntesDeImpuestos + venta.DescuentoMonto

                    'Impuestos de la venta
                    Dim taxes As New List(Of ComprobanteConceptoImpuestosTraslado)
                    If venta.IVAMonto > 0.0 Then
                        ' The IVA base is the sum of pre-tax subtotals of this ticket's product
                        ' rows that carry IVA. DefaultIfEmpty makes it 0 when no row matches.
                        Dim baseVenta As Double = (From v In _dbEntities.VentaProducto
                                                   Where v.Venta.Ticket = venta.Ticket _
                                      And v.IVAMonto > 0.0 Select v.SubtotalAntesDeImpuestos).DefaultIfEmpty().Sum()
                        taxes.Add(New ComprobanteConceptoImpuestosTraslado() With {
                        .Impuesto = "002",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = CType((venta.IVAPorcentaje / 100.0).ToString.PadRight(8, CChar("0")), Decimal),
                        .Base = CType(FormatNumber(baseVenta, 4, , , False), Decimal),
                        .Importe = FormatNumber(venta.IVAMonto, 4, , , False)})
                    End If

                    If venta.IEPSMonto > 0.0 Then
                        ' The IEPS base follows the same rule as IVA, counting only rows with an
                        ' IEPS amount.
                        Dim baseVenta As Double = (From v In _dbEntities.VentaProducto
                                                   Where v.Venta.Ticket = venta.Ticket _
                                      And v.IEPSMonto > 0.0 Select v.SubtotalAntesDeImpuestos).DefaultIfEmpty().Sum()
                        taxes.Add(New ComprobanteConceptoImpuestosTraslado() With {
                        .Impuesto = "003",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = CType((venta.IEPSPorcentaje / 100.0).ToString.PadRight(8, CChar("0")), Decimal),
                        .Base = CType(FormatNumber(baseVenta, 4, , , False), Decimal),
                        .Importe = FormatNumber(venta.IEPSMonto, 4, , , False)})
                    End If

                    ' With no transfers, Impuestos stays Nothing. The grouping below filters such
                    ' concepts out.
                    If taxes.Count > 0 Then
                        Dim impuestosConcepto As New ComprobanteConceptoImpuestos
                        impuestosConcepto.Traslados = taxes.ToArray
                        concepto.Impuestos = impuestosConcepto
                    Else
                        concepto.ObjetoImp = "01"
                    End If

                    conceptos.Add(concepto)
                Next

                .Conceptos = conceptos.ToArray

                'Impuestos
                Dim taxesGlobal As New List(Of ComprobanteImpuestosTraslado)
                'IVA
                Dim totalIva As Double = (From a In allVentas Select a.IVAMonto).DefaultIfEmpty().Sum()
                If totalIva > 0 Then
                    ' One IVA summary line per rate, each with the sums of its lines.
                    For Each grupoIva In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "002").GroupBy(Function(t) t.TasaOCuota)
                        ' Each group's Base and Importe strings are parsed back with CDbl and
                        ' summed. For example, two 16% lines with bases 100.0000 and 50.0000 give
                        ' one line with base 150.0000.
                        taxesGlobal.Add(New ComprobanteImpuestosTraslado() With {
                        .Impuesto = "002",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = grupoIva.Key,
                        .Base = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Base)), 4, , , False),
                        .Importe = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Importe)), 4, , , False)})
                    Next
                End If
                'IEPS
                Dim totalIeps As Double = (From a In allVentas Select a.IEPSMonto).DefaultIfEmpty().Sum()
                If totalIeps > 0 Then
                    ' Same rate grouping as IVA, restricted to IEPS transfers (code "003").
                    For Each grupoIeps In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "003").GroupBy(Function(t) t.TasaOCuota)
                        taxesGlobal.Add(New ComprobanteImpuestosTraslado() With {
                        .Impuesto = "003",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = grupoIeps.Key,
                        .Base = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Base)), 4, , , False),
                        .Importe = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Importe)), 4, , , False)})
                    Next
                End If

                Dim comprobanteImpuestos As New ComprobanteImpuestos
                comprobanteImpuestos.Traslados = taxesGlobal.ToArray
                ' The tax total comes from the sales' own IVA and IEPS amounts over all of
                ' allVentas, rounded to two decimals, not from the summary lines above.
                comprobanteImpuestos.TotalImpuestosTrasladados = FormatNumber(totalIva + totalIeps, 2, , , False)
                .Impuestos = comprobanteImpuestos

                'Cantidades
                .SubTotal = FormatNumber(subtotal, 2, , , False)
                .Descuento = FormatNumber(descuento, 2, , , False)
                ' Total is gross subtotal minus discount plus taxes. For example, 110 − 10 + 16
                ' gives 116.00.
                .Total = FormatNumber(subtotal - descuento + (totalIva + totalIeps), 2, , , False)
            End With

            ' The comprobante is returned as an object only, with no serialization or stamping
            ' done here.
            Return bill
        End Function

#End Region

    End Class
End Namespace
