Option Strict Off

Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data
Imports System.Data.Entity
Imports System.Security.Cryptography
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers

    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns to a branch every price list created or edited on or after a given date,
        ''' together with that list's product prices and branch assignments. The caller's token is
        ''' checked first, using the request's remote IP address, and a failed check returns 401
        ''' with an error model. On success, the parent lists are queried first, and their distinct
        ''' IDs then drive the two child queries. The method records the sync in a per-branch
        ''' LogSync row through the same _dbEntities context, saves it, and returns 200 with the
        ''' assembled model.
        ''' </summary>
        <HttpGet()>
        <Route("sync/getAllListasPrecios/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllListasPrecios(<FromUri()> idSucursal As String, <FromUri()> fechaTxt As String, <FromUri()> token As String) As HttpResponseMessage
            Dim _IdSucursal As String = idSucursal
            Dim fecha As Date
            Dim resultado As HttpResponseMessage
            ' The route text, including the raw token, is rebuilt here only to identify the call
            ' inside the error model.
            Dim metodo As String = "sync/getAllListasPrecios/" & _IdSucursal & "/" & fechaTxt & "/" & token
            Dim remoteIpAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenResult = GlobalFunctions.ValidateToken(token, True, remoteIpAddress)
            If Not tokenResult.Valido Then
                resultado = Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
            Else
                fecha = GlobalFunctions.DateTimeFromWebApp(fechaTxt)
                Dim oAllListaPrecio As New AllListaPrecioSyncModel()
                With oAllListaPrecio
                    ' VB's Or inside LINQ to Entities becomes a SQL OR, so a list created before
                    ' fecha but edited after it is still returned. The lists are not filtered by
                    ' idSucursal, so every branch receives the same changed lists.
                    .AllListaPrecio = (From c In _dbEntities.ListaPrecio
                                                Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha).Select(
                                                    Function(c) New ListaPrecioSyncModel With {
                                                          .IdListaPrecio = c.IdListaPrecio,
                                                          .Nombre = c.Nombre,
                                                          .IdStatus = c.IdStatus,
                                                          .Uber = c.Uber,
                                                          .Rappi = c.Rappi,
                                                          .Didi = c.Didi,
                                                          .FechaInicial = c.FechaInicial,
                                                          .FechaFinal = c.FechaFinal,
                                                          .FechaCreacion = c.FechaCreacion,
                                                          .UsuarioCreacion = c.UsuarioCreacion,
                                                          .FechaEdicion = c.FechaEdicion,
                                                          .UsuarioEdicion = c.UsuarioEdicion
                                                }).ToList()
                End With
                ' An empty ID list makes both child queries return empty lists rather than fail,
                ' because Contains becomes a SQL IN over these values.
                Dim listaIdListasPrecio = (From ch In oAllListaPrecio.AllListaPrecio Select ch.IdListaPrecio).Distinct.ToList()
                With oAllListaPrecio
                    ' Child price rows are not date-filtered. Each changed list therefore arrives
                    ' with all of its product prices, not only the edited ones.
                    .AllListaPrecioProducto = (From c In _dbEntities.ListaPrecioProducto
                    Where listaIdListasPrecio.Contains(c.IdListaPrecio)).Select(
                        Function(c) New ListaPrecioProductoSyncModel With {
                              .IdListaPrecioProducto = c.IdListaPrecioProducto,
                              .IdListaPrecio = c.IdListaPrecio,
                              .IdProducto = c.IdProducto,
                              .CodigoProducto = c.CodigoProducto,
                              .PrecioLista = c.PrecioLista
                    }).ToList()
                End With

                With oAllListaPrecio
                    ' Assignments for every branch are sent, not just the caller's, so the
                    ' receiver sees the list's full branch mapping.
                    .AllListaPrecioSucursal = (From c In _dbEntities.ListaPrecioSucursal
                    Where listaIdListasPrecio.Contains(c.IdListaPrecio)).Select(
                        Function(c) New ListaPrecioSucursalSyncModel With {
                              .IdListaPrecioSucursal = c.IdListaPrecioSucursal,
                              .IdListaPrecio = c.IdListaPrecio,
                              .IdSucursal = c.IdSucursal
                    }).ToList()
                End With

                Dim log As LogSync

                ' At most one LogSync row is kept per branch and item. It is reused when found,
                ' and otherwise created and added so the save below inserts it.
                log = (From l In _dbEntities.LogSync Where l.IdSucursal = _IdSucursal And l.Item = "GetListaPrecios").Select(Function(l) l).FirstOrDefault()
                If log Is Nothing Then
                    log = New LogSync()
                    _dbEntities.LogSync.Add(log)
                End If
                log.IdSucursal = _IdSucursal
                log.Fecha = GlobalFunctions.MexicoTime(Now)
                log.Item = "GetListaPrecios"
                ' The log is saved before the response is built. If saving throws, no 200 response
                ' is produced.
                _dbEntities.SaveChanges()

                resultado = Request.CreateResponse(Of AllListaPrecioSyncModel)(HttpStatusCode.OK, oAllListaPrecio)
            End If

            Return resultado
        End Function

    End Class

End Namespace
