' Handles a POST that checks the token and the posted model, then finds the one sale whose ticket
' matches the body's ticket and returns that sale's stored data. For branches of type PLS it first
' records a log entry for a transfer sent to SAP, saved through the shared _dbEntities context.
' The token check, model check and lookup run in that order, and each returns an error response on
' failure.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Web.Http
Imports System.Web.Http.Results
Imports System.Web.UI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json
Imports System.Web


Namespace Controllers
    Partial Public Class VentaController
        Inherits System.Web.Http.ApiController


#Region "Post - Métodos que encolan información tipo Cola"
        <HttpPost()>
        <Route("venta/reenviarSAP/{UUID}/{token}")>
        Async Function reenviarSAP(<FromBody()> venta As VentaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)
            Dim requestLineText As String = "venta/reenviarSAP/" & UUID & "/" & token
            Dim remoteIpAddress As String = HttpContext.Current.Request.UserHostAddress
            ' Validation gets the caller's address along with the token; only the result's Valido
            ' flag is read here.
            Dim resultToken = GlobalFunctions.ValidateToken(token, True, remoteIpAddress)
            If resultToken.Valido = False Then
                ' A bad token is rejected with 401 before the body is looked at.
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, requestLineText, "El token es inválido"))
            End If

            'VALIDAMOS MODELO ENVIADO
            If Me.ModelState.IsValid = False Then
                ' An invalid body gets 405 rather than 400.
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, requestLineText, "El modelo envíado al WebAPI es inválido"))
            End If
            ' Exactly one sale must have this ticket; a missing or duplicate ticket gets an error response.
            Dim ventasDB = (From v In _dbEntities.Venta Where v.Ticket = venta.Ticket Select v).Take(2).ToList()
            ' Take(2) caps the count at 2, so no match and duplicate tickets both give 404 without
            ' loading every duplicate.
            If ventasDB.Count <> 1 Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.NotFound, GlobalFunctions.CreateError(HttpStatusCode.NotFound, requestLineText, "La venta no existe o el ticket está duplicado"))
            End If
            Dim ventaDBNew = ventasDB(0)
            ' Only PLS branches write a log; other sales go straight to the response.
            If ventaDBNew.Sucursal.IdTipoSucursal = "PLS" Then

                If (ventaDBNew.Uber Or ventaDBNew.Rappi Or ventaDBNew.Didi) AndAlso ventaDBNew.SAPStockTransferDocEntry Is Nothing Then
                    Dim stockTransferDocNum = ventaDBNew.SAPStockTransferDocNum
                    '*** NO REVISAMOS SI EXISTE EN SAP PORQUE NO ES PROBABLE QUE ESTO SUCEDA
                End If

                Dim log As New ClassLibrary.Log
                log.Equipo = UUID
                ' The log's IP and user come from a second token validation, called with False and
                ' no address.
                log.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                ' The timestamp is the server clock passed through MexicoTime.
                log.Fecha = GlobalFunctions.MexicoTime(Now)
                log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                log.Detalle = "SE ENVIO A SAP UN TRASPASO DE UNA VENTA"
                log.TipoItem1 = "Venta"
                log.Item1 = ventaDBNew.Ticket
                log.TipoItem2 = "Sucursal"
                log.Item2 = ventaDBNew.Sucursal.IdAlmacen & " - " & ventaDBNew.Sucursal.Nombre
                log.TipoItem3 = "Fecha"
                log.Item3 = GlobalFunctions.FechaMayusculasMinusculas(ventaDBNew.Fecha)

                _dbEntities.Log.Add(log)
                ' Saving here commits the log before the sale is reloaded, so a failed save throws
                ' before any response is built.
                _dbEntities.SaveChanges()
            End If

            'OBTENEMOS LA INFORMACION DE LA VENTA GUARDADA
            Dim ventaDB = getVenta2(ventaDBNew.IdVenta)
            'RESPONDEMOS A LA SOLICITUD
            Return Request.CreateResponse(Of VentaModel)(HttpStatusCode.OK, ventaDB)
        End Function

#End Region
    End Class
End Namespace
