Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

#Region "Traspaso CV"

    ''' <summary>
    ''' Marks stock transfers as received at the branch. The headers and product rows in the payload
    ''' update matching central rows, which must already exist; nothing is inserted. Afterwards the
    ''' branch's LogSync marker and a Log entry are written.
    ''' </summary>
    <System.Web.Http.HttpPost>
    <System.Web.Http.HttpOptions>
    <System.Web.Http.Route("sync/updateTraspasosCV/{idSucursal}/{token}")>
    Public Function updateTraspasosCV(<FromBody()> ByVal allItems As AllTraspasoCVSyncModel2, <FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        If allItems IsNot Nothing Then
            Dim requestUrl As String = "sync/updateTraspasosCV/" & idSucursal & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If ValidateToken(token, True, ip).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, requestUrl, "El token es inválido"))

            Else
                Dim resultado As String = "OK"

                Try
                    ' The ids are collected first so each table is loaded in one query, with
                    ' Contains sent as an IN list, instead of one query per item. Distinct keeps
                    ' repeated ids out of that list.
                    Dim idsTraspasoCV = allItems.AllTraspasoCV.Select(Function(t) t.IdTraspasoCV).Distinct.ToList
                    Dim itemsTraspasoCV = (From x In _dbEntities.TraspasoCV Where idsTraspasoCV.Contains(x.IdTraspasoCV)).ToList
                    For Each tc In allItems.AllTraspasoCV
                        ' The match runs against the loaded list in memory. A payload id with no
                        ' central row is skipped without error.
                        Dim tItem = (From t In itemsTraspasoCV Where t.IdTraspasoCV = tc.IdTraspasoCV).Select(Function(i) i).SingleOrDefault

                        If tItem IsNot Nothing Then
                            ' Every matched header is set to "REC", whatever status it had before.
                            tItem.IdStatus = "REC"
                            tItem.FechaRecepcion = DateTimeFromWebApp(tc.FechaRecepcionTxt)
                            tItem.UsuarioRecepcion = tc.UsuarioRecepcion
                            tItem.Sync = True
                            tItem.FechaSync = Now
                        End If


                    Next
                    ' A single SaveChanges commits all headers together, before any product row is
                    ' touched.
                    _dbEntities.SaveChanges()

                    ' Product rows follow the same pattern: one bulk load by id, then in-memory
                    ' matching.
                    Dim idsTraspasoCVProducto = allItems.AllTraspasoCVProducto.Select(Function(t) t.IdTraspasoCVProducto).Distinct.ToList
                    Dim itemsTraspasoCVProducto = (From x In _dbEntities.TraspasoCVProducto Where idsTraspasoCVProducto.Contains(x.IdTraspasoCVProducto)).ToList
                    For Each tcp In allItems.AllTraspasoCVProducto
                        Dim tcpItem = (From t In itemsTraspasoCVProducto Where t.IdTraspasoCVProducto = tcp.IdTraspasoCVProducto).Select(Function(i) i).SingleOrDefault

                        If tcpItem IsNot Nothing Then
                            ' Only the reception fields change; the quantities originally sent
                            ' stay as stored.
                            tcpItem.RecepcionEnSucursal = tcp.RecepcionEnSucursal
                            tcpItem.CantidadRecibida = tcp.CantidadRecibida
                            tcpItem.FechaRecepcion = DateTimeFromWebApp(tcp.FechaRecepcionTxt)
                            tcpItem.UsuarioRecepcion = tcp.UsuarioRecepcion
                            tcpItem.Sync = True
                            tcpItem.FechaSync = Now
                        End If

                    Next
                    _dbEntities.SaveChanges()

                    ' One LogSync marker per branch for "SendTraspasoCV", created on the first
                    ' sync and stamped with MexicoTime.
                    Dim pSend As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "SendTraspasoCV").FirstOrDefault
                    If pSend Is Nothing Then
                        pSend = New LogSync
                        _dbEntities.LogSync.Add(pSend)
                    End If
                    pSend.IdSucursal = idSucursal
                    pSend.Fecha = MexicoTime(Now)
                    pSend.Item = "SendTraspasoCV"
                    _dbEntities.SaveChanges()

                    'LOG
                    Dim s As Sucursal = _dbEntities.Sucursal.Where(Function(r) r.IdSucursal = idSucursal).Single
                    ' The branch lookup runs after the transfer data is saved. If no branch
                    ' matches, Single throws into the Catch, but the transfers are already
                    ' committed.
                    Dim p As New Log
                    p.Equipo = ValidateToken(token, False, "").IP
                    p.IP = HttpContext.Current.Request.UserHostAddress
                    p.Fecha = MexicoTime(Now)
                    p.Usuario = ValidateToken(token, False, "").Usuario
                    p.TipoItem1 = "Sync"
                    p.Item1 = "Sucursal: " & s.IdSucursal & " - " & s.Nombre
                    p.Detalle = "SYNC: TRASPASOS CV"
                    _dbEntities.Log.Add(p)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(HttpStatusCode.Accepted, resultado)
                Catch ex As Exception
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))

                End Try

            End If

        End If

        ' Reached only when allItems is Nothing, because every path inside that block returns.
        Return Request.CreateResponse(HttpStatusCode.Accepted, "-")

    End Function

#End Region

End Class
End Namespace
