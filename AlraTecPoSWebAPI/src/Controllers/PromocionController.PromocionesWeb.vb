' Serves a public GET that lists the promotions currently running at one branch. The device UUID
' and token are checked first, and an invalid pair ends the request with 401. Otherwise a query
' joins each promotion to its branch links and keeps public, active promotions whose date range
' covers today. An empty result is replaced by a single placeholder entry. Every entry then gets
' text copies of its start and end dates before the list is returned with 200.
Imports System.Web
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports System.Net.Http.Formatting
Imports System.Data.Entity

Namespace Controllers

    Partial Public Class PromocionController
        Inherits System.Web.Http.ApiController

#Region "Promociones"

#Region "Publicas"

        <HttpGet>
        <Route("promocion/getAllPromocionesWeb/{idSucursal}/{deviceUUID}/{token}")>
        Function getAllPromocionesWeb(<FromUri> idSucursal As String, <FromUri> deviceUUID As String, <FromUri> token As String) As HttpResponseMessage
            ' Route text with the actual values, passed to CreateError so the 401 payload names
            ' the failing call.
            Dim strNombreFuncion As String = "promocion/getAllPromocionesWeb/" + idSucursal +
            "/" + deviceUUID + "/" + token

            Dim strIp As String = HttpContext.Current.Request.UserHostAddress

            'Check if token is valid
            If GlobalFunctions.ValidatePublicToken(deviceUUID, token).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, strNombreFuncion, "El token es inválido"))
            End If

            ' Time is dropped so today is compared as a bare date; a promotion whose FechaFinal is
            ' today at midnight still matches.
            Dim fechaHoy = New Date(Now.Year, Now.Month, Now.Day)

            ' The join yields one row per matching PromocionSucursal link, so Distinct collapses
            ' repeated identical rows before they are ordered by IdPromocion.
            Dim ListaPromocionesJoin = (From p In _dbEntities.Promocion
                                        Join suc In _dbEntities.PromocionSucursal On p.IdPromocion Equals suc.IdPromocion
                                        Where (p.IdTipoPublico = "PUB" AndAlso
                                                fechaHoy >= p.FechaInicial AndAlso fechaHoy <= p.FechaFinal) AndAlso
                                                suc.IdSucursal = idSucursal AndAlso
                                                p.IdStatus = "A"
                                        Select New PromocionModel With
                                         {.IdPromocion = p.IdPromocion,
                                          .UrlImagenPoS = p.UrlImagenPoS,
                                          .UrlImagenWeb = p.UrlImagenWeb,
                                          .FechaInicial = p.FechaInicial,
                                          .FechaFinal = p.FechaFinal,
                                          .Texto = p.Texto,
                                          .Nombre = p.Nombre,
                                          .Domingo = p.Domingo,
                                          .Lunes = p.Lunes,
                                          .Martes = p.Martes,
                                          .Miercoles = p.Miercoles,
                                          .Jueves = p.Jueves,
                                          .Viernes = p.Viernes,
                                          .Sabado = p.Sabado}).Distinct.OrderBy(Function(x) x.IdPromocion).ToList()

            ' Callers always get at least one element; the placeholder keeps default values apart
            ' from its two images.
            If ListaPromocionesJoin.Count = 0 Then
                Dim promocionModel As New PromocionModel
                promocionModel.UrlImagenPoS = "default.png"
                promocionModel.UrlImagenWeb = "default.png"
                ListaPromocionesJoin.Add(promocionModel)
            End If

            ' Runs after ToList, so these text fields are set in memory and are not part of the
            ' query.
            For Each p In ListaPromocionesJoin
                ' A placeholder with a default Date gives "00010101" here.
                p.FechaInicialTxt = p.FechaInicial.ToString("yyyyMMdd")
                p.FechaFinalTxt = p.FechaFinal.ToString("yyyyMMdd")

                p.FechaInicialTxt2 = AlraTec.PoS.WebAPI.GlobalFunctions.FechaMayusculasMinusculas(p.FechaInicial)
                p.FechaFinalTxt2 = AlraTec.PoS.WebAPI.GlobalFunctions.FechaMayusculasMinusculas(p.FechaFinal)
            Next

            'Si todo salio bien regresamos respuesta 200 con la lista de promociones
            Return Request.CreateResponse(HttpStatusCode.OK, ListaPromocionesJoin)


        End Function

#End Region


#End Region


    End Class

End Namespace
