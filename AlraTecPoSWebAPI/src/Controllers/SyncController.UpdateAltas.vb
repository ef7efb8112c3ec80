Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports AlraTec.PoS.WebAPI.Models


Namespace Controllers
Partial Public Class SyncController
    Inherits ApiController

    ''' <summary>
    ''' Upserts the altas a branch sends, with their product lines, marks each one as synced and
    ''' records the call in LogSync and Log. The route's idSucursal names the sending branch, while
    ''' each header keeps the IdSucursal from the payload.
    ''' </summary>
    <HttpPost, HttpOptions, Route("sync/updateAltas/{idSucursal}/{token}")>
    Public Function updateAltas(<FromBody()> allItems As AllAltaSyncModel, <FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage

        ' A missing body is answered with 202 and "-" before the token is even checked.
        If Not IsNothing(allItems) Then
            Dim route = "sync/updateAltas/" & idSucursal & "/" & token
            Dim host = HttpContext.Current.Request.UserHostAddress

            If GlobalFunctions.ValidateToken(token, True, host).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If

            Dim resp As String
            resp = "OK"
            Try
                Dim Ids = (From d In allItems.AllAlta
                           Select d.IdAlta).Distinct().ToList

                ' Existing headers are loaded in one query and matched in memory below.
                Dim altas = (From t In _dbEntities.Alta
                             Where Ids.Contains(t.IdAlta)
                             Select t).ToList

                For Each postedProd In allItems.AllAlta
                    ' New rows are also added to this local list. A payload that repeats an IdAlta
                    ' therefore updates the entity created for its first occurrence instead of
                    ' inserting it twice. SingleOrDefault would throw only if the list held two
                    ' rows with that id.
                    Dim altaDB = (From t In altas
                                Where t.IdAlta = postedProd.IdAlta).SingleOrDefault

                    If altaDB Is Nothing Then
                        altaDB = New Alta
                        ' Creation date and user are set only for new rows, so an existing alta
                        ' keeps its original values.
                        altaDB.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(postedProd.FechaCreacionTxt)
                        altaDB.UsuarioCreacion = postedProd.UsuarioCreacion

                        _dbEntities.Alta.Add(altaDB)
                        altas.Add(altaDB)
                    End If

                    altaDB.IdAlta = postedProd.IdAlta
                    altaDB.Fecha = GlobalFunctions.DateTimeFromWebApp(postedProd.FechaTxt)
                    altaDB.Folio = postedProd.Folio
                    altaDB.IdSucursal = postedProd.IdSucursal
                    altaDB.IdStatus = postedProd.IdStatus

                    altaDB.Sync = True
                    altaDB.FechaSync = Now()
                    ' SaveChanges runs per header and per line, so each one is committed on its
                    ' own; an exception part-way leaves everything before it saved.
                    _dbEntities.SaveChanges()

                    ' Lines are taken from the payload by their IdAlta, so a line whose IdAlta
                    ' matches no header in AllAlta is never stored.
                    Dim posDets = (From t In allItems.AllAltaProducto
                                   Where t.IdAlta = postedProd.IdAlta).ToList

                    Dim Ids2 = (From d In posDets
                                Select d.IdAltaProducto).Distinct().ToList

                    Dim Detalles = (From a In _dbEntities.AltaProducto
                                    Where Ids2.Contains(a.IdAltaProducto)
                                    Select a).ToList

                    For Each postedDet In posDets
                        Dim detalle = (From a In Detalles
                                       Where a.IdAltaProducto = postedDet.IdAltaProducto).SingleOrDefault

                        If detalle Is Nothing Then
                            detalle = New AltaProducto
                            _dbEntities.AltaProducto.Add(detalle)
                            Detalles.Add(detalle)
                        End If

                        detalle.IdAltaProducto = postedDet.IdAltaProducto
                        ' The line is tied to the header entity's id, which equals the posted one
                        ' assigned above.
                        detalle.IdAlta = altaDB.IdAlta
                        detalle.IdProducto = postedDet.IdProducto
                        detalle.CodigoProducto = postedDet.CodigoProducto
                        detalle.CantidadExistencias = postedDet.CantidadExistencias
                        detalle.CantidadAlta = postedDet.CantidadAlta
                        detalle.IdTipoAlta = postedDet.IdTipoAlta

                        detalle.Sync = True
                        detalle.FechaSync = Now()
                        _dbEntities.SaveChanges()
                    Next

                Next

                Dim log = (From l In _dbEntities.LogSync
                           Where l.IdSucursal = idSucursal And l.Item = "SendAlta").FirstOrDefault

                If log Is Nothing Then
                    log = New LogSync
                    _dbEntities.LogSync.Add(log)
                End If

                log.IdSucursal = idSucursal
                log.Fecha = GlobalFunctions.MexicoTime(Now)
                log.Item = "SendAlta"

                _dbEntities.SaveChanges()

                ' Single throws for an unknown branch. This happens after all data is saved, so
                ' the request still ends in the catch block.
                Dim sucursal = (From s In _dbEntities.Sucursal
                                Where s.IdSucursal = idSucursal).Single

                Dim EntidadLog As New ClassLibrary.Log
                ' Equipo takes the IP property of the token model, while IP takes the request's
                ' host address.
                EntidadLog.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                EntidadLog.IP = HttpContext.Current.Request.UserHostAddress
                EntidadLog.Fecha = GlobalFunctions.MexicoTime(Now)
                EntidadLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                EntidadLog.TipoItem1 = "Sync"
                EntidadLog.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                EntidadLog.Detalle = "SYNC: ALTAS"
                _dbEntities.Log.Add(EntidadLog)
                _dbEntities.SaveChanges()


                Return Request.CreateResponse(HttpStatusCode.Accepted, resp)
            Catch ex As Exception
                ' Failures are answered with 202 as well, carrying what LogError returns, so the
                ' caller must read the body to tell them from the "OK" reply.
                Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
            End Try
        Else
            Return Request.CreateResponse(HttpStatusCode.Accepted, "-")
        End If

    End Function

End Class
End Namespace
