' Builds a CFDI version 4.0 Comprobante from a Factura: header, issuer and receiver data, then one
' concept per sold product line of every sale linked to the invoice. The product lines are read
' through _dbEntities via FacturaVenta, and their amounts are added to running totals while each
' concept is built. The finished concepts are then read again to sum their transferred taxes and
' group them by rate for the document-level summary. A product without a SAT product/service key
' or unit key throws, so no partial Comprobante is returned.
Imports System.Data.Entity
Imports System.Data.SqlClient

Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Results

Imports System.Xml.Serialization

Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4

Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Imports System.Net.Http.Formatting
Imports Newtonsoft.Json
Imports Flurl.Http

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

        Public Function generarXMLComprobante_v4(fac As Factura) As CFDI_v4.Comprobante
            ' Fecha is the moment of generation (Now), not a date stored on the invoice;
            ' CondicionesDePago and Exportacion are fixed values for every document.
            Dim comp As New CFDI_v4.Comprobante With {
                .Version = "4.0",
                .TipoDeComprobante = fac.TipoDeComprobante,
                .Fecha = FechaCFDI(Now()),
                .Serie = fac.Serie,
                .Folio = fac.Folio,
                .CondicionesDePago = "CONTADO",
                .MetodoPago = fac.IdMetodoPago,
                .FormaPago = fac.IdFormaPago,
                .Moneda = fac.IdMoneda,
                .Exportacion = "01",
                .LugarExpedicion = fac.LugarExpedicion
            }

            comp.Emisor = New CFDI_v4.ComprobanteEmisor With {
                    .Rfc = fac.EmisorRFC,
                    .Nombre = fac.EmisorRazonSocial.ToUpper,
                    .RegimenFiscal = fac.EmisorRegimenFiscal
                }

            comp.Receptor = New CFDI_v4.ComprobanteReceptor() With {
                .Rfc = fac.ReceptorRFC,
                .Nombre = fac.ReceptorRazonSocial.ToUpper,
                .UsoCFDI = fac.IdUsoCFDI,
                .DomicilioFiscalReceptor = fac.ReceptorCodigoPostal,
                .RegimenFiscalReceptor = fac.ReceptorRegimenFiscal
            }

            'Desglose de factura
            'la relacion de la factura con las ventas es muchos a 1
            Dim idVentas As List(Of Integer) = (From fv In _dbEntities.FacturaVenta
                                                Where fv.IdFactura = fac.IdFactura
                                                Select fv.Venta.IdVenta).Distinct.ToList

            ' All product lines of the linked sales are loaded in one query, ordered by ticket and
            ' then by line id, which fixes the order of the concepts in the document.
            Dim vProductos As List(Of VentaProducto) = (From vp In _dbEntities.VentaProducto
                                                        Where idVentas.Contains(vp.IdVenta)
                                                        Order By vp.Venta.Ticket, vp.IdVentaProducto
                                                        Select vp).ToList

            Dim conceptos As New List(Of CFDI_v4.ComprobanteConcepto)
            Dim totalDescuentosConceptos As Double = 0
            Dim totalImportesConceptos As Double = 0
            For Each vProd In vProductos
                ' Lines whose pre-tax subtotal is zero or negative are skipped entirely: they
                ' produce no concept and add nothing to the totals or tax sums.
                If vProd.SubtotalAntesDeImpuestos > 0 Then
                    Dim cpt As New CFDI_v4.ComprobanteConcepto
                    With cpt
                        .NoIdentificacion = vProd.CodigoProducto
                        .Descripcion = vProd.Producto.Nombre.ToUpper
                        'catalogos SAT
                        If vProd.Producto.IdClaveProdServicio IsNot Nothing Then
                            .ClaveProdServ = vProd.Producto.IdClaveProdServicio
                        Else
                            Throw New Exception("El producto: " & vProd.CodigoProducto & " - " & vProd.Producto.Nombre.ToUpper & " no tiene clave de producto o servicio SAT")
                        End If

                        If vProd.Producto.IdClaveUnidad IsNot Nothing Then
                            .ClaveUnidad = vProd.Producto.IdClaveUnidad
                            .Unidad = vProd.Producto.SATUnidad.Nombre
                        Else
                            Throw New Exception("El producto: " & vProd.CodigoProducto & " - " & vProd.Producto.Nombre.ToUpper & " no tiene clave de unidad SAT")
                        End If

                        ' The unit value is the pre-discount amount per unit: subtotal 90,
                        ' discount 10 and quantity 2 give (90+10)/2 = 50.0000. Importe is then 100
                        ' with Descuento 10, so Importe minus Descuento equals the taxable base of
                        ' 90. FormatNumber with TriState.False yields four decimals with no digit
                        ' grouping.
                        .ValorUnitario = FormatNumber(((vProd.SubtotalAntesDeImpuestos + vProd.DescuentoMontoTotal) / vProd.Cantidad), 4, , , TriState.False)
                        .Descuento = FormatNumber(vProd.DescuentoMontoTotal, 4, , , TriState.False)
                        .Cantidad = FormatNumber(vProd.Cantidad, 4, , , TriState.False)
                        .Importe = FormatNumber((vProd.SubtotalAntesDeImpuestos + vProd.DescuentoMontoTotal), 4, , , TriState.False)
                        ' This default of "02" is replaced by "01" further down when the line ends
                        ' up with no transferred tax.
                        .ObjetoImp = "02"

                        ' The running totals use the unrounded Double amounts, not the
                        ' four-decimal formatted strings set on the concept.
                        totalDescuentosConceptos += vProd.DescuentoMontoTotal
                        totalImportesConceptos += vProd.SubtotalAntesDeImpuestos + vProd.DescuentoMontoTotal
                    End With

                    Dim impConc As New List(Of CFDI_v4.ComprobanteConceptoImpuestosTraslado)
                    ' Each tax uses the after-discount subtotal as its base. IVA is code "002" and
                    ' IEPS is "003", and a tax is attached only when its amount is positive. The
                    ' rate is the percentage over 100, padded with zeros to eight characters: 16
                    ' becomes 0.16 and then "0.160000".
                    If vProd.IVAMonto > 0 Then
                        impConc.Add(New CFDI_v4.ComprobanteConceptoImpuestosTraslado() With {
                            .Base = FormatNumber(vProd.SubtotalAntesDeImpuestos, 4, , , TriState.False),
                            .Impuesto = "002",
                            .TipoFactor = "Tasa",
                            .TasaOCuota = ((vProd.IVAPorcentaje / 100).ToString.PadRight(8, "0")),
                            .Importe = FormatNumber(vProd.IVAMonto, 4, , , TriState.False)
                        })
                    End If

                    If vProd.IEPSMonto > 0 Then
                        impConc.Add(New CFDI_v4.ComprobanteConceptoImpuestosTraslado() With {
                            .Base = FormatNumber(vProd.SubtotalAntesDeImpuestos, 4, , , TriState.False),
                            .Impuesto = "003",
                            .TipoFactor = "Tasa",
                            .TasaOCuota = ((vProd.IEPSPorcentaje / 100).ToString.PadRight(8, "0")),
                            .Importe = FormatNumber(vProd.IEPSMonto, 4, , , TriState.False)
                        })
                    End If

                    ' Concepts get an Impuestos node only when at least one tax was added, so
                    ' later loops must skip concepts whose Impuestos is Nothing.
                    If impConc.Count > 0 Then
                        Dim imps As New CFDI_v4.ComprobanteConceptoImpuestos
                        imps.Traslados = impConc.ToArray
                        cpt.Impuestos = imps
                    Else
                        cpt.ObjetoImp = "01"
                    End If

                    conceptos.Add(cpt)
                End If
            Next
            comp.Conceptos = conceptos.ToArray()

            'impuestos
            Dim impGenTras As New List(Of CFDI_v4.ComprobanteImpuestosTraslado)

            Dim totalIVAValor As Double = 0
            Dim totalIEPSValor As Double = 0

            ' The header totals are summed from the per-line Importe values already rounded to
            ' four decimals. This keeps them in step with the amounts printed on the lines.
            For Each cpt In conceptos
                If cpt.Impuestos Is Nothing Then Continue For
                For Each impCpte As CFDI_v4.ComprobanteConceptoImpuestosTraslado In cpt.Impuestos.Traslados
                    Select Case impCpte.Impuesto
                        Case "002"
                            totalIVAValor += impCpte.Importe
                        Case "003"
                            totalIEPSValor += impCpte.Importe
                    End Select
                Next
            Next

            ' Grouping is on the padded rate text, so only lines whose rate formats identically
            ' are merged. CDbl turns the formatted Base and Importe back into numbers before each
            ' group is summed.
            If totalIVAValor > 0 Then
                ' One summary entry per IVA rate, each with the sums of its lines.
                For Each grupoIva In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "002").GroupBy(Function(t) t.TasaOCuota)
                    impGenTras.Add(New CFDI_v4.ComprobanteImpuestosTraslado With {
                        .Impuesto = "002",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = grupoIva.Key,
                        .Base = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Base)), 4, , , TriState.False),
                        .Importe = FormatNumber(grupoIva.Sum(Function(t) CDbl(t.Importe)), 4, , , TriState.False)
                    })
                Next
            End If

            ' IEPS entries are built in the same way and appended after all IVA entries, so the
            ' Traslados array lists IVA rates first.
            If totalIEPSValor > 0 Then
                For Each grupoIeps In conceptos.Where(Function(c) c.Impuestos IsNot Nothing).SelectMany(Function(c) c.Impuestos.Traslados).Where(Function(t) t.Impuesto = "003").GroupBy(Function(t) t.TasaOCuota)
                    impGenTras.Add(New CFDI_v4.ComprobanteImpuestosTraslado With {
                        .Impuesto = "003",
                        .TipoFactor = "Tasa",
                        .TasaOCuota = grupoIeps.Key,
                        .Base = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Base)), 4, , , TriState.False),
                        .Importe = FormatNumber(grupoIeps.Sum(Function(t) CDbl(t.Importe)), 4, , , TriState.False)
                    })
                Next
            End If


            ' When no line carries tax, Traslados is an empty array and the total is 0.00. The
            ' total here is rounded to two decimals, while the per-rate entries keep four.
            Dim impGen As New CFDI_v4.ComprobanteImpuestos With {
                .Traslados = impGenTras.ToArray(),
                .TotalImpuestosTrasladados = FormatNumber((totalIVAValor + totalIEPSValor), 2, , , TriState.False)
            }
            comp.Impuestos = impGen

            comp.SubTotal = FormatNumber(totalImportesConceptos, 2, , , TriState.False)
            comp.Descuento = FormatNumber(totalDescuentosConceptos, 2, , , TriState.False)
            ' Total is SubTotal minus Descuento plus all transferred taxes, computed from
            ' unrounded sums and then rounded. Importes 100, discount 10 and IVA 14.4 give 90 +
            ' 14.4 = 104.40.
            comp.Total = FormatNumber((totalImportesConceptos - totalDescuentosConceptos) + (totalIVAValor + totalIEPSValor), 2, , , TriState.False)

            Return comp
        End Function

    End Class
End Namespace
