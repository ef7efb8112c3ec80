' Sends the current day's active invoices of a logistics branch to an external SAP web service,
' one GET call per document, chaining delivery notes, invoices and incoming payments in a fixed
' order. The database context `_dbEntities` supplies branches, invoices, sales and their links.
' `My.Settings` supplies the service base address and the two switches that gate every call. Each
' request path ends with the ticket or invoice id followed by the caller's token.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Threading.Tasks
Imports System.Data.Entity
Imports System.Web.Http.Description

Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI

Imports System.Net.Mail
Imports System.Drawing
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket

Imports System.Web.UI

Imports AlraTec.PoS.WebAPI.Classes

Imports Flurl
Imports Flurl.Http

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

#Region "TEMPORALES HOLDING"

#Region "TEXTIL"

    ''' <summary>
    ''' Handles POST and OPTIONS on the route. Only the route's `idSucursal` and `token` drive the
    ''' work. The branch lookup uses `Single`, so an unknown branch id throws instead of returning
    ''' `False`.
    ''' </summary>
    <HttpPost>
    <HttpOptions>
    <Route("sync/sap/invPayStTr/{idSucursal}/{token}")>
    Public Async Function SAPSyncInvoicePaymentsStockTransfer(<FromBody()> idSuc As String, <FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As Task(Of HttpResponseMessage)
        ' Reused for every outgoing call. Each call builds it as base address, fixed segment, then
        ' ticket or invoice id, and appends "/" & token when sending.
        Dim serviceURL As String

        'TOMA EN CUENTA SOLO SUCURSALES TIPO PUNTO DE LOGISTICA (PLS)
        If _dbEntities.Sucursal.Single(Function(s) s.IdSucursal = idSucursal).IdTipoSucursal = "PLS" Then

            'SOLO TOMA EN CUENTA FACTURAS DE DIA ACTUAL
            Dim fecha As Date = New DateTime(Now.Year, Now.Month, Now.Day)

            'SOLO TOMA EN CUENTA FACTURAS SIN DOCUMENTOS SAP GERERADOS
            Dim facturas As List(Of Factura) = (From f In _dbEntities.Factura
                                               Where f.IdSucursal = idSucursal _
                                               And f.Fecha >= fecha _
                                               And f.IdStatus = "A" _
                                               And (f.SAPInvoiceDocEntry Is Nothing And f.SAPIncomingPaymentDocEntry Is Nothing)
                                               Select f).ToList

            ' Rows are loaded once before any call, so the DocEntry checks below see values as
            ' read at query time. For example, at 14:35 `fecha` is midnight of the same day, so
            ' only invoices dated from that midnight onward are included.
            For Each factura As Factura In facturas
                ' Checked per invoice. If either setting is False, no requests are sent, yet the
                ' method still answers `True`.
                If My.Settings.SAPEnabled And My.Settings.ServidorCentral Then

                    'FACTURAS CLIENTES (INVOICE SAP)
                    If factura.IdTipoFactura = "CLI" Then
                        ' A client invoice must link to exactly one ticket. `Single` throws on
                        ' zero or several links, which aborts the whole loop.
                        Dim fvTicket = (From fv In _dbEntities.FacturaVenta
                                        Where fv.IdFactura = factura.IdFactura
                                        Select fv.Ticket).Single
                        Dim venta As Venta = _dbEntities.Venta.Single(Function(v) v.Ticket = fvTicket)

                        'GUARDAR LA FACTURA (INVOICE SAP)
                        If factura.SAPInvoiceDocEntry Is Nothing Then
                            ' An existing delivery note for the sale is cancelled before the
                            ' invoice is saved. If the cancel fails, the invoice is never
                            ' requested.
                            If venta.SAPDeliveryNoteDocEntry IsNot Nothing Then
                                serviceURL = My.Settings.SAPWebService & "/deliveryNotes/cancel/" & venta.Ticket
                                Try
                                    ' `WithTimeout(600)` gives each call up to 600 seconds. The
                                    ' deserialized string is not used; only success or failure
                                    ' matters.
                                    Dim json = Await (serviceURL & "/" & token) _
                                            .WithTimeout(600) _
                                            .GetJsonAsync(Of String)
                                Catch ex As Exception
                                    ' Rethrowing ends the action. Invoices handled earlier in the
                                    ' loop keep whatever the service already recorded.
                                    Throw
                                End Try
                            End If

                            ' With ticket 100 and token xyz, the request path is the base address
                            ' & "/invoice/ventaMostrador/save/100/xyz".
                            serviceURL = My.Settings.SAPWebService & "/invoice/ventaMostrador/save/" & venta.Ticket
                            Try
                                Dim json = Await (serviceURL & "/" & token) _
                                        .WithTimeout(600) _
                                        .GetJsonAsync(Of String)
                            Catch ex As Exception
                                ' A failed invoice call propagates, so the payment call for this
                                ' invoice is not made.
                                Throw
                            End Try
                        End If

                        'GUARDAR CXC (PAGOS SAP)
                        If factura.SAPIncomingPaymentDocEntry Is Nothing Then
                            ' Sent after the invoice call succeeds.
                            serviceURL = My.Settings.SAPWebService & "/payment/ventaMostrador/save/" & venta.Ticket
                            Try
                                ' Failures here are caught and discarded, so processing continues
                                ' with the next invoice.
                                Dim json = Await (serviceURL & "/" & token) _
                                        .WithTimeout(600) _
                                        .GetJsonAsync(Of String)
                            Catch ex As Exception
                            End Try
                        End If
                    End If

                    'FACTURAS GLOBALES (INVOICE SAP)
                    If factura.IdTipoFactura = "GLO" Then
                        ' A global invoice groups several sales through the `FacturaVenta` link
                        ' table. Every linked sale is fetched.
                        Dim ventas = (From v In _dbEntities.Venta
                                      Join fv In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket
                                      Where fv.IdFactura = factura.IdFactura
                                      Select v).ToList

                        For Each venta As Venta In ventas
                            ' Only sales without a delivery note get one. Notes are created before
                            ' the global invoice, and any failure rethrows and stops everything.
                            If venta.SAPDeliveryNoteDocEntry Is Nothing Then
                                serviceURL = My.Settings.SAPWebService & "/deliveryNotes/save/" & venta.Ticket
                                Try
                                    Dim json = Await (serviceURL & "/" & token) _
                                        .WithTimeout(600) _
                                        .GetJsonAsync(Of String)
                                Catch ex As Exception
                                    Throw
                                End Try
                            End If
                        Next

                        'GUARDAR LA FACTURA (INVOICE SAP)
                        If factura.SAPInvoiceDocEntry Is Nothing Then
                            ' Keyed by the invoice id rather than a ticket, because it covers all
                            ' linked sales.
                            serviceURL = My.Settings.SAPWebService & "/invoice/global/save/" & factura.IdFactura
                            Try
                                ' Errors are swallowed, so the payment call below is still
                                ' attempted even if this one fails.
                                Dim json = Await (serviceURL & "/" & token) _
                                        .WithTimeout(600) _
                                        .GetJsonAsync(Of String)
                            Catch ex As Exception
                            End Try
                        End If

                        'GUARDAR CXC (PAGOS SAP)
                        If factura.SAPIncomingPaymentDocEntry Is Nothing Then
                            ' Runs only when the stored payment entry was empty at load time.
                            serviceURL = My.Settings.SAPWebService & "/payment/global/save/" & factura.IdFactura
                            Try
                                Dim json = Await (serviceURL & "/" & token) _
                                        .WithTimeout(600) _
                                        .GetJsonAsync(Of String)
                            Catch ex As Exception
                            End Try
                        End If

                    End If

                End If
            Next

            'SOLO TOMA EN CUENTA TRASLADOS SIN DOCUMENTO SAP GENERADO
            Dim ventasTraslado As List(Of Venta) = (From v In _dbEntities.Venta
                                                    Where v.IdSucursal = idSucursal _
                                                    And v.Fecha >= fecha _
                                                    And v.IdStatus = "A" _
                                                    And (v.Didi Or v.Rappi Or v.Uber) _
                                                    And (v.SAPStockTransferDocEntry Is Nothing And v.SAPStockTransferDocNum Is Nothing)
                                                    Select v).ToList

            ' Candidates are today's active sales of the same branch that carry any of the three
            ' delivery-platform flags and have neither stock-transfer field set. The same two
            ' settings are checked per sale.
            For Each venta As Venta In ventasTraslado
                If My.Settings.SAPEnabled And My.Settings.ServidorCentral Then
                End If
            Next

            ' Status 202 with `True` means the branch was of type "PLS" and its documents were
            ' walked.
            Return Request.CreateResponse(HttpStatusCode.Accepted, True)
        Else
            ' Non-"PLS" branches get status 202 with `False`, and no database rows or service
            ' calls are touched.
            Return Request.CreateResponse(HttpStatusCode.Accepted, False)
        End If
    End Function

#End Region

#End Region

End Class
End Namespace
