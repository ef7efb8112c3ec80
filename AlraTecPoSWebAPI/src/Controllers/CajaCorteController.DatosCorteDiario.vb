' Serves one branch's daily cash-close data for a given day over HTTP GET. The token is checked
' first, then a base model comes from getDatosCorteDiario, and four sales totals for a one-day
' window are written onto it before it is returned.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Data.Entity


Namespace Controllers
Partial Public Class CajaCorteController
    Inherits System.Web.Http.ApiController

    <HttpGet>
    <Route("cajaCorte/getAllDatosCajaCorteDiario/{idSucursal}/{fechaTxt}/{token}")>
    Public Function getAllDatosCajaCorteDiario(<FromUri> idSucursal As String, <FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage

        Dim inicio As DateTime
        Dim final As DateTime
        ' Rebuilds the request route so an error payload can name the endpoint that failed.
        Dim strApi As String = "cajaCorte/getAllDatosCajaCorteDiario/" & idSucursal & "/" & fechaTxt & "/" & token
        Dim client As String = HttpContext.Current.Request.UserHostAddress

        ' Validation also receives the caller's IP address; an invalid token returns 401 before
        ' any database query runs.
        Dim tokenData = GlobalFunctions.ValidateToken(token, True, client)
        If (Not tokenData.Valido) Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, strApi, "El token es inválido"))
        End If

        'Dias
        inicio = GlobalFunctions.DateFromWebApp(fechaTxt)
        ' The queries use Fecha >= inicio and Fecha < final, so the window covers exactly one day
        ' and a sale at final falls on the next day.
        final = inicio.AddDays(1)

        ' The four sales fields below are assigned after this call, so the response carries the
        ' query results for them.
        Dim cajaCorte As CajaCorteTotalModel = getDatosCorteDiario(idSucursal, inicio)


        ' Only collected sales count here; DefaultIfEmpty makes the sum 0 when nothing matches.
        cajaCorte.Venta = (From v In _dbEntities.Venta
                           Where v.Cobrado = True And v.IdStatus <> "CAN" And v.Fecha >= inicio And v.Fecha < final And v.IdSucursal = idSucursal
                           Select v.Total).DefaultIfEmpty.Sum()

        ' The platform totals filter on their own flag and do not require Cobrado.
        cajaCorte.VentaUber = (From v In _dbEntities.Venta
                               Where v.Uber = True And v.IdStatus <> "CAN" And v.Fecha >= inicio And v.Fecha < final And v.IdSucursal = idSucursal
                               Select v.Total).DefaultIfEmpty.Sum()

        cajaCorte.VentaRappi = (From v In _dbEntities.Venta
                                Where v.Rappi = True And v.IdStatus <> "CAN" And v.Fecha >= inicio And v.Fecha < final And v.IdSucursal = idSucursal
                                Select v.Total).DefaultIfEmpty.Sum()

        cajaCorte.VentaDidi = (From v In _dbEntities.Venta
                               Where v.Didi = True And v.IdStatus <> "CAN" And v.Fecha >= inicio And v.Fecha < final And v.IdSucursal = idSucursal
                               Select v.Total).DefaultIfEmpty.Sum()

        Return Request.CreateResponse(HttpStatusCode.OK, cajaCorte)


    End Function

End Class
End Namespace
