' Builds an unsigned global CFDI invoice object from a Factura header, a list of sale tickets and
' configuration entries. Emitter, receiver and header fields are copied from the Factura. Each
' ticket with a positive pre-tax subtotal becomes one concept with quantity 1, plus IVA and IEPS
' transfer entries whose bases are summed from that ticket's product rows in _dbEntities. Those
' line-level transfers are then grouped by rate into document-level summaries, and the subtotal,
' discount and total are accumulated while the loop runs.
Imports System.Data
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports System.Xml.Serialization
Imports AlraTec.PoS.CFDI
Imports System.Net.Mail
Imports System.Net.Configuration
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.UI.WebControls

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' allConfig must hold exactly one entry for each of FacturaGlobalDescripcion,
        ''' FacturaGlobalClaveProducto and FacturaGlobalClaveUnidad, because Single throws on zero
        ''' or several matches. Those lookups only run when at least one ticket qualifies.
        ''' </summary>
        Public Function generarXMLComprobanteGlobal(fac As Factura, allVentas As List(Of Venta), allConfig As List(Of ConfiguracionModel)) As Comprobante
            Dim emisor As New ComprobanteEmisor
            emisor.Rfc = fac.EmisorRFC
            emisor.Nombre = fac.EmisorRazonSocial.ToUpper
            emisor.RegimenFiscal = fac.EmisorRegimenFiscal

            Dim receptor As New ComprobanteReceptor
            receptor.Rfc = fac.ReceptorRFC
            receptor.Nombre = fac.ReceptorRazonSocial.ToUpper
            receptor.UsoCFDI = fac.IdUsoCFDI

            Dim comp As New Comprobante()
            comp.Version = fac.Version
            comp.TipoDeComprobante = fac.TipoDeComprobante
            ' The issue date is the current time, not any ticket's sale date.
            comp.Fecha = GlobalFunctions.FechaCFDI(Now)
            comp.Emisor = emisor
            comp.Receptor = receptor
            comp.Serie = fac.Serie
            comp.Folio = fac.Folio
            comp.CondicionesDePago = "CONTADO"
            comp.MetodoPago = fac.IdMetodoPago
            comp.FormaPago = fac.IdFormaPago
            comp.Moneda = fac.IdMoneda
            comp.LugarExpedicion = fac.LugarExpedicion

            Dim allConceptos As New List(Of ComprobanteConcepto)
            Dim subtotal As Double = 0.0
            Dim descuento As Double = 0.0
            For Each v In allVentas
                'ya no se filtra por FacturaVerificada (venta.Facturada = True), porque en PoS.ProcessTickets si el ticket ya fue facturado, la función que agarra los folios no regresa los tickets
                If v.SubtotalAntesDeImpuestos > 0 Then
                    Dim concepto As New ComprobanteConcepto
                    concepto.NoIdentificacion = v.Ticket
                    concepto.Descripcion = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalDescripcion").Select(Function(p) p.Valor).Single
                    concepto.ClaveProdServ = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalClaveProducto").Select(Function(p) p.Valor).Single
                    concepto.ClaveUnidad = (From p In allConfig Where p.IdConfiguracion = "FacturaGlobalClaveUnidad").Select(Function(p) p.Valor).Single
                    ' FirstOrDefault leaves Unidad as Nothing when the unit key has no SATUnidad
                    ' row.
                    concepto.Unidad = (From s In _dbEntities.SATUnidad Where s.IdClaveUnidad = concepto.ClaveUnidad).Select(Function(s) s.Nombre).FirstOrDefault
                    ' ValorUnitario is the gross amount before discount. For example, a ticket
                    ' with a subtotal of 90 and a discount of 10 gives ValorUnitario and Importe
                    ' of 100.0000 and Descuento of 10.0000. TriState.False turns off digit
                    ' grouping, so 1234.5 is written as 1234.5000 and not 1,234.5000.
                    concepto.ValorUnitario = FormatNumber(v.SubtotalAntesDeImpuestos + v.DescuentoMonto, 4, , , TriState.False)
                    concepto.Descuento = FormatNumber(v.DescuentoMonto, 4, , , TriState.False)
                    concepto.Cantidad = 1
                    concepto.Importe = FormatNumber(v.SubtotalAntesDeImpuestos + v.DescuentoMonto, 4, , , TriState.False)

                    descuento += v.DescuentoMonto
                    ' subtotal collects gross amounts, so the discount is subtracted only once,
                    ' when the total is computed.
                    subtotal += v.SubtotalAntesDeImpuestos + v.DescuentoMonto

                    Dim allImpuestos As New List(Of ComprobanteConceptoImpuestosTraslado)

                    If v.IVAMonto > 0 Then
                        ' The base is the sum of the pre-tax subtotals of the ticket's products
                        ' that carry IVA. DefaultIfEmpty makes the sum 0 when none match. This
                        ' query runs once per taxed ticket.
                        Dim baseIVA As Double = (From p In _dbEntities.VentaProducto Where p.Venta.Ticket = v.Ticket And p.IVAMonto > 0).Select(Function(vp) vp.SubtotalAntesDeImpuestos).DefaultIfEmpty.Sum()
                        ' The rate is written as a fraction right-padded with zeros to 8
                        ' characters: 16 becomes 0.16 and then "0.160000". PadRight never
                        ' shortens, so longer fractions stay as they are.
                        allImpuestos.Add(New ComprobanteConceptoImpuestosTraslado() With {.Base = FormatNumber(baseIVA, 4, , , TriState.False), .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = (v.IVAPorcentaje / 100).ToString.PadRight(8, "0"c), .Importe = FormatNumber(v.IVAMonto, 4, , , TriState.False)})
                    End If

                    If v.IEPSMonto > 0 Then
                        Dim baseIEPS As Double = (From p In _dbEntities.VentaProducto Where p.Venta.Ticket = v.Ticket And p.IEPSMonto > 0).Select(Function(vp) vp.SubtotalAntesDeImpuestos).DefaultIfEmpty.Sum()
                        allImpuestos.Add(New ComprobanteConceptoImpuestosTraslado() With {.Base = FormatNumber(baseIEPS, 4, , , TriState.False), .Impuesto = "003", .TipoFactor = "Tasa", .TasaOCuota = (v.IEPSPorcentaje / 100).ToString.PadRight(8, "0"c), .Importe = FormatNumber(v.IEPSMonto, 4, , , TriState.False)})
                    End If

                    ' Concepts without taxes keep Impuestos as Nothing, and the summary queries
                    ' below filter these out.
                    If allImpuestos.Count > 0 Then
                        Dim impuestos2 As New ComprobanteConceptoImpuestos()
                        impuestos2.Traslados = allImpuestos.ToArray
                        concepto.Impuestos = impuestos2
                    End If
                    allConceptos.Add(concepto)
                End If
            Next
            comp.Conceptos = allConceptos.ToArray

            Dim allTraslados As New List(Of ComprobanteImpuestosTraslado)
            Dim totalIVA As Double = allVentas.Select(Function(a) a.IVAMonto).DefaultIfEmpty(0).Sum()
            If totalIVA > 0 Then
                ' One summary entry per IVA rate, each with the sum of its lines.
                For Each grupoIva In allConceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "002").GroupBy(Function(t) t.TasaOCuota)
                    ' Line amounts are stored as strings, so they are parsed back with CDbl before
                    ' summing. For example, two lines at "0.160000" of 16.0000 and 8.0000 give one
                    ' entry of 24.0000. Rates only merge when their padded strings match exactly.
                    allTraslados.Add(New ComprobanteImpuestosTraslado() With {.Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = grupoIva.Key, .Importe = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Importe)), 4, , , TriState.False)})
                Next
            End If
            Dim totalIEPS As Double = allVentas.Select(Function(a) a.IEPSMonto).DefaultIfEmpty(0).Sum()
            If totalIEPS > 0 Then
                For Each grupoIeps In allConceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "003").GroupBy(Function(t) t.TasaOCuota)
                    allTraslados.Add(New ComprobanteImpuestosTraslado() With {.Impuesto = "003", .TipoFactor = "Tasa", .TasaOCuota = grupoIeps.Key, .Importe = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Importe)), 4, , , TriState.False)})
                Next
            End If

            Dim impuestos As New ComprobanteImpuestos()
            impuestos.Traslados = allTraslados.ToArray
            ' The tax total comes from the ticket-level amounts across every ticket in allVentas
            ' and is rounded to 2 decimals, while the per-rate entries use 4 decimals.
            impuestos.TotalImpuestosTrasladados = FormatNumber(totalIVA + totalIEPS, 2, , , TriState.False)
            comp.Impuestos = impuestos
            comp.SubTotal = FormatNumber(subtotal, 2, , , TriState.False)
            comp.Descuento = FormatNumber(descuento, 2, , , TriState.False)
            ' For example, a subtotal of 100, a discount of 10 and IVA of 14.40 give a total of
            ' 104.40.
            comp.Total = FormatNumber(subtotal - descuento + (totalIVA + totalIEPS), 2, , , TriState.False)

            Return comp
        End Function

    End Class
End Namespace
