Imports System.Data
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.ServiceModel.Channels
Imports System.Web.Http.Results
Imports System.ServiceModel.Syndication
Imports System.Net.Http.Formatting
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.FEL.FelFunctions
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Flurl.Http

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns the transfers of one branch that are still pending sync, with their product lines,
    ''' and marks some of them as synced on the way out. The route carries the branch id, a date
    ''' text and the token, and all three are echoed into the error route on failure.
    ''' </summary>
    <HttpGet>
    <Route("sync/getAllTraspasosSucursal/{idSucursal}/{fechaTxt}/{token}")>
    Public Function getAllTraspasosSucursal(<FromUri> idSucursal As String, <FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage
        Dim URLEndPoint As String = "sync/getAllTraspasosSucursal/" & idSucursal & "/" & fechaTxt & "/" & token
        Dim ipAddress = HttpContext.Current.Request.UserHostAddress
        ' The token is checked together with the caller's IP before any query runs; an invalid
        ' token ends the request with 401 and an error body built by CreateError.
        Dim tokenClass As TokenModel = GlobalFunctions.ValidateToken(token, True, ipAddress)

        If Not tokenClass.Valido Then
            Return Request.CreateResponse(
                    HttpStatusCode.Unauthorized,
                    CreateError(
                        HttpStatusCode.Unauthorized,
                        URLEndPoint,
                        "El token es inválido"))
        End If

        Dim usuario As String = GlobalFunctions.ValidateToken(token).Usuario
        Dim fechaFiltro = GlobalFunctions.DateTimeFromWebApp(fechaTxt)
        If fechaFiltro.Value < CDate("2021-01-01") Then Now.AddDays(-15)

        Dim allTraspasos = New AllTraspasoSucursalSyncModel2

        ' Picks every transfer where this branch is either origin or destination and whose Sync
        ' test accepts Nothing or False. Each row is copied into a TraspasoSucursalSyncModel2 so
        ' the response carries plain values. The loop below sets Sync to True, which fails the
        ' False test.
        allTraspasos.AllTraspasoSucursal =
                    (From t In _dbEntities.TraspasoSucursal
                     Where (t.IdSucursalOrigen = idSucursal Or
                            t.IdSucursalDestino = idSucursal) And
                            (t.Sync = Nothing Or
                             t.Sync = False)
                     Select
                           New TraspasoSucursalSyncModel2 With {.IdTraspasoSucursal = t.IdTraspasoSucursal,
                                                           .Folio = t.Folio,
                                                           .FechaTraspaso = t.FechaTraspaso,
                                                           .IdConcesion = t.IdConcesion,
                                                           .IdAlmacenOrigen = t.IdAlmacenOrigen,
                                                           .IdAlmacenDestino = t.IdAlmacenDestino,
                                                           .IdSucursalOrigen = t.IdSucursalOrigen,
                                                           .IdSucursalDestino = t.IdSucursalDestino,
                                                           .IdStatus = t.IdStatus,
                                                           .FechaCreacion = t.FechaCreacion,
                                                           .UsuarioCreacion = t.UsuarioCreacion,
                                                           .FechaEdicion = t.FechaEdicion,
                                                           .UsuarioEdicion = t.UsuarioEdicion,
                                                           .FechaRecepcion = t.FechaRecepcion,
                                                           .UsuarioRecepcion = t.UsuarioRecepcion,
                                                           .Sync = t.Sync,
                                                           .FechaSync = t.FechaSync,
                                                           .IdSync = t.IdSync
                                                           }
                     ).ToList()

        ' Distinct ids drive the detail query below. With no pending transfers the list is empty
        ' and Contains matches no product rows, so both lists come back empty.
        Dim idsTraspaso = allTraspasos.AllTraspasoSucursal.Select(Function(x) x.IdTraspasoSucursal).Distinct.ToList

        ' Ordering by line id gives the client the product lines in a stable order across calls.
        allTraspasos.AllTraspasoSucursalProducto =
                   (From t In _dbEntities.TraspasoSucursalProducto
                    Where idsTraspaso.Contains(t.IdTraspasoSucursal)
                    Order By t.IdTraspasoSucursalProducto
                    Select New TraspasoSucursalProductoSyncModel2 With {.IdTraspasoSucursalProducto = t.IdTraspasoSucursalProducto,
                                                                               .IdTraspasoSucursal = t.IdTraspasoSucursal,
                                                                               .IdProducto = t.IdProducto,
                                                                               .CodigoProducto = t.CodigoProducto,
                                                                               .CantidadTraspaso = t.CantidadTraspaso,
                                                                               .RecepcionEnSucursal = t.RecepcionEnSucursal,
                                                                               .CantidadRecibida = t.CantidadRecibida,
                                                                               .FechaRecepcion = t.FechaRecepcion,
                                                                               .UsuarioRecepcion = t.UsuarioRecepcion,
                                                                               .Sync = t.Sync,
                                                                               .FechaSync = t.FechaSync,
                                                                               .IdSync = t.IdSync
                                                                               }
                                   ).ToList()

        '############### UPDATE DE Movimientos a sucursales
        For Each t As TraspasoSucursalSyncModel2 In allTraspasos.AllTraspasoSucursal
            ' Only two cases are flagged as synced: the branch is origin and the status is "REC",
            ' or the branch is destination and the status is "ENV". Example: a transfer from A to
            ' B with status "ENV" fetched by A stays unflagged and comes back on A's next call;
            ' fetched by B it is flagged, and the filter above then stops returning it to either
            ' branch.
            If t.IdSucursalOrigen = idSucursal And t.IdStatus = "REC" Then
                ' Each update uses its own new context rather than _dbEntities, and its
                ' SaveChanges commits that single row at once. Single throws if the row is not
                ' found exactly once, which stops the loop with earlier rows already committed.
                With New AlraTecPoSEntities
                    Dim dbItem1 = .TraspasoSucursal.Where(Function(tt) tt.IdTraspasoSucursal = t.IdTraspasoSucursal).Select(Function(tt) tt).Single
                    With dbItem1
                        .Sync = True
                        .FechaSync = Now
                    End With
                    .SaveChanges()
                End With
            ElseIf t.IdSucursalDestino = idSucursal And t.IdStatus = "ENV" Then
                With New AlraTecPoSEntities
                    Dim dbItem1 = .TraspasoSucursal.Where(Function(tt) tt.IdTraspasoSucursal = t.IdTraspasoSucursal).Select(Function(tt) tt).Single
                    With dbItem1
                        .Sync = True
                        .FechaSync = Now
                    End With
                    .SaveChanges()
                End With
            End If
        Next

        ' The LogSync row for this branch and "GetTraspasoSuc" is written only when at least one
        ' transfer was returned. A single row per branch and item is reused, and its date is
        ' overwritten on each call.
        If allTraspasos.AllTraspasoSucursal.Count > 0 Then
            Dim logSync = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "GetTraspasoSuc" Select l).FirstOrDefault
            If logSync Is Nothing Then
                logSync = New LogSync
                _dbEntities.LogSync.Add(logSync)
            End If
            logSync.IdSucursal = idSucursal
            logSync.Fecha = MexicoTime(Now)
            logSync.Item = "GetTraspasoSuc"
            _dbEntities.SaveChanges()
        End If

        ' The models were filled before the flagging loop, so the Sync and FechaSync values in
        ' this 200 response are the ones read from the database, not the ones just written.
        Return Request.CreateResponse(HttpStatusCode.OK, allTraspasos)

    End Function


End Class

End Namespace
