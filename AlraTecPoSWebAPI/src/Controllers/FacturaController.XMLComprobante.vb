Imports System.Data.Entity
Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.WebAPI.Contextos
Imports AlraTec.PoS.ClassLibrary
Imports System.Web
Imports System.Data.Entity.Validation
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.WebAPI.Utilerias
Imports AlraTec.PoS.WebAPI.Utilerias.FacturaTools

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController


        ''' <summary>
        ''' Builds the CFDI for a stored invoice from the sales lines linked to it. Throws if any
        ''' billed product lacks its SAT product or unit code, so no partial document is returned.
        ''' </summary>
        Public Function generarXMLComprobante(fac As Factura) As Comprobante
            ' The issuer and receiver blocks are copied straight from the stored invoice. Their
            ' names are upper-cased, so EmisorRazonSocial and ReceptorRazonSocial must not be
            ' Nothing or the call throws before anything is built.
            Dim emisor As New ComprobanteEmisor
            emisor.Rfc = fac.EmisorRFC
            emisor.Nombre = fac.EmisorRazonSocial.ToUpper
            emisor.RegimenFiscal = fac.EmisorRegimenFiscal

            Dim receptor As New ComprobanteReceptor
            receptor.Rfc = fac.ReceptorRFC
            receptor.Nombre = fac.ReceptorRazonSocial.ToUpper
            receptor.UsoCFDI = fac.IdUsoCFDI

            ' Version and TipoDeComprobante come from the invoice row, so this method writes
            ' whichever CFDI version the row states instead of fixing one.
            Dim comp As New Comprobante
            comp.Version = fac.Version
            comp.TipoDeComprobante = fac.TipoDeComprobante

            ' The stamp uses the current server time rather than a date stored on the invoice.
            comp.Fecha = FechaCFDI(Now)
            comp.Emisor = emisor
            comp.Receptor = receptor
            comp.Serie = fac.Serie
            comp.Folio = fac.Folio
            ' Payment conditions are the literal "CONTADO" for every invoice, whatever the stored
            ' payment method or form says.
            comp.CondicionesDePago = "CONTADO"
            comp.MetodoPago = fac.IdMetodoPago
            comp.FormaPago = fac.IdFormaPago
            comp.Moneda = fac.IdMoneda
            comp.LugarExpedicion = fac.LugarExpedicion

            ' Distinct keeps a sale linked more than once from repeating its lines.
            Dim ventas = _dbEntities.FacturaVenta.Where(Function(fv) fv.IdFactura = fac.IdFactura).Select(Function(fv) fv.Venta.IdVenta).Distinct().ToList()
            ' Ordering by ticket and then line id fixes the order of the concepts.
            Dim vpro = _dbEntities.VentaProducto.Where(Function(vp) ventas.Contains(vp.IdVenta)).OrderBy(Function(vp) vp.Venta.Ticket).ThenBy(Function(vp) vp.IdVentaProducto).Select(Function(vp) vp).ToList()

            ' One pass over the sales lines builds the concepts and also accumulates the header
            ' subtotal and discount. Only lines that pass the positive-subtotal filter add to
            ' either sum.
            Dim conceptos As New List(Of ComprobanteConcepto)
            Dim subtotalComprobante As Double = 0
            Dim descuentoComprobante As Double = 0
            ' For example, a line with subtotal 90, discount 10 and 16% IVA of 14.40 gives Importe
            ' 100.0000, Descuento 10.0000 and an IVA transfer with Base 90.0000 and Importe
            ' 14.4000. Alone it gives SubTotal 100.00, Descuento 10.00 and Total 104.40.
            For Each detalleVenta In vpro
                ' Lines whose pre-tax subtotal is not positive are left out entirely, together
                ' with their discount and taxes.
                If detalleVenta.SubtotalAntesDeImpuestos > 0 Then
                    Dim concepto As New ComprobanteConcepto
                    With concepto
                        .NoIdentificacion = detalleVenta.CodigoProducto
                        .Descripcion = detalleVenta.Producto.Nombre.ToUpper
                        ' The SAT key checks run only for lines that passed the subtotal filter. A
                        ' product on a zero-value line can lack its keys without stopping the
                        ' document.
                        If Not detalleVenta.Producto.IdClaveProdServicio Is Nothing Then
                            .ClaveProdServ = detalleVenta.Producto.IdClaveProdServicio
                        Else
                            Throw New Exception("El producto: " & detalleVenta.CodigoProducto & " - " & detalleVenta.Producto.Nombre.ToUpper & " no tiene clave de producto o servicio SAT")
                        End If
                        If Not detalleVenta.Producto.IdClaveUnidad Is Nothing Then
                            .ClaveUnidad = detalleVenta.Producto.IdClaveUnidad
                            ' Unidad is read through the product's SATUnidad navigation, which is
                            ' reached only after IdClaveUnidad has been confirmed to be set.
                            .Unidad = detalleVenta.Producto.SATUnidad.Nombre
                        Else
                            Throw New Exception("El producto: " & detalleVenta.CodigoProducto & " - " & detalleVenta.Producto.Nombre.ToUpper & " no tiene clave de unidad SAT")
                        End If
                        ' Unit value is the price before discount. For example, subtotal 90,
                        ' discount 10 and quantity 4 give 25.0000. TriState.False leaves out
                        ' thousands separators.
                        .ValorUnitario = FormatNumber(((detalleVenta.SubtotalAntesDeImpuestos + detalleVenta.DescuentoMontoTotal) / detalleVenta.Cantidad), 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        .Descuento = FormatNumber(detalleVenta.DescuentoMontoTotal, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        .Cantidad = FormatNumber(detalleVenta.Cantidad, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ' Importe is also gross. The discount travels separately in Descuento, and
                        ' SubTotal and Total depend on that split.
                        .Importe = FormatNumber(detalleVenta.SubtotalAntesDeImpuestos + detalleVenta.DescuentoMontoTotal, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        ' Discount and gross amount are summed from the raw values, not from the
                        ' four-decimal strings, so header rounding happens only once, at the end.
                        descuentoComprobante += detalleVenta.DescuentoMontoTotal
                        subtotalComprobante += (detalleVenta.SubtotalAntesDeImpuestos + detalleVenta.DescuentoMontoTotal)
                        Dim trasladosConcepto As New List(Of ComprobanteConceptoImpuestosTraslado)
                        ' The tax base is the discounted pre-tax subtotal, 90 in the example
                        ' above, not the gross Importe. A zero IVA amount adds no IVA entry, even
                        ' when a rate is stored.
                        If detalleVenta.IVAMonto > 0 Then
                            ' TasaOCuota is the percentage over 100 turned into text and
                            ' right-padded with zeros to eight characters, so 16 becomes "0.16"
                            ' and then "0.160000". PadRight never shortens a longer string.
                            trasladosConcepto.Add(New ComprobanteConceptoImpuestosTraslado With {
                                                .Base = FormatNumber(detalleVenta.SubtotalAntesDeImpuestos, 4, TriState.UseDefault, TriState.UseDefault, TriState.False),
                                                .Impuesto = "002",
                                                .TipoFactor = "Tasa",
                                                .TasaOCuota = (detalleVenta.IVAPorcentaje / 100).ToString().PadRight(8, "0"),
                                                .Importe = FormatNumber(detalleVenta.IVAMonto, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            })
                        End If
                        ' IEPS follows the same pattern with tax code "003". A line with both
                        ' taxes gets two transfers that share the same Base.
                        If detalleVenta.IEPSMonto > 0 Then
                            trasladosConcepto.Add(New ComprobanteConceptoImpuestosTraslado With {
                                                .Base = FormatNumber(detalleVenta.SubtotalAntesDeImpuestos, 4, TriState.UseDefault, TriState.UseDefault, TriState.False),
                                                .Impuesto = "003",
                                                .TipoFactor = "Tasa",
                                                .TasaOCuota = (detalleVenta.IEPSPorcentaje / 100).ToString().PadRight(8, "0"),
                                                .Importe = FormatNumber(detalleVenta.IEPSMonto, 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                                            })
                        End If
                        ' Impuestos stays Nothing on untaxed lines. The summary loop below filters
                        ' on that.
                        If trasladosConcepto.Count > 0 Then
                            Dim impuestos As New ComprobanteConceptoImpuestos
                            impuestos.Traslados = trasladosConcepto.ToArray
                            .Impuestos = impuestos
                        End If
                    End With
                    conceptos.Add(concepto)
                End If
            Next
            ' If no line has a positive subtotal, Conceptos is an empty array and every header
            ' amount below comes out as zero.
            comp.Conceptos = conceptos.ToArray

            Dim traslados As New List(Of ComprobanteImpuestosTraslado)
            Dim totalImpuestosTrasladados002 As Double = 0
            Dim totalImpuestosTrasladados003 As Double = 0
            ' This first pass only adds up each tax from the concepts' formatted four-decimal
            ' Importe values. Those sums decide below whether a tax gets header entries, and they
            ' feed TotalImpuestosTrasladados and Total.
            For Each tr In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados)
                Select Case tr.Impuesto
                    Case "002"
                        totalImpuestosTrasladados002 += tr.Importe
                    Case "003"
                        totalImpuestosTrasladados003 += tr.Importe
                End Select
            Next
            ' Grouping uses the TasaOCuota text as the key. For example, two 16% lines with 14.40
            ' and 1.60 yield one "0.160000" entry of 16.0000, and a different rate gets its own
            ' entry.
            If totalImpuestosTrasladados002 > 0 Then
                ' One invoice-level entry per distinct rate, each with the sum of its lines.
                For Each grupoIva In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "002").GroupBy(Function(t) t.TasaOCuota)
                    ' CDbl turns each formatted line Importe back into a number before summing, so
                    ' the header figure is the total of already-rounded line amounts.
                    traslados.Add(
                        New ComprobanteImpuestosTraslado With {
                            .Impuesto = "002",
                            .TipoFactor = "Tasa",
                            .TasaOCuota = grupoIva.Key,
                            .Importe = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Importe)), 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        }
                    )
                Next
            End If
            ' IEPS header entries are built the same way as IVA, from only the "003" transfers,
            ' and are appended after all the IVA entries.
            If totalImpuestosTrasladados003 > 0 Then
                For Each grupoIeps In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "003").GroupBy(Function(t) t.TasaOCuota)
                    traslados.Add(
                        New ComprobanteImpuestosTraslado With {
                            .Impuesto = "003",
                            .TipoFactor = "Tasa",
                            .TasaOCuota = grupoIeps.Key,
                            .Importe = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Importe)), 4, TriState.UseDefault, TriState.UseDefault, TriState.False)
                        }
                    )
                Next
            End If

            Dim imps As New ComprobanteImpuestos
            ' When no line carries tax, Traslados is an empty array and TotalImpuestosTrasladados
            ' is 0.00, but the Impuestos block is still attached.
            imps.Traslados = traslados.ToArray
            ' Line amounts carry four decimals, while the invoice totals are rounded to two.
            imps.TotalImpuestosTrasladados = FormatNumber(totalImpuestosTrasladados002 + totalImpuestosTrasladados003, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
            comp.Impuestos = imps
            ' SubTotal is the gross pre-discount sum, so the discount is subtracted only once, in
            ' Total.
            comp.SubTotal = FormatNumber(subtotalComprobante, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
            comp.Descuento = FormatNumber(descuentoComprobante, 2, TriState.UseDefault, TriState.UseDefault, TriState.False)
            ' Total is SubTotal minus Descuento plus transferred taxes, computed from the
            ' unrounded sums.
            comp.Total = FormatNumber(subtotalComprobante - descuentoComprobante + (totalImpuestosTrasladados002 + totalImpuestosTrasladados003), 2, TriState.UseDefault, TriState.UseDefault, TriState.False)

            ' The method only reads from the database and returns the built object. Any
            ' serialization, stamping or storage happens in the caller.
            Return comp
        End Function

    End Class

End Namespace
