' Serves the images of the active public points promotions for one branch on a given date, in
' answer to an HTTP GET. The token is checked against the caller's IP first. Then the date is
' parsed and promotions are joined with their branch assignments, keeping those whose date range
' covers that date. The result is then narrowed by the weekday flag for that date. When nothing
' remains, one placeholder entry pointing to default.png is returned, so the client always
' receives at least one image.
Imports System.Data.Entity
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' All three arguments come from URL path segments, so fechaTxt must be in whatever text
        ''' form GlobalFunctions.ConvertToDate accepts.
        ''' </summary>
        <System.Web.Http.HttpGet()> _
        <System.Web.Http.Route("promocionPuntos/getAllPromocionPuntosImagenes/{fechaTxt}/{idSucursal}/{token}")> _
        Public Function getAllPromocionPuntosImagenes(<System.Web.Http.FromUri()> ByVal fechaTxt As String, <System.Web.Http.FromUri()> ByVal idSucursal As String, <System.Web.Http.FromUri()> ByVal token As String) As System.Net.Http.HttpResponseMessage
            ' Rebuilds the requested route with its actual values; it is used only as the location
            ' text inside the error body.
            Dim currentMethod As String = "promocionPuntos/getAllPromocionPuntosImagenes/" & fechaTxt & "/" & idSucursal & "/" & token
            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress

            ' A rejected token ends the request with 401 before the date is parsed or the database
            ' is touched.
            Dim ValidarToken = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If ValidarToken.Valido = False Then
                Return Request.CreateResponse(Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(Net.HttpStatusCode.Unauthorized, currentMethod, "El token es inválido"))
            End If

            ' Both bounds are compared inclusively, so a promotion whose FechaFinal equals this
            ' date still qualifies.
            Dim fecha = GlobalFunctions.ConvertToDate(fechaTxt)

            ' Distinct collapses repeated rows that the join yields when one promotion has several
            ' matching branch rows, and ordering by IdPromocionPuntos makes the response order
            ' stable.
            Dim query = (From p In _dbEntities.PromocionPuntos
                         Join suc In _dbEntities.PromocionPuntosSucursal On p.IdPromocionPuntos Equals suc.IdPromocionPuntos
                         Where p.IdTipoPublico = "PUB" _
                         AndAlso fecha >= p.FechaInicial _
                         AndAlso fecha <= p.FechaFinal _
                         AndAlso suc.IdSucursal = idSucursal _
                         AndAlso p.IdStatus = "A"
                         Select New PromocionPuntosModel With {
                             .IdPromocionPuntos = p.IdPromocionPuntos,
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
                             .Web = p.Web
                         }).Distinct.OrderBy(Function(x) x.IdPromocionPuntos).ToList


            ' The weekday filter uses the requested date (fechaTxt). Reassigning
            ' query does not disturb the loop, which still walks the first list. Repeating the
            ' same filter leaves the result unchanged, and an empty list skips the loop entirely.
            For Each p In query
                ' For example, a date falling on a Wednesday keeps only rows whose Miercoles flag
                ' is true.
                Select Case fecha.DayOfWeek
                    Case DayOfWeek.Sunday
                        query = query.Where(Function(a) a.Domingo).Select(Function(a) a).ToList
                    Case DayOfWeek.Monday
                        query = query.Where(Function(a) a.Lunes).Select(Function(a) a).ToList
                    Case DayOfWeek.Tuesday
                        query = query.Where(Function(a) a.Martes).Select(Function(a) a).ToList
                    Case DayOfWeek.Wednesday
                        query = query.Where(Function(a) a.Miercoles).Select(Function(a) a).ToList
                    Case DayOfWeek.Thursday
                        query = query.Where(Function(a) a.Jueves).Select(Function(a) a).ToList
                    Case DayOfWeek.Friday
                        query = query.Where(Function(a) a.Viernes).Select(Function(a) a).ToList
                    Case DayOfWeek.Saturday
                        query = query.Where(Function(a) a.Sabado).Select(Function(a) a).ToList
                End Select
            Next

            ' The placeholder sets only the two image URLs and leaves every other property at its
            ' default value.
            If query.Count = 0 Then
                Dim promoPts As New PromocionPuntosModel
                promoPts.UrlImagenPoS = "default.png"
                promoPts.UrlImagenWeb = "default.png"
                query.Add(promoPts)
            End If

            ' The answer is 200 with the list even when it holds only the placeholder.
            Return Request.CreateResponse(Net.HttpStatusCode.OK, query)

        End Function
    End Class

End Namespace
