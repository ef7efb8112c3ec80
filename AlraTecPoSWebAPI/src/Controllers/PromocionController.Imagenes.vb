' Serves an HTTP GET that returns the promotion images to show at one branch on a given date. It
' first validates the token against the caller's address, then converts the date text. It queries
' active promotions with public type "PUB" that are linked to the branch and whose date range
' covers that date. It keeps only those enabled for that date's weekday, and falls back to a
' single default image entry when nothing remains. The query reads through _dbEntities, held by
' the partial PromocionController class.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' All three inputs, including the token, arrive as path segments, so each must be
        ''' URL-safe.
        ''' </summary>
        <Route("promocion/getAllPromocionImagenes/{fechaTxt}/{idSucursal}/{token}")>
        <HttpGet()>
        Function getAllPromocionImagenes(<FromUri> fechaTxt As String, <FromUri> idSucursal As String, <FromUri> token As String) As System.Net.Http.HttpResponseMessage
            ' Rebuilt only so that an error body can report which request failed.
            Dim RequestURI = "promocion/getAllPromocionImagenes/" & fechaTxt & "/" & idSucursal & "/" & token
            Dim validacion = GlobalFunctions.ValidateToken(token, True, System.Web.HttpContext.Current.Request.UserHostAddress)
            Dim response As HttpResponseMessage

            ' An invalid token ends the call with 401 before any database access.
            If (Not validacion.Valido) Then
                response = Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, RequestURI, "El token es inválido"))
                Return response
            End If

            Dim fecha = GlobalFunctions.ConvertToDate(fechaTxt)

            ' A promotion joined to several matching PromocionSucursal rows would appear more than
            ' once, so Distinct collapses those repeats. Both date bounds are inclusive, so a
            ' promotion whose FechaFinal equals the requested date is still returned. Sorting by
            ' IdPromocion keeps the order stable between calls.
            Dim datos = (From p In _dbEntities.Promocion
                         Join suc In _dbEntities.PromocionSucursal On p.IdPromocion Equals suc.IdPromocion
                         Where p.IdTipoPublico = "PUB" _
                         AndAlso fecha >= p.FechaInicial _
                         AndAlso fecha <= p.FechaFinal _
                         AndAlso suc.IdSucursal = idSucursal _
                         AndAlso p.IdStatus = "A"
                         Select New PromocionModel() With
                                {.IdPromocion = p.IdPromocion,
                                 .UrlImagenPoS = p.UrlImagenPoS,
                                 .UrlImagenWeb = p.UrlImagenWeb,
                                 .Texto = p.Texto,
                                 .Nombre = p.Nombre,
                                 .Domingo = p.Domingo,
                                 .Lunes = p.Lunes,
                                 .Martes = p.Martes,
                                 .Miercoles = p.Miercoles,
                                 .Jueves = p.Jueves,
                                 .Viernes = p.Viernes,
                                 .Sabado = p.Sabado,
                                 .PoS = p.PoS,
                                 .Web = p.Web}
                         Distinct).OrderBy(Function(x) x.IdPromocion).ToList()

            ' The weekday comes from the requested date (fechaTxt). For Each keeps
            ' enumerating the list captured at its start, so reassigning datos inside does not
            ' disturb it. Each pass applies the same filter, giving the same result as one pass.
            ' An empty list skips the loop.
            For Each p In datos
                Select Case fecha.DayOfWeek
                    Case DayOfWeek.Sunday
                        datos = datos.Where(Function(a) a.Domingo).Select(Function(a) a).ToList()
                    Case DayOfWeek.Monday
                        datos = datos.Where(Function(a) a.Lunes).Select(Function(a) a).ToList()
                    Case DayOfWeek.Tuesday
                        datos = datos.Where(Function(a) a.Martes).Select(Function(a) a).ToList()
                    Case DayOfWeek.Wednesday
                        datos = datos.Where(Function(a) a.Miercoles).Select(Function(a) a).ToList()
                    Case DayOfWeek.Thursday
                        datos = datos.Where(Function(a) a.Jueves).Select(Function(a) a).ToList()
                    Case DayOfWeek.Friday
                        datos = datos.Where(Function(a) a.Viernes).Select(Function(a) a).ToList()
                    Case DayOfWeek.Saturday
                        datos = datos.Where(Function(a) a.Sabado).Select(Function(a) a).ToList()
                End Select
            Next

            ' After the weekday filter, the response always has at least one element. The default
            ' entry leaves IdPromocion and the other fields at their type defaults and sets only
            ' both image URLs.
            If datos.Count = 0 Then
                ' Agregar default
                Dim def = New PromocionModel
                def.UrlImagenPoS = "default.png"
                def.UrlImagenWeb = "default.png"
                datos.Add(def)
            End If

            ' Returns 200 with the list serialized by the configured Web API formatters.
            response = Request.CreateResponse(HttpStatusCode.OK, datos)
            Return response
        End Function

    End Class
End Namespace
