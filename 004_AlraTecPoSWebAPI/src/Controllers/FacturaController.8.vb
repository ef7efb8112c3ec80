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

        ''' <summary>
        ''' Returns the branch's paid, uncancelled, non-delivery-app sales dated between both dates
        ''' that are not yet invoiced, filtered by payment type or "all".
        ''' </summary>
        Private Function getAllVentasSinFacturar2(idSucursal As String, fechaInicial As Date, fechaFinal As Date, idTipoPago As String) As List(Of VentaModel)
            ' Only ticket numbers are read here, in ticket order; each full sale is then loaded
            ' one by one through getVenta2.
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
            Dim objVentaController As New VentaController
            For Each numTicket As String In ventas
                Dim ventaModel As VentaModel = objVentaController.getVenta2(numTicket)
                'P_Ticket_Partidas_ConsultarModif si trae de la tabla ProductoVenta
                'PAsar el Almacen Destino, De que almacen se traspaso esta venta si tiene
                'PAra no considerar ventas que tuvieron Traspaso y poner un status CAM y las facturen por la venta en donde se hizo traspaso
                Dim TieneTraspaso = False
                ' A single line item with a transfer warehouse is enough to flag the whole ticket.
                For Each PartidaVenta In ventaModel.AllPartidas
                    If PartidaVenta.IdAlmacenTraspaso IsNot Nothing Then
                        TieneTraspaso = True
                    End If
                Next
                ' Tickets with a zero or negative total, or flagged for a delivery app, are never
                ' returned.
                If ventaModel.Total <= 0 Or ventaModel.Didi Or ventaModel.Uber Or ventaModel.Rappi Or (TieneTraspaso And ventaModel.Total <= 0) Then
                    'no sumar los aplicados
                Else
                    ' With "all", payments are left untouched and PagoMixto is not set.
                    If idTipoPago = "all" Then
                        ventasModel.Add(ventaModel)
                    Else
                        ' Counts distinct payment type ids, so two cash payments plus one card
                        ' payment give 2. A ticket with no payments gives 0 and is dropped below.
                        Dim tiposPagos = (From p In ventaModel.AllPagos Select TipoPago = p.IdTipoPago).Distinct.Count
                        ' Mixed tickets are returned whatever type was asked for. Only a request
                        ' other than "Mixto" gets the exclusion notice before the payment list.
                        If tiposPagos > 1 Then
                            'VEntas que se pagaron con almenos 2 tipos de pagos diferentes, de tener pago mixtos
                            ventaModel.PagoMixto = True
                            '26/11/2018, P/No meter ventas con pagos mixtos
                            If idTipoPago = "Mixto" Then
                            Else
                                ventaModel.PagoMixtoTxt = "Este ticket no se incluye en la factura global, " & vbNewLine &
                             "porque tiene " & tiposPagos & " formas de pago." & vbNewLine
                            End If
                            For Each pago In ventaModel.AllPagos
                                ventaModel.PagoMixtoTxt &= pago.IdTipoPago & ": " & FormatCurrency(pago.Monto) & vbNewLine
                            Next

                            ' Callers must check PagoMixto, because these tickets come back even
                            ' for a specific payment type.
                            ventasModel.Add(ventaModel)
                        Else
                            'Obtener solo el pago que coincida con el pago de la consulta.
                            ventaModel.AllPagos = (From p In ventaModel.AllPagos
                                                   Where p.IdTipoPago = idTipoPago
                                                   Select p).ToList()

                            ' AllPagos on the model has already been replaced by the filtered
                            ' list, so only the matching payment stays.
                            If ventaModel.AllPagos.Count > 0 Then
                                ventasModel.Add(ventaModel)
                            End If
                        End If
                    End If
                End If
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

            ' A "-" year or month means nothing was selected, and so does a daily date before
            ' 2000; each returns an empty list.
            If (año = "-" Or
                (idPeriodicidad = "01" And fechaInicial.Year < 2000) Or
                (idPeriodicidad <> "01" And idMeses = "-")) Then
                ventasModel = New List(Of VentaModel)

            Else
                Dim fechainilaAbuscarVentas As DateTime
                Dim fechafinalaBuscarVentas As DateTime

                ' Codes other than 01, 04 and 05 leave both dates at DateTime.MinValue.
                If (idPeriodicidad = "01") Then
                    ' Diario
                    fechainilaAbuscarVentas = fechaInicial
                    ' A start at midnight gives the next midnight as the end, so one full day.
                    fechafinalaBuscarVentas = fechainilaAbuscarVentas.AddDays(1)
                ElseIf (idPeriodicidad = "04") Then
                    ' Mensual
                    fechainilaAbuscarVentas = New DateTime(año, idMeses, 1)
                    ' The year and month strings are converted implicitly, and non-numeric text
                    ' throws.
                    Dim ultimoDiadelMes As Integer = DateTime.DaysInMonth(año, idMeses)
                    fechafinalaBuscarVentas = New DateTime(año, idMeses, ultimoDiadelMes)
                ElseIf (idPeriodicidad = "05") Then
                    ' Bimestral
                    Dim mesInicio As Integer
                    Dim mesFinal As Integer

                    ' Codes 13 to 18 are bimesters, 13 being January to February. Any other code
                    ' leaves both months at 0, and New DateTime then throws.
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
                    fechafinalaBuscarVentas = New DateTime(año, mesFinal, ultimoDiadelMes)
                End If

                ventasModel = getAllVentasSinFacturar3(idSucursal, fechainilaAbuscarVentas, fechafinalaBuscarVentas, idTipoPago)
            End If

            Return ventasModel
        End Function

    End Class
End Namespace
