Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting

Namespace Controllers

    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Receives a batch of branch transfers and their product lines from a branch and upserts
        ''' them into the database after validating the token. Each transfer header is matched by id
        ''' against rows preloaded in one query, or created if absent, then overwritten from the
        ''' payload and saved. Its product lines are then upserted the same way. A cancelled
        ''' transfer also zeroes its linked branch movements. Afterwards the "TraspasosSUC" sync row
        ''' is stamped, the branch's LogSync entry is upserted and a Log record is added, all
        ''' through the shared _dbEntities context.
        ''' </summary>
        <HttpPost> <HttpOptions>
        <Route("sync/updateTraspasosSucursal/{idSucursal}/{token}")>
        Public Function updateTraspasosSucursal(<FromBody()> ByVal allItems As AllTraspasoSucursalSyncModel,
                                        <FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            ' A null body skips token validation entirely and answers 202 with "-".
            If Not allItems Is Nothing Then
                ' MethodName is used only in the error payload for an invalid token.
                Dim MethodName As String = Request.Method.ToString() + " sync/updateTraspasosSucursal/" + idSucursal + "/" + token
                Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
                ' The first validation passes True and the caller IP. Later calls pass False and
                ' an empty IP only to read Usuario or IP from the token.
                Dim tokenResponse = GlobalFunctions.ValidateToken(token, True, userIP)
                If Not tokenResponse.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, MethodName, "El token es inválido"))
                End If
                ' response is never reassigned, so success always returns "OK".
                Dim response As String = "OK"
                Try

                    ' Distinct keeps repeated ids in the payload from repeating in the Contains
                    ' list used by the single preload query.
                    Dim AllTSIds As List(Of String) = allItems.AllTraspasoSucursal.Select(Function(s) s.IdTraspasoSucursal).Distinct.ToList
                    Dim allTS = (From t In _dbEntities.TraspasoSucursal
                                Where AllTSIds.Contains(t.IdTraspasoSucursal)
                                Select t).ToList

                    For Each itm In allItems.AllTraspasoSucursal
                        ' SingleOrDefault throws if two loaded rows share an id, which sends
                        ' control to the Catch block.
                        Dim tsItem = (From t In allTS
                                     Where t.IdTraspasoSucursal = itm.IdTraspasoSucursal
                                     Select t).SingleOrDefault

                        ' Only new rows get the creation date and user; existing rows keep their
                        ' original creation values.
                        If tsItem Is Nothing Then
                            tsItem = New TraspasoSucursal()
                            tsItem.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(itm.FechaCreacionTxt)
                            tsItem.UsuarioCreacion = itm.UsuarioCreacion
                            _dbEntities.TraspasoSucursal.Add(tsItem)
                        End If

                        ' Every other field is overwritten from the payload whether the row is new
                        ' or existing. For example, a blank FechaRecepcionTxt is still passed
                        ' through DateTimeFromWebApp.
                        tsItem.IdTraspasoSucursal = itm.IdTraspasoSucursal
                        tsItem.Folio = itm.Folio
                        tsItem.FechaTraspaso = GlobalFunctions.DateTimeFromWebApp(itm.FechaTraspasoTxt)
                        tsItem.IdConcesion = itm.IdConcesion
                        tsItem.IdAlmacenOrigen = itm.IdAlmacenOrigen
                        tsItem.IdAlmacenDestino = itm.IdAlmacenDestino
                        tsItem.IdSucursalOrigen = itm.IdSucursalOrigen
                        tsItem.IdSucursalDestino = itm.IdSucursalDestino
                        tsItem.IdStatus = itm.IdStatus
                        tsItem.FechaRecepcion = GlobalFunctions.DateTimeFromWebApp(itm.FechaRecepcionTxt)
                        tsItem.UsuarioRecepcion = itm.UsuarioRecepcion

                        ' Both sync markers are reset to Nothing on every write coming from a
                        ' branch.
                        tsItem.Sync = Nothing
                        tsItem.FechaSync = Nothing
                        ' Each header is saved before its products are processed. An exception
                        ' later in the batch therefore leaves earlier headers and products already
                        ' committed.
                        _dbEntities.SaveChanges()


                        'carga lista de id de productos recibidos
                        Dim ItemsProdDTos = (From d In allItems.AllTraspasoSucursalProducto
                                             Where d.IdTraspasoSucursal = itm.IdTraspasoSucursal
                                             Select d).ToList

                        ' Product lines are linked to a header only through matching
                        ' IdTraspasoSucursal. A product whose header id is not in
                        ' AllTraspasoSucursal is never processed.
                        Dim AllItProdIds As List(Of String) = ItemsProdDTos.Select(Function(s) s.IdTraspasoSucursalProducto).Distinct.ToList
                        'carga productos existentes
                        Dim AllProds = (From p In _dbEntities.TraspasoSucursalProducto
                                       Where AllItProdIds.Contains(p.IdTraspasoSucursalProducto)
                                       Select p).ToList


                        'recorre los productos del traspaso
                        For Each itProd In ItemsProdDTos
                            Dim ItemProd = (From p In AllProds
                                            Where p.IdTraspasoSucursalProducto = itProd.IdTraspasoSucursalProducto
                                            Select p).SingleOrDefault

                            If ItemProd Is Nothing Then
                                ItemProd = New TraspasoSucursalProducto
                                _dbEntities.TraspasoSucursalProducto.Add(ItemProd)
                            End If

                            ItemProd.IdTraspasoSucursalProducto = itProd.IdTraspasoSucursalProducto
                            ' The parent id comes from the header being processed, not from the
                            ' product DTO.
                            ItemProd.IdTraspasoSucursal = itm.IdTraspasoSucursal
                            ItemProd.IdProducto = itProd.IdProducto
                            ItemProd.CodigoProducto = itProd.CodigoProducto
                            ItemProd.CantidadTraspaso = itProd.CantidadTraspaso
                            ItemProd.RecepcionEnSucursal = itProd.RecepcionEnSucursal
                            ItemProd.CantidadRecibida = itProd.CantidadRecibida
                            ItemProd.FechaRecepcion = GlobalFunctions.DateTimeFromWebApp(itProd.FechaRecepcionTxt)
                            ItemProd.UsuarioRecepcion = itProd.UsuarioRecepcion

                            ItemProd.Sync = Nothing
                            ItemProd.FechaSync = Nothing
                            _dbEntities.SaveChanges()
                        Next

                        ' For status "CAN", the movement rows tied to the transfer are kept but
                        ' their Cantidad is set to 0. Edit and sync dates come from
                        ' MexicoTime(Now).
                        If itm.IdStatus = "CAN" Then
                            Dim Movs = (From mov In _dbEntities.SucursalMovimiento
                                       Where mov.IdTraspasoSucursal = itm.IdTraspasoSucursal).ToList
                            For Each m In Movs
                                m.Cantidad = 0
                                m.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                                m.FechaSync = GlobalFunctions.MexicoTime(Now)
                                ' The token is validated again for each movement just to read the
                                ' user name.
                                m.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                            Next
                            ' One save covers all the zeroed movements of this transfer.
                            _dbEntities.SaveChanges()


                        End If
                    Next


                    ' Single throws if no "TraspasosSUC" row exists. In that case the request
                    ' fails after all transfer changes have already been saved.
                    Dim sync = (From a In _dbEntities.Sync
                           Where a.IdSync = "TraspasosSUC").Single
                    sync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                    sync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario

                    _dbEntities.SaveChanges()

                    ' There is one LogSync row per branch and item "SendTraspasoSuc". It is
                    ' created on first use and its date is refreshed afterwards.
                    Dim l = (From a In _dbEntities.LogSync
                           Where a.IdSucursal = idSucursal And a.Item = "SendTraspasoSuc").FirstOrDefault()
                    If l Is Nothing Then
                        l = New LogSync
                        _dbEntities.LogSync.Add(l)
                    End If
                    l.IdSucursal = idSucursal
                    l.Fecha = GlobalFunctions.MexicoTime(Now)
                    l.Item = "SendTraspasoSuc"
                    _dbEntities.SaveChanges()

                    ' Single requires idSucursal to exist in Sucursal; otherwise the request ends
                    ' in the Catch block with the log entry not written.
                    Dim suc = (From s In _dbEntities.Sucursal
                          Where s.IdSucursal = idSucursal).Single
                    Dim lg As New Log
                    ' Equipo takes the IP value read from the token, while IP takes the address of
                    ' the current request.
                    lg.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                    lg.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                    lg.Fecha = GlobalFunctions.MexicoTime(Now)
                    lg.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    lg.TipoItem1 = "Sync"
                    lg.Item1 = "Sucursal: " & suc.IdSucursal & " - " & suc.Nombre
                    lg.Detalle = "SYNC: TRASPASOS SUCURSAL"
                    _dbEntities.Log.Add(lg)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(HttpStatusCode.Accepted, response)

                Catch ex As Exception
                    ' Exceptions also answer 202, with whatever LogError returns as the body.
                    ' Callers must therefore inspect the body rather than the status code.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "-")

            End If

        End Function

    End Class
End Namespace
