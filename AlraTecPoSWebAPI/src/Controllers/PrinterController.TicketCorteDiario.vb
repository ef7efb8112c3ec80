' Serves a GET route that checks the token in the URL path against the caller's IP and, only if it
' is valid, returns the string produced by ImprimirTicketCorteDiario for the given branch id and
' date text.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports Newtonsoft.Json
Imports SKIA.PrintTicket

Namespace Controllers

    Partial Public Class PrinterController
        Inherits System.Web.Http.ApiController
#Region "Autenticados"

#Region "Imprimir Ticket"

        ' GET: printer/ticketCorteDiario/{idSucursal}/{fechaTxt}/{token}
        <Route("printer/ticketCorteDiario/{idSucursal}/{fechaTxt}/{token}")>
        <HttpGet()>
        Public Function ticketCorteDiario(<FromUri()> idSucursal As String,
                      <FromUri()> fechaTxt As String,
                      <FromUri()> token As String) As HttpResponseMessage
            ' Rebuilds the requested route from its raw segments, token included; it is used only
            ' to identify the request in the unauthorized error body.
            Dim urlAPI As String = "printer/ticketCorteDiario/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim strIp As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The caller's IP address goes to ValidateToken along with the token.
            Dim resultado = GlobalFunctions.ValidateToken(token, True, strIp)
            If Not resultado.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, urlAPI, "El token es inválido"))
            End If

            ' Runs only after the token check passes; idSucursal and fechaTxt are passed through
            ' as unparsed strings.
            Dim impresion As String = ImprimirTicketCorteDiario(idSucursal, fechaTxt)
            ' The result string is returned as-is with status 200.
            Return Request.CreateResponse(HttpStatusCode.OK, impresion)

        End Function


#End Region


#End Region

    End Class

End Namespace
