' Adds to PrinterController a token-protected GET endpoint that returns the cut ticket text built
' by ImprimirTicketCorte, plus a helper that picks a ticket message from either global or
' per-branch configuration. The helper reads the "TicketMensaje" setting first, and that value
' decides which table supplies the message.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Controllers
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class PrinterController
        Inherits ApiController

        Private Overloads Function getMensajeTicket(ByVal idSucursal As String, ByVal tipo As String) As String
            Dim mensaje = ""
            ' Single throws if the "TicketMensaje" row is absent, so the setting must exist.
            Dim condicionTicketMensaje = _dbEntities.Configuracion.Single(Function(c) c.IdConfiguracion = "TicketMensaje").Valor
            If (condicionTicketMensaje <> "Sucursal") Then
                ' Any value other than "Sucursal" selects the global row, e.g. tipo "Corte" reads
                ' key "TicketMensaje_Corte", which must also exist.
                mensaje = _dbEntities.Configuracion.Single(Function(c) c.IdConfiguracion = "TicketMensaje_" & tipo).Valor
            Else
                If condicionTicketMensaje = "Sucursal" Then
                    Dim mensajeSucursal = _dbEntities.SucursalConfiguracion.SingleOrDefault(
                        Function(c) c.IdConfiguracion = "TicketMensaje_" & tipo _
                                    AndAlso c.IdSucursal = idSucursal)
                    ' A branch without its own row gets an empty message instead of an error.
                    If (mensajeSucursal Is Nothing) Then
                        mensaje = ""
                    Else
                        mensaje = mensajeSucursal.Valor
                    End If
                End If

            End If
            Return mensaje

        End Function

        <HttpGet, Route("printer/ticketCorte/{idCajaCorte}/{token}")>
        Public Function ticketCorte(<FromUri> ByVal idCajaCorte As Integer, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim controlador As String = $"printer/ticketCorte/{idCajaCorte}/{token}"
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim response As HttpResponseMessage
            Dim tokenValidation As TokenModel
            tokenValidation = ValidateToken(token, True, ip)
            ' A rejected token ends with 401 and an error body naming the requested route.
            If Not tokenValidation.Valido Then
                response = Me.Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, controlador, "El token es inválido"))
            Else
                'Ticket de Corte

                Dim res As String = ImprimirTicketCorte(idCajaCorte)


                ' The ticket text goes back as the 200 response body.
                response = Me.Request.CreateResponse(HttpStatusCode.OK, res)
            End If
            Return response
        End Function

    End Class

End Namespace
