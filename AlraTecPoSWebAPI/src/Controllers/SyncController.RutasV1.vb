' A token-guarded GET endpoint returns a full snapshot of route data for synchronisation. It
' checks the token against the caller's IP first, then opens one database context and reads five
' tables: route configurations, trucks per route, route day details, trucks and drivers. Each row
' is projected into a sync model whose UsuarioCreacion is the fixed text "soporte" and whose
' FechaCreacion is the server's current time, not a stored value. The five lists go back together
' in one AllRutasSyncModel with status 200.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

#Region "VERSION 1"

#Region "RUTAS"

        <HttpGet>
        <Route("sync/getAllRutas/v1/{fechaTxt}/{token}")>
        Public Function getAllRutasV1(<FromUri()> fechaTxt As String, <FromUri()> token As String) As HttpResponseMessage
            ' This route text, token included, only labels the error body built on rejection.
            Dim operation As String = "sync/getAllRutas/v1/" & fechaTxt & "/" & token
            ' The caller's address is passed to token validation together with the token.
            Dim remoteIp As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenValidationResult = GlobalFunctions.ValidateToken(token, True, remoteIp)

            If tokenValidationResult.Valido = False Then
                ' Rejection happens before any database connection is opened, so an invalid token
                ' costs no query.
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, operation, "El token es inválido"))
            End If

            ' Every query ends in ToList, so the response holds only in-memory lists and nothing
            ' still depends on this context once it is disposed.
            Using dbPos As New AlraTecPoSEntities("AlraTecAlmacenCnx")
            ' The timeout is in seconds: 5 * 60 = 300, so each of the five queries may run up to
            ' five minutes.
            dbPos.Database.CommandTimeout = 5 * 60

            Dim fecha = GlobalFunctions.DateTimeFromWebApp(fechaTxt)
            Dim fechaValor As DateTime = fecha.Value
            Dim response As New AllRutasSyncModel
            ' Route configurations are read unfiltered and unordered, unlike trucks per route,
            ' details and trucks, which are sorted by Orden.
            Dim query As IQueryable(Of ClassLibrary.RutaConfiguracion) = dbPos.RutaConfiguracion

            'Todas las rutas
            response.AllRutaConfiguracion = query.Select(Function(c) New RutaConfiguracionSyncModel With {
                                                           .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                           .Nombre = c.Nombre,
                                                           .IdTipoRuta = c.IdTipoRuta,
                                                           .IdTipoFrecuencia = c.IdTipoFrecuencia,
                                                           .IdAlmacen = c.IdAlmacen,
                                                           .Orden = c.Orden,
                                                           .UsuarioCreacion = "soporte"}).ToList

            ' FechaCreacion is stamped after materialisation, in memory; each item calls Now
            ' separately, so items may differ by a few ticks.
            For Each item In response.AllRutaConfiguracion
                item.FechaCreacion = Now
            Next

            'Todos los camiones x rutas
            response.AllRutaConfiguracionCamion = dbPos.RutaConfiguracionCamion.OrderBy(Function(c) c.Orden).Select(Function(c) New RutaConfiguracionCamionSyncModel With {
                                                           .IdRutaConfiguracionCamion = c.IdRutaConfiguracionCamion,
                                                           .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                           .IdCamion = c.IdCamion,
                                                           .Orden = c.Orden,
                                                           .UsuarioCreacion = "soporte"}).ToList
            ' Same in-memory stamping as for the route configurations.
            For Each item In response.AllRutaConfiguracionCamion
                item.FechaCreacion = Now
            Next

            'Todos los detalles de las rutas
            response.AllRutaConfiguracionDetalle = dbPos.RutaConfiguracionDetalle.OrderBy(Function(c) c.Orden).Select(Function(c) New RutaConfiguracionDetalleSyncModel With {
                                                           .IdRutaConfiguracionDetalle = c.IdRutaConfiguracionDetalle,
                                                           .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                           .Dia = c.Dia,
                                                           .DiaTxt = c.DiaTxt,
                                                           .Orden = c.Orden,
                                                           .UsuarioCreacion = "soporte"}).ToList
            ' Same in-memory stamping as for the route configurations.
            For Each item In response.AllRutaConfiguracionDetalle
                item.FechaCreacion = Now
            Next

            'Camiones
            response.AllCamiones = dbPos.Camion.OrderBy(Function(c) c.Orden).Select(Function(c) New CamionSyncModel With {
                                                           .IdCamion = c.IdCamion,
                                                           .Nombre = c.Nombre,
                                                           .Orden = c.Orden,
                                                           .UsuarioCreacion = "soporte"}).ToList
            ' Same in-memory stamping as for the route configurations.
            For Each item In response.AllCamiones
                item.FechaCreacion = Now
            Next

            'Choferes
            response.AllChoferes = dbPos.Chofer.Select(Function(c) New ChoferSyncModel With {
                                                           .IdChofer = c.IdChofer,
                                                           .Nombre = c.Nombre,
                                                           .IdStatus = c.IdStatus,
                                                           .UsuarioCreacion = "soporte"}).ToList
            ' Drivers, like route configurations, are returned in database order because no
            ' OrderBy is applied.
            For Each item In response.AllChoferes
                item.FechaCreacion = Now
            Next

            ' An empty table yields an empty list rather than Nothing, since ToList always returns
            ' a list.
            Return Request.CreateResponse(HttpStatusCode.OK, response)
            End Using
        End Function

#End Region

#End Region

    End Class
End Namespace
