' Serves an incremental sync of points lists to a branch. After the token is checked, it loads
' every points list created or edited on or after the supplied date. It then uses those lists' ids
' to load their product rows and branch rows. It records the time of this pull in a per-branch
' sync log row and returns the three collections as one model. The lists query must run first,
' because its ids drive the two child queries.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description

Imports AlraTec.PoS.WebAPI.GlobalFunctions
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web

Imports AlraTec.PoS.WebAPI.ReglasDeNegocio
Imports System.Transactions
Imports AlraTec.PoS.ClassLibrary
Imports Newtonsoft.Json

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        <HttpGet>
        <Route("sync/getAllListasPuntos/{idSucursal}/{fechaTxt}/{token}")>
        Function getAllListasPuntos(<FromUri> idSucursal As String, <FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage

            Dim url As String = $"sync/getAllListasPuntos/{idSucursal}/{fechaTxt}/{token}"
            Dim ipCliente As String = HttpContext.Current.Request.UserHostAddress

            ' The client IP is passed along with the token, so validation can depend on where the
            ' request comes from as well as on the token text.
            Dim respuestaToken As TokenModel = GlobalFunctions.ValidateToken(token, True, ipCliente)

            If respuestaToken.Valido = False Then
                ' Rejects the request with a 401 and an error body before any database read or
                ' write, so an invalid token leaves no sync log entry.
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            Dim fecha As DateTime = DateTimeFromWebApp(fechaTxt)


            Dim result As New AllListaPuntosSyncModel
            ' A list qualifies if either its creation or its edit date reaches the cutoff; a list
            ' created long ago but edited yesterday is still sent.
            result.AllListaPuntos = _dbEntities.ListaPuntos.Where(Function(c) (c.FechaCreacion >= fecha) Or (c.FechaEdicion >= fecha)).Select(
            Function(c) New ListaPuntosSyncModel With
                        {
                            .IdListaPuntos = c.IdListaPuntos,
                            .Nombre = c.Nombre,
                            .IdStatus = c.IdStatus,
                            .FechaInicial = c.FechaInicial,
                            .FechaFinal = c.FechaFinal,
                            .FechaCreacion = c.FechaCreacion,
                            .UsuarioCreacion = c.UsuarioCreacion,
                            .FechaEdicion = c.FechaEdicion,
                            .UsuarioEdicion = c.UsuarioEdicion
                         }).ToList()

            ' If no list changed, this is empty and both child queries return empty collections.
            ' Otherwise all child rows of a changed list are sent, changed or not.
            Dim idsListaPuntos As List(Of Integer) = result.AllListaPuntos.Select(Function(d) d.IdListaPuntos).Distinct().ToList()

            result.AllListaPuntosProducto = _dbEntities.ListaPuntosProducto.Where(Function(c) idsListaPuntos.Contains(c.IdListaPuntos)).Select(
             Function(c) New ListaPuntosProductoSyncModel With
                       {
                           .IdListaPuntosProducto = c.IdListaPuntosProducto,
                           .IdListaPuntos = c.IdListaPuntos,
                           .IdProducto = c.IdProducto,
                           .CodigoProducto = c.CodigoProducto,
                           .PuntosAcumulables = c.PuntosAcumulables,
                           .PuntosCanjeables = c.PuntosCanjeables
                        }).ToList()

            result.AllListaPuntosSucursal = _dbEntities.ListaPuntosSucursal.Where(Function(c) idsListaPuntos.Contains(c.IdListaPuntos)).Select(
             Function(c) New ListaPuntosSucursalSyncModel With
                       {
                           .IdListaPuntosSucursal = c.IdListaPuntosSucursal,
                           .IdListaPuntos = c.IdListaPuntos,
                           .IdSucursal = c.IdSucursal
                        }).ToList()

            ' Keeps at most one log row per branch for this item, updating it in place rather than
            ' adding a new row on each sync.
            Dim log = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetListaPuntos").Select(Function(l) l).FirstOrDefault
            If log Is Nothing Then
                log = New LogSync()
                _dbEntities.LogSync.Add(log)
            End If

            log.IdSucursal = idSucursal
            log.Fecha = MexicoTime(Now)
            log.Item = "GetListaPuntos"

            ' Only the log change is pending here; the three result collections were already
            ' materialized by ToList.
            _dbEntities.SaveChanges()


            Return Request.CreateResponse(Of AllListaPuntosSyncModel)(HttpStatusCode.OK, result)

        End Function

    End Class
End Namespace
