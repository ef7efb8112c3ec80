Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports System.Net.Http.Formatting

Imports System.Security.Cryptography


Imports MITETIX.FuncionesComunes.v14
Imports MITETIX.FuncionesComunes.v14.Tablets
Imports MITETIX.FuncionesComunes.v14.Enumeraciones
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Same upsert flow as for altas, applied to bajas and their product lines. Headers and
        ''' lines from the payload are inserted or updated by id and flagged as synced. The call is
        ''' logged in LogSync under "SendBaja" and in Log.
        ''' </summary>
        <HttpPost, HttpOptions>
        <Route("sync/updateBajas/{idSucursal}/{token}")>
        Public Function updateBajas(<FromBody> allItems As AllBajaSyncModel, <FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage
            ' Without a body the endpoint returns 202 with "-" and does no token check or database
            ' work.
            If allItems IsNot Nothing Then

                Dim item As String = "sync/updateBajas/" & idSucursal & "/" & token

                Dim ip As String = HttpContext.Current.Request.UserHostAddress
                ' Validation uses the caller's IP; a failed check returns 401 with an ErrorModel
                ' body.
                Dim validacion = ValidateToken(token, True, ip)
                If validacion.Valido = False Then
                    Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, item, "El token es inválido"))
                End If

                Dim message As String = "OK"

                Try

                    Dim allIdBaja As List(Of String) = (From t In allItems.AllBaja Select t.IdBaja).Distinct.ToList
                    ' One query fetches every stored baja named in the payload, and the loop
                    ' matches against this list instead of querying per item.
                    Dim allBaja = (From t In _dbEntities.Baja Where allIdBaja.Contains(t.IdBaja) Select t).ToList

                    For Each bajaModel In allItems.AllBaja

                        ' New bajas are appended to allBaja, so a second payload entry with the
                        ' same IdBaja finds and overwrites the first one's entity. Example: two
                        ' entries with IdBaja "B1" and folios 10 and 11 leave one row with folio
                        ' 11.
                        Dim mov As Baja = (From m In allBaja Where m.IdBaja = bajaModel.IdBaja Select m).SingleOrDefault
                        If mov Is Nothing Then
                            ' Only a new baja gets creation date and user; existing ones keep
                            ' theirs.
                            mov = New Baja With {.FechaCreacion = DateTimeFromWebApp(bajaModel.FechaCreacionTxt), .UsuarioCreacion = bajaModel.UsuarioCreacion}
                            _dbEntities.Baja.Add(mov)
                            allBaja.Add(mov)
                        End If
                        mov.IdBaja = bajaModel.IdBaja
                        mov.Fecha = DateTimeFromWebApp(bajaModel.FechaTxt)
                        mov.Folio = bajaModel.Folio
                        mov.IdSucursal = bajaModel.IdSucursal
                        mov.IdStatus = bajaModel.IdStatus
                        mov.Sync = True
                        mov.FechaSync = Now
                        ' Committing right after each header means a later failure leaves earlier
                        ' headers and lines stored.
                        _dbEntities.SaveChanges()


                        ' Lines are filtered from the payload by IdBaja, and a second server query
                        ' loads those already stored, so each header costs one extra query.
                        Dim allBajaProducto = (From i In allItems.AllBajaProducto Where i.IdBaja = bajaModel.IdBaja Select i).ToList

                        Dim allIdBajaProducto As List(Of String) = (From t In allBajaProducto Select t.IdBajaProducto).Distinct.ToList
                        Dim allBajasProductoServer = (From a In _dbEntities.BajaProducto Where allIdBajaProducto.Contains(a.IdBajaProducto) Select a).ToList

                        For Each bajaProductoModel In allBajaProducto

                            Dim bajaP As BajaProducto = (From m In allBajasProductoServer Where m.IdBajaProducto = bajaProductoModel.IdBajaProducto Select m).SingleOrDefault
                            If bajaP Is Nothing Then
                                bajaP = New BajaProducto
                                _dbEntities.BajaProducto.Add(bajaP)
                                allBajasProductoServer.Add(bajaP)
                            End If
                            bajaP.IdBajaProducto = bajaProductoModel.IdBajaProducto
                            ' IdBaja comes from the header entity, whose id was just set from the
                            ' payload.
                            bajaP.IdBaja = mov.IdBaja

                            bajaP.IdProducto = bajaProductoModel.IdProducto
                            bajaP.CodigoProducto = bajaProductoModel.CodigoProducto
                            bajaP.CantidadExistencias = bajaProductoModel.CantidadExistencias
                            bajaP.CantidadBaja = bajaProductoModel.CantidadBaja
                            bajaP.IdTipoBaja = bajaProductoModel.IdTipoBaja
                            bajaP.Sync = True
                            bajaP.FechaSync = Now
                            _dbEntities.SaveChanges()

                        Next
                    Next

                    'Log
                    Dim log As LogSync = (From l As LogSync In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "SendBaja").FirstOrDefault
                    ' One LogSync row per branch and "SendBaja" is reused; only its date changes
                    ' after the first call.
                    If log Is Nothing Then
                        log = New LogSync
                        _dbEntities.LogSync.Add(log)
                    End If
                    log.IdSucursal = idSucursal
                    log.Fecha = MexicoTime(Now)
                    log.Item = "SendBaja"
                    _dbEntities.SaveChanges()
                    'fin LOg

                    Dim sucursal As Sucursal = (From s As Sucursal In _dbEntities.Sucursal Where s.IdSucursal = idSucursal).Single
                    ' The branch lookup above throws if idSucursal is unknown. By then the bajas
                    ' are already committed, and the request ends in the catch block.
                    Dim mylog As New Log With {
                        .Equipo = ValidateToken(token, False, "").IP,
                        .IP = HttpContext.Current.Request.UserHostAddress,
                        .Fecha = MexicoTime(Now),
                        .Usuario = ValidateToken(token, False, "").Usuario,
                        .TipoItem1 = "Sync",
                        .Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre,
                        .Detalle = "SYNC: BAJAS"}
                    _dbEntities.Log.Add(mylog)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, message)
                Catch ex As Exception
                    ' Errors also return 202, with LogError's result as the body instead of "OK".
                    Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, "-")
            End If
        End Function

    End Class

End Namespace
