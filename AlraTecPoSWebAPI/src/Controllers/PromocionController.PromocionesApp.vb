' Serves the public promotion list to a device. It checks the device UUID and token pair and
' answers 401 with an error body when the pair is invalid. Otherwise it returns active, public,
' web-enabled promotions whose date range covers today, each with formatted date strings. When
' nothing matches, one placeholder with default images is returned, so a successful response is
' never an empty list.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity.Core.Objects
Imports AlraTec.PoS.WebAPI.Controllers

Namespace Controllers
Partial Public Class PromocionController
    Inherits System.Web.Http.ApiController

    <System.Web.Http.HttpGet()>
    <Route("promocion/getAllPromocionesApp/{deviceUUID}/{token}")>
    Public Function getAllPromocionesApp(<FromUri> ByVal deviceUUID As String, <FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
        Dim ipClient As String = System.Web.HttpContext.Current.Request.UserHostAddress
        ' The route with the actual values filled in, used only to label the error body.
        Dim apiName As String = String.Concat("promocion/getAllPromocionesApp/", deviceUUID, "/", token)
        Dim resp = GlobalFunctions.ValidatePublicToken(deviceUUID, token)

        If Not resp.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, apiName, "El token es inválido"))
        End If

        ' Today's date with no time of day, so a promotion whose FechaFinal is today still matches
        ' when the stored dates carry no time.
        Dim Fecha As Date = New Date(Now.Year, Now.Month, Now.Day)

        ' Distinct compares every projected field, and the result is ordered by IdPromocion.
        Dim PromocionSel As List(Of PromocionModel) = (From p In _dbEntities.Promocion
                        Where p.IdTipoPublico = "PUB" AndAlso Fecha >= p.FechaInicial AndAlso Fecha <= p.FechaFinal AndAlso p.IdStatus = "A" AndAlso p.Web = True
                        Select New PromocionModel() With {.IdPromocion = p.IdPromocion, .UrlImagenPoS = p.UrlImagenPoS, .UrlImagenWeb = p.UrlImagenWeb,
                                                          .FechaInicial = p.FechaInicial, .FechaFinal = p.FechaFinal, .Texto = p.Texto,
                                                          .Nombre = p.Nombre, .Domingo = p.Domingo, .Lunes = p.Lunes,
                                                          .Martes = p.Martes, .Miercoles = p.Miercoles, .Jueves = p.Jueves,
                                                          .Viernes = p.Viernes, .Sabado = p.Sabado}).Distinct.OrderBy(Function(x) x.IdPromocion).ToList

        If PromocionSel.Count = 0 Then
            Dim prom As New PromocionModel
            prom.UrlImagenPoS = "default.png"
            prom.UrlImagenWeb = "default.png"
            PromocionSel.Add(prom)
        End If

        For Each prom As PromocionModel In PromocionSel
            prom.FechaInicialTxt = prom.FechaInicial.ToString("yyyyMMdd")
            prom.FechaFinalTxt = prom.FechaFinal.ToString("yyyyMMdd")
            prom.FechaInicialTxt2 = GlobalFunctions.FechaMayusculasMinusculas(prom.FechaInicial)
            prom.FechaFinalTxt2 = GlobalFunctions.FechaMayusculasMinusculas(prom.FechaFinal)
        Next

        Return Request.CreateResponse(HttpStatusCode.OK, PromocionSel)

    End Function

End Class
End Namespace
