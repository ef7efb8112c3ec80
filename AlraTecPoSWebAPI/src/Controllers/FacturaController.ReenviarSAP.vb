' Pushes to an external SAP web service whichever delivery, invoice and payment documents of an
' invoice are still pending, then returns the refreshed invoice. After the token and model checks,
' the invoice is loaded, and only branches of type "PLS" talk to SAP. "CLI" invoices are handled
' through their single linked sale ticket. "GLO" invoices send a delivery for each linked sale,
' then one invoice and one payment keyed by the invoice id. Any reply other than "true" or "false"
' stops the process early; otherwise a Log row is saved and getFactura2 builds the response.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Imports System.Web
Imports System.Web.Routing
Imports System.Web.Http.Filters
Imports System
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Web.Http.ModelBinding
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports System.Threading.Tasks
Imports System.Data.Entity.Infrastructure.Interception
Imports System.Data.Entity.Infrastructure
Imports System.Net.Mail
Imports AlraTec.PoS.WebAPI.HTMLModels
Imports Newtonsoft.Json
Imports Flurl.Http


Namespace Controllers

    Partial Public Class FacturaController
        Inherits ApiController

        ''' <summary>
        ''' Reenvía a SAP las entregas, la factura y el pago pendientes de la factura
        ''' </summary>        
        ''' <param name="factura">Posee los datos de la factura</param>
        ''' <param name="UUID">Posee el identificador del equipo</param>
        ''' <param name="token">Posee el identificador del token del usuario</param>
        ''' <returns>Devuelve la factura actualizada</returns>
        <HttpPost>
        <Route("factura/reenviarSAP/{UUID}/{token}")>
        Public Async Function reenviarSAP(<FromBody()> factura As FacturaSaveModel, <FromUri> UUID As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)
            ' Used only to tag error responses; it carries the UUID and the token exactly as they
            ' appear in the route.
            Dim method As String = "factura/reenviarSAP/" + UUID + "/" + token
            Dim ips As String = HttpContext.Current.Request.UserHostAddress
            ' Validated against the caller's IP with the flag set to True; an invalid result
            ' rejects the request before the model or the database is touched.
            Dim tokenValidate = ValidateToken(token, True, ips)
            If Not tokenValidate.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, method, "El token es inválido"))
            ElseIf Not ModelState.IsValid Then
                ' An invalid body is answered with 405 MethodNotAllowed rather than 400.
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, method, "El modelo envíado al WebAPI es inválido"))
            Else
                ' Single throws when no invoice, or more than one, matches the IdFactura sent in
                ' the body.
                Dim fac = Me._dbEntities.Factura.Where(Function(f) f.IdFactura = factura.IdFactura).Select(Function(f) f).Single()
                ' Branches of any other type skip every SAP call and the log, and go straight to
                ' returning the invoice.
                If fac.Sucursal.IdTipoSucursal = "PLS" Then
                    If fac.IdTipoFactura = "CLI" Then
                        ' Sales are joined to FacturaVenta on Ticket; Single requires exactly one
                        ' sale linked to a CLI invoice and throws otherwise.
                        Dim vta = Me._dbEntities.Venta.Join(Me._dbEntities.FacturaVenta, Function(v) v.Ticket, Function(FV) FV.Ticket, Function(v, fv) New With {.v = v, .fv = fv}).Where(Function(it) it.fv.IdFactura = factura.IdFactura).Select(Function(it) it.v).Single()
                        ' A step counts as pending only when both DocEntry and DocNum are Nothing,
                        ' so repeating the request skips documents that already carry either
                        ' value.
                        If vta.SAPDeliveryNoteDocEntry Is Nothing AndAlso vta.SAPDeliveryNoteDocNum Is Nothing Then
                            ' The order is delivery, then invoice, then payment; the timeout is
                            ' 600 seconds, and the reply body is read as a JSON string.
                            Dim contentDelivery = Await ($"{My.Settings.SAPWebService}/deliveryNotes/save/{vta.Ticket}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                            ' ToLower makes the check case-insensitive, and "false" is accepted
                            ' like "true", so a "false" reply still lets the next step run.
                            Select Case contentDelivery.ToLower
                                Case "true", "false"
                                Case Else
                                    Dim deliveryModel = New FacturaModel
                                    deliveryModel.Ok = False
                                    deliveryModel.Msg = "Delivery >> " + contentDelivery
                                    ' Failures are returned with HTTP 200 and Ok=False so the
                                    ' client reads Msg; for example, a delivery error means the
                                    ' invoice and payment are never attempted and no log is
                                    ' written.
                                    Return Request.CreateResponse(HttpStatusCode.OK, deliveryModel)
                            End Select
                        End If
                        ' vta was read before the delivery call, so these fields show the sale as
                        ' it was when loaded, not after the remote service ran.
                        If vta.SAPInvoiceDocEntry Is Nothing AndAlso vta.SAPInvoiceDocNum Is Nothing Then
                            Dim stringInvoice = Await ($"{My.Settings.SAPWebService}/invoice/ventaMostrador/save/{vta.Ticket}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                            Select Case stringInvoice.ToLower
                                Case "true", "false"
                                Case Else
                                    Dim invoiceModel = New FacturaModel
                                    invoiceModel.Ok = False
                                    invoiceModel.Msg = "Invoice >> " + stringInvoice
                                    Return Request.CreateResponse(HttpStatusCode.OK, invoiceModel)
                            End Select
                        End If
                        If vta.SAPIncomingPaymentDocEntry Is Nothing AndAlso vta.SAPIncomingPaymentDocNum Is Nothing Then
                            Dim contentPayment = Await ($"{My.Settings.SAPWebService}/payment/ventaMostrador/save/{vta.Ticket}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                            Select Case contentPayment.ToLower
                                Case "true", "false"
                                Case Else
                                    Dim paymentModel = New FacturaModel
                                    paymentModel.Ok = False
                                    paymentModel.Msg = "Payment >> " + contentPayment
                                    Return Request.CreateResponse(HttpStatusCode.OK, paymentModel)
                            End Select
                        End If
                    ElseIf fac.IdTipoFactura = "GLO" Then
                        ' Every sale linked to the global invoice is loaded; an empty list sends
                        ' no deliveries but still goes on to the invoice and payment checks.
                        Dim ventas As List(Of Venta) = Me._dbEntities.Venta.Join(Me._dbEntities.FacturaVenta, Function(v) v.Ticket, Function(fv) fv.Ticket, Function(v, fv) New With {.v = v, .fv = fv}).Where(Function(it) it.fv.IdFactura = factura.IdFactura).Select(Function(it) it.v).ToList()
                        For Each item In ventas
                            If item.SAPDeliveryNoteDocEntry Is Nothing AndAlso item.SAPDeliveryNoteDocNum Is Nothing Then
                                ' Tickets are sent one after another; the first ticket that fails
                                ' ends the loop and also skips the remaining tickets, the invoice
                                ' and the payment.
                                Dim contentDelivery = Await ($"{My.Settings.SAPWebService}/deliveryNotes/save/{item.Ticket}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                                Select Case contentDelivery.ToLower
                                    Case "true", "false"
                                    Case Else
                                        Dim deliveryModel = New FacturaModel
                                        deliveryModel.Ok = False
                                        deliveryModel.Msg = "Delivery >> " + contentDelivery
                                        Return Request.CreateResponse(HttpStatusCode.OK, deliveryModel)
                                End Select
                            End If
                        Next
                        ' For a global invoice, the invoice and payment state is read from Factura
                        ' itself, and the endpoints receive IdFactura instead of a ticket.
                        If fac.SAPInvoiceDocEntry Is Nothing AndAlso fac.SAPInvoiceDocNum Is Nothing Then
                            Dim stringInvoice = Await ($"{My.Settings.SAPWebService}/invoice/global/save/{fac.IdFactura}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                            Select Case stringInvoice.ToLower
                                Case "true", "false"
                                Case Else
                                    Dim invoiceModel = New FacturaModel
                                    invoiceModel.Ok = False
                                    invoiceModel.Msg = "Invoice >> " + stringInvoice
                                    Return Request.CreateResponse(HttpStatusCode.OK, invoiceModel)
                            End Select
                        End If
                        If fac.SAPIncomingPaymentDocEntry Is Nothing AndAlso fac.SAPIncomingPaymentDocNum Is Nothing Then
                            Dim stringPayment = Await ($"{My.Settings.SAPWebService}/payment/global/save/{fac.IdFactura}/{token}").WithTimeout(600).GetJsonAsync(Of String)()
                            Select Case stringPayment.ToLower
                                Case "true", "false"
                                Case Else
                                    Dim paymentModel = New FacturaModel
                                    paymentModel.Ok = False
                                    paymentModel.Msg = "Payment >> " + stringPayment
                                    Return Request.CreateResponse(HttpStatusCode.OK, paymentModel)
                            End Select
                        End If
                    End If
                    ' This point is reached only when no step returned early, including when
                    ' IdTipoFactura is neither CLI nor GLO; IP and Usuario come from calling
                    ' ValidateToken again with False and an empty IP.
                    Dim log As New Log With {
                                .Equipo = UUID,
                                .IP = ValidateToken(token, False, "").IP,
                                .Fecha = MexicoTime(Now),
                                .Usuario = ValidateToken(token, False, "").Usuario,
                                .Detalle = "SE ENVIO A SAP UNA FACTURA GLOBAL",
                                .TipoItem1 = "Factura",
                                .Item1 = fac.IdFactura,
                                .TipoItem2 = "Sucursal",
                                .Item2 = fac.Sucursal.IdAlmacen + " - " + fac.Sucursal.Nombre,
                                .TipoItem3 = "Fecha",
                                .Item3 = FechaMayusculasMinusculas(fac.Fecha)
                            }
                    ' The log is added to the same context, so SaveChanges also persists any other
                    ' pending changes tracked by _dbEntities.
                    _dbEntities.Log.Add(log)
                    _dbEntities.SaveChanges()
                End If
                ' The response is rebuilt from the stored IdFactura, so the client receives
                ' current data rather than the model it posted.
                Dim f2 = getFactura2(fac.IdFactura)
                Return Request.CreateResponse(HttpStatusCode.OK, f2)
            End If
        End Function

    End Class

End Namespace
