' Gathers the sales that still await invoicing so that invoices can be built for a period.
' getAllVentasSinFacturar4 turns a periodicity code (daily "01", monthly "04" or bimonthly "05"),
' a year and a month code into a start date and the first instant after the period. It then passes
' them to getAllVentasSinFacturar2, which picks charged, uncancelled, non-platform tickets of one
' branch, reloads each sale through VentaController and filters or marks it by payment type.
' getAllVentasSinFacturarPlataformas2 is a separate path for delivery-platform sales, reading the
' sales and their lines straight from the shared _dbEntities context in two queries.
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Net.Http.Formatting
Imports System.Data.Entity
Imports System.Net.Mail
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.WebAPI.My.Resources
Imports System.Data.Entity.Infrastructure
Imports OfficeOpenXml
Imports System.Net.Mime.MediaTypeNames
Imports System.Web
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports SKIA.PrintTicket
Imports System.IO.File
Imports System.Net.Http.Headers
Imports System.ServiceModel.Security
Imports AlraTec.PoS.WebAPI.My.Resources.Resources

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        Private Function getAllVentasSinFacturar2(idSucursal As String, fechaInicial As Date, fechaFinal As Date, idTipoPago As String) As List(Of VentaModel)
            ' Only the ticket numbers are read here. A sale counts as pending when Facturado is
            ' False or its invoice status is not "FAC", so a sale with Facturado True but another
            ' status still qualifies. Both ends of the date range are inclusive.
            Dim ventas = (From v In _dbEntities.Venta
                          Where (v.Facturado = False Or
                                 v.IdStatusFactura <> "FAC") And
                                v.IdStatus <> "CAN" And
                                v.IdSucursal = idSucursal And
                                v.Cobrado = True And
                                v.Uber = False And
                                v.Rappi = False And
                                v.Didi = False And
                                (v.Fecha >= fechaInicial AndAlso
                                 v.Fecha <= fechaFinal)
                          Order By v.Ticket Select v.Ticket).ToList()

            Dim ventasModel As List(Of VentaModel) = New List(Of VentaModel)
            ' Each ticket is reloaded through VentaController.getVenta2, one call per ticket, so
            ' the model carries the lines and payments that the checks below inspect.
            Dim objVentaController As New VentaController
            For Each numTicket As String In ventas
                Dim ventaModel As VentaModel = objVentaController.getVenta2(numTicket)
                'P_Ticket_Partidas_ConsultarModif si trae de la tabla ProductoVenta
                'PAsar el Almacen Destino, De que almacen se traspaso esta venta si tiene
                'PAra no considerar ventas que tuvieron Traspaso y poner un status CAM y las facturen por la venta en donde se hizo traspaso
                Dim TieneTraspaso = False
                ' The sale is flagged as having a transfer as soon as any one of its lines names a
                ' transfer warehouse.
                For Each PartidaVenta In ventaModel.AllPartidas
                    If PartidaVenta.IdAlmacenTraspaso IsNot Nothing Then
                        TieneTraspaso = True
                    End If
                Next
                ' Sales with a zero or negative total, and platform sales, are rechecked on the
                ' reloaded model and skipped. The transfer clause only matches when the total is
                ' already non-positive, so a sale with a transfer and a positive total goes on.
                If ventaModel.Total <= 0 Or ventaModel.Didi Or ventaModel.Uber Or ventaModel.Rappi Or (TieneTraspaso And ventaModel.Total <= 0) Then
                    'no sumar los aplicados
                Else
                    ' The value "all" returns every remaining sale with all of its payments left
                    ' as they are.
                    If idTipoPago = "all" Then
                        ventasModel.Add(ventaModel)
                    Else
                        ' Counts the distinct payment type ids of the sale. For example, three
                        ' payments with ids A, A and B give 2, so the sale is treated as a mixed
                        ' payment.
                        Dim tiposPagos = (From p In ventaModel.AllPagos Select TipoPago = p.IdTipoPago).Distinct.Count
                        If tiposPagos > 1 Then
                            'VEntas que se pagaron con almenos 2 tipos de pagos diferentes, de tener pago mixtos
                            ventaModel.PagoMixto = True
                            '26/11/2018, P/No meter ventas con pagos mixtos
                            If idTipoPago = "Mixto" Then
                            Else
                                ' Unless the caller asked for "Mixto", the text starts with a note
                                ' that the ticket is left out of the global invoice and states how
                                ' many payment forms it has.
                                ventaModel.PagoMixtoTxt = "Este ticket no se incluye en la factura global, " & vbNewLine &
                             "porque tiene " & tiposPagos & " formas de pago." & vbNewLine
                            End If
                            ' In both cases one line per payment follows, with its type and its
                            ' amount formatted as currency.
                            For Each pago In ventaModel.AllPagos
                                ventaModel.PagoMixtoTxt &= pago.IdTipoPago & ": " & FormatCurrency(pago.Monto) & vbNewLine
                            Next

                            ' Mixed-payment sales are added whatever type was requested, carrying
                            ' PagoMixto and the explanatory text.
                            ventasModel.Add(ventaModel)
                        Else
                            'Obtener solo el pago que coincida con el pago de la consulta.
                            ventaModel.AllPagos = (From p In ventaModel.AllPagos
                                                   Where p.IdTipoPago = idTipoPago
                                                   Select p).ToList()

                            ' A single-type sale keeps only the payments of the requested type and
                            ' is returned only if at least one remains. A sale paid wholly in
                            ' another type drops out.
                            If ventaModel.AllPagos.Count > 0 Then
                                ventasModel.Add(ventaModel)
                            End If
                        End If
                    End If
                End If
            Next

            ' The list keeps the ticket order from the first query.
            Return ventasModel
        End Function

        ''' <summary>
        ''' Returns the not yet invoiced, uncancelled sales with a positive total of one delivery
        ''' platform in the given branches, dated from fechaInicial up to but not including
        ''' fechaFinal, with their lines and branch name. The platform's id or name tells whether it
        ''' is Uber, Rappi or Didi, the sale flags.
        ''' </summary>
        Private Function getAllVentasSinFacturarPlataformas2(idPlataforma As String, allSucursales As List(Of String), fechaInicial As Date, fechaFinal As Date) As List(Of VentaModel)
            ' The platform id and its catalog name are joined and upper-cased so that a match in
            ' either one sets a flag. If no catalog row exists, FirstOrDefault gives Nothing,
            ' which VB concatenation treats as empty, leaving only the id and a space.
            Dim plataformaTxt As String = (idPlataforma & " " & (From t In _dbEntities.TipoPlataforma
                                                                  Where t.IdTipoPlataforma = idPlataforma
                                                                  Select t.Nombre).FirstOrDefault).ToUpper
            ' More than one flag can be true if the text holds several names, and sales of any of
            ' those platforms are then taken.
            Dim uber As Boolean = plataformaTxt.Contains("UBER")
            Dim rappi As Boolean = plataformaTxt.Contains("RAPPI")
            Dim didi As Boolean = plataformaTxt.Contains("DIDI")

            ' Total > 0 and the half-open date range are applied in the database. The branch name
            ' is read through the Sucursal navigation within the same query.
            Dim ventasModel = (From v In _dbEntities.Venta
                               Where (v.Facturado = False Or v.IdStatusFactura <> "FAC") And
                                     v.IdStatus <> "CAN" And
                                     v.Total > 0 And
                                     allSucursales.Contains(v.IdSucursal) And
                                     ((uber And v.Uber) Or (rappi And v.Rappi) Or (didi And v.Didi)) And
                                     v.Fecha >= fechaInicial And v.Fecha < fechaFinal
                               Order By v.Ticket
                               Select New VentaModel With {
                                   .IdVenta = v.IdVenta, .Ticket = v.Ticket, .Fecha = v.Fecha,
                                   .IdSucursal = v.IdSucursal, .SucursalTxt = v.Sucursal.Nombre,
                                   .Uber = v.Uber, .Rappi = v.Rappi, .Didi = v.Didi,
                                   .DescuentoMonto = v.DescuentoMonto,
                                   .IEPSPorcentaje = v.IEPSPorcentaje, .IEPSMonto = v.IEPSMonto,
                                   .IVAPorcentaje = v.IVAPorcentaje, .IVAMonto = v.IVAMonto,
                                   .SubtotalAntesDeImpuestos = v.SubtotalAntesDeImpuestos, .Total = v.Total
                               }).ToList()

            ' Lines for all selected sales are fetched in one query keyed by the sale ids rather
            ' than one query per sale. An empty id list simply yields no lines.
            Dim idsVenta As List(Of Integer) = ventasModel.Select(Function(v) v.IdVenta).ToList()
            Dim partidas = (From p In _dbEntities.VentaProducto
                            Where idsVenta.Contains(p.IdVenta)
                            Order By p.NumeroPartida
                            Select New ProductoVentaModel With {
                                .IdVentaProducto = p.IdVentaProducto, .IdVenta = p.IdVenta,
                                .NumeroPartida = p.NumeroPartida, .IdProducto = p.IdProducto,
                                .CodigoProducto = p.CodigoProducto,
                                .PrecioLista = p.PrecioLista, .PrecioPublico = p.PrecioPublico,
                                .DescuentoMontoTotal = p.DescuentoMontoTotal,
                                .IEPSPorcentaje = p.IEPSPorcentaje, .IEPSMonto = p.IEPSMonto,
                                .IVAPorcentaje = p.IVAPorcentaje, .IVAMonto = p.IVAMonto,
                                .SubtotalAntesDeImpuestos = p.SubtotalAntesDeImpuestos, .Subtotal = p.Subtotal
                            }).ToList()

            ' Lines are distributed in memory. Where keeps the NumeroPartida order from the query,
            ' so each sale's lines stay in line order, and a sale with no lines gets an empty
            ' list.
            For Each ventaModel In ventasModel
                Dim idVenta As Integer = ventaModel.IdVenta
                ventaModel.AllPartidas = partidas.Where(Function(p) p.IdVenta = idVenta).ToList()
            Next

            Return ventasModel
        End Function

        'facturar ventas del día por totales' se agrega para periodicidad acumulada diario
        Private Function getAllVentasSinFacturar4(idSucursal As String,
                                                  idPeriodicidad As String,
                                                  fechaInicial As Date,
                                                  año As String,
                                                  idMeses As String,
                                                  idTipoPago As String) As List(Of VentaModel)
            Dim ventasModel As List(Of VentaModel)

            ' Incomplete input returns an empty list without querying. That is the case for year
            ' "-", for a daily request whose start date is before year 2000 (such as an unset
            ' Date), or for a non-daily request with month "-".
            If (año = "-" Or
                (idPeriodicidad = "01" And fechaInicial.Year < 2000) Or
                (idPeriodicidad <> "01" And idMeses = "-")) Then
                ventasModel = New List(Of VentaModel)

            Else
                Dim fechainilaAbuscarVentas As DateTime
                Dim fechafinalaBuscarVentas As DateTime

                If (idPeriodicidad = "01") Then
                    ' Diario
                    fechainilaAbuscarVentas = fechaInicial
                    ' The end is midnight of the next day. Because getAllVentasSinFacturar2
                    ' compares with <=, the range runs from the start day through that instant.
                    fechafinalaBuscarVentas = fechainilaAbuscarVentas.AddDays(1)
                ElseIf (idPeriodicidad = "04") Then
                    ' Mensual
                    fechainilaAbuscarVentas = New DateTime(año, idMeses, 1)
                    ' The year and month strings convert implicitly to Integer. For month "02" in
                    ' a leap year, DaysInMonth gives 29, so the end becomes the first of March.
                    Dim ultimoDiadelMes As Integer = DateTime.DaysInMonth(año, idMeses)
                    fechafinalaBuscarVentas = New DateTime(año, idMeses, ultimoDiadelMes).AddDays(1)
                ElseIf (idPeriodicidad = "05") Then
                    ' Bimestral
                    Dim mesInicio As Integer
                    Dim mesFinal As Integer

                    ' Bimonthly codes "13" to "18" name consecutive month pairs. For example, "15"
                    ' covers May and June and gives a range from the first of May to the first of
                    ' July.
                    Select Case idMeses
                        Case "13"
                            mesInicio = 1
                            mesFinal = 2
                        Case "14"
                            mesInicio = 3
                            mesFinal = 4
                        Case "15"
                            mesInicio = 5
                            mesFinal = 6
                        Case "16"
                            mesInicio = 7
                            mesFinal = 8
                        Case "17"
                            mesInicio = 9
                            mesFinal = 10
                        Case "18"
                            mesInicio = 11
                            mesFinal = 12
                    End Select

                    fechainilaAbuscarVentas = New DateTime(año, mesInicio, 1)
                    Dim ultimoDiadelMes As Integer = DateTime.DaysInMonth(año, mesFinal)
                    fechafinalaBuscarVentas = New DateTime(año, mesFinal, ultimoDiadelMes).AddDays(1)
                End If

                ' Every periodicity ends in the same query, given a start date and the first
                ' instant after the period.
                ventasModel = getAllVentasSinFacturar2(idSucursal, fechainilaAbuscarVentas, fechafinalaBuscarVentas, idTipoPago)
            End If

            Return ventasModel
        End Function

    End Class
End Namespace
