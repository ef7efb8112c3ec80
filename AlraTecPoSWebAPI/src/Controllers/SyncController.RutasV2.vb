' Serves a token-protected GET endpoint that returns route-related records created or edited on or
' after a client-supplied date, for incremental sync. The request first passes token validation,
' then five queries on a single database context fill one AllRutasSyncModel, which is returned as
' the response body. Each query uses the same cutoff and the same created-or-edited filter.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

#Region "AlmacenL"
        ''' <summary>
        ''' The date and the token are both path segments, so a client must encode fechaTxt in a
        ''' form that the route accepts and that DateTimeFromWebApp can parse.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllRutas/v2/{fechaTxt}/{token}")>
        Public Function getAllRutasV2(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' The request path is rebuilt from the two parameters only so it can be placed in the
            ' error payload if the token is rejected.
            Dim url As String = "sync/getAllRutas/v2/" & fechaTxt & "/" & token
            ' The caller's address is read from the current HttpContext and passed to token
            ' validation along with the token.
            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenReturn As TokenModel = GlobalFunctions.ValidateToken(token, True, ipAddress)
            ' When the token is not valid, the method returns before opening any database
            ' connection.
            If Not tokenReturn.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' The context is opened with the named connection string AlraTecAlmacenCnx and is
            ' disposed when the Using block ends. Every query below calls ToList, so all rows are
            ' loaded before disposal and before the response is serialized.
            Using _dbContext As New AlraTecPoSEntities("AlraTecAlmacenCnx")
            ' Entity Framework reads this timeout in seconds, so each query gets up to five
            ' minutes, which allows for large result sets when the cutoff is far in the past.
            _dbContext.Database.CommandTimeout = 300
            ' The parsed date's Value is used directly as the inclusive cutoff for all five
            ' queries.
            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
            Dim AllRutasSyncModel As New AllRutasSyncModel
            ' A row qualifies if either its creation date or its edit date is at or after the
            ' cutoff. A row created before the cutoff but edited after it is therefore returned. A
            ' row whose two dates both fall before the cutoff is left out. This query has no Order
            ' By, so row order is whatever the database returns.
            AllRutasSyncModel.AllRutaConfiguracion = (From c In _dbContext.RutaConfiguracion
                                                      Where (c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha)
                                                      Select New RutaConfiguracionSyncModel With {
                                                          .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                          .Nombre = c.Nombre,
                                                          .IdTipoRuta = c.IdTipoRuta,
                                                          .IdTipoFrecuencia = c.IdTipoFrecuencia,
                                                          .IdAlmacen = c.IdAlmacen,
                                                          .Orden = c.Orden,
                                                          .FechaCreacion = c.FechaCreacion,
                                                          .UsuarioCreacion = c.UsuarioCreacion,
                                                          .UsuarioEdicion = c.UsuarioEdicion,
                                                          .FechaEdicion = c.FechaEdicion
                                                          }).ToList
            ' These are the truck assignments per route configuration, filtered the same way and
            ' sorted by Orden.
            AllRutasSyncModel.AllRutaConfiguracionCamion = (From c In _dbContext.RutaConfiguracionCamion
                                                            Where (c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha)
                                                            Order By c.Orden
                                                            Select New RutaConfiguracionCamionSyncModel With {
                                                                .IdRutaConfiguracionCamion = c.IdRutaConfiguracionCamion,
                                                                .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                                .IdCamion = c.IdCamion,
                                                                .Orden = c.Orden,
                                                                .FechaCreacion = c.FechaCreacion,
                                                                .UsuarioCreacion = c.UsuarioCreacion,
                                                                .UsuarioEdicion = c.UsuarioEdicion,
                                                                .FechaEdicion = c.FechaEdicion
                                                                }).ToList
            ' These are the per-day entries of each route configuration, with Dia and DiaTxt,
            ' filtered the same way and sorted by Orden.
            AllRutasSyncModel.AllRutaConfiguracionDetalle = (From c In _dbContext.RutaConfiguracionDetalle
                                                             Where (c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha)
                                                             Order By c.Orden
                                                             Select New RutaConfiguracionDetalleSyncModel With {
                                                                .IdRutaConfiguracionDetalle = c.IdRutaConfiguracionDetalle,
                                                                .IdRutaConfiguracion = c.IdRutaConfiguracion,
                                                                .Dia = c.Dia,
                                                                .DiaTxt = c.DiaTxt,
                                                                .Orden = c.Orden,
                                                                .FechaCreacion = c.FechaCreacion,
                                                                .UsuarioCreacion = c.UsuarioCreacion,
                                                                .UsuarioEdicion = c.UsuarioEdicion,
                                                                .FechaEdicion = c.FechaEdicion
                                                                }).ToList
            ' Trucks are sorted by Orden, so the client receives them in their configured
            ' sequence.
            AllRutasSyncModel.AllCamiones = (From c In _dbContext.Camion
                                             Where (c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha)
                                             Order By c.Orden
                                             Select New CamionSyncModel With {
                                                                .IdCamion = c.IdCamion,
                                                                .Nombre = c.Nombre,
                                                                .Orden = c.Orden,
                                                                .FechaCreacion = c.FechaCreacion,
                                                                .UsuarioCreacion = c.UsuarioCreacion,
                                                                .UsuarioEdicion = c.UsuarioEdicion,
                                                                .FechaEdicion = c.FechaEdicion
                                                                }).ToList
            ' Drivers are filtered by the same cutoff and are not sorted; IdStatus is passed
            ' through unchanged.
            AllRutasSyncModel.AllChoferes = (From c In _dbContext.Chofer
                                             Where (c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha)
                                             Select New ChoferSyncModel With {
                                                .IdChofer = c.IdChofer,
                                                .Nombre = c.Nombre,
                                                .IdStatus = c.IdStatus,
                                                .FechaCreacion = c.FechaCreacion,
                                                .UsuarioCreacion = c.UsuarioCreacion,
                                                .UsuarioEdicion = c.UsuarioEdicion,
                                                .FechaEdicion = c.FechaEdicion
                                                }).ToList
            ' The response returns status 200 with all five lists, even when every list is empty
            ' because nothing changed since the cutoff.
            Return Request.CreateResponse(HttpStatusCode.OK, AllRutasSyncModel)
            End Using
        End Function

#End Region

    End Class
End Namespace
