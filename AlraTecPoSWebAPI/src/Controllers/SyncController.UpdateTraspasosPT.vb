Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity.SqlServer
Imports System.Web
Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Linq
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Records a branch's reception of PT transfers (traspasos PT) and their product lines, for
        ''' a POST to this route. After the token is checked against the caller's IP, each batch is
        ''' loaded with one query by its distinct ids and only rows already in the database are
        ''' updated; unknown ids are skipped. The header batch, the product-line batch, the branch's
        ''' sync marker and the audit log entry are saved one after another, each with its own
        ''' SaveChanges. Any exception becomes an Accepted response carrying the LogError result,
        ''' and a missing body gets Accepted with "-".
        ''' </summary>
        <System.Web.Http.Route("sync/updateTraspasosPT/{idSucursal}/{token}")>
        <System.Web.Http.HttpPost>
        <System.Web.Http.HttpOptions>
        Function updateTraspasosPT(<FromBody()> ByVal allItems As AllTraspasoPTSyncModel2, <FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            If allItems IsNot Nothing Then
                Dim url As String = "sync/updateTraspasosPT/" + idSucursal + "/" + token
                Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
                ' The boolean argument and the IP change how ValidateToken is called here; later
                ' calls pass False and an empty IP only to read the token's details.
                Dim valido As Boolean = ValidateToken(token, True, ip).Valido
                If Not valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
                End If
                ' Stays "OK" on success; the failure path returns LogError's result instead, also
                ' with status Accepted.
                Dim res As String = "OK"
                Try
                    ' Distinct keeps a repeated id in the payload from repeating in the Contains
                    ' list that becomes the IN filter. A null AllTraspasoPT throws here and falls
                    ' to the Catch.
                    Dim idsTraspasoPT As List(Of Integer) = allItems.AllTraspasoPT.Select(Function(t) t.IdTraspasoPT).Distinct().ToList()
                    Dim ExistingTraspasoPTItems As List(Of TraspasoPT) = _dbEntities.TraspasoPT.Where(Function(p) idsTraspasoPT.Contains(p.IdTraspasoPT)).Select(Function(p) p).ToList()
                    For Each element As TraspasoPTSyncModel2 In allItems.AllTraspasoPT
                        ' SingleOrDefault throws if two loaded rows share the id, and yields
                        ' Nothing for an id not found in the database.
                        Dim item As TraspasoPT = ExistingTraspasoPTItems.Where(Function(tt) tt.IdTraspasoPT = element.IdTraspasoPT).Select(Function(tt) tt).SingleOrDefault()
                        If item IsNot Nothing Then
                            ' Marks the transfer as received; the branch's reception date arrives
                            ' as text and is parsed by DateTimeFromWebApp.
                            item.IdStatus = "REC"
                            item.FechaRecepcion = DateTimeFromWebApp(element.FechaRecepcionTxt)
                            item.UsuarioRecepcion = element.UsuarioRecepcion
                            item.Sync = True
                            item.FechaSync = Now()
                        End If
                    Next
                    ' Headers are committed before the product lines are handled, so a later
                    ' failure leaves these updates saved.
                    _dbEntities.SaveChanges()

                    Dim idsTraspasoPTProducto As List(Of Integer) = allItems.AllTraspasoPTProducto.Select(Function(t) t.IdTraspasoPTProducto).Distinct().ToList()
                    Dim ExistingTraspasoPTProductoItems As List(Of TraspasoPTProducto) = _dbEntities.TraspasoPTProducto.Where(Function(p) idsTraspasoPTProducto.Contains(p.IdTraspasoPTProducto)).Select(Function(p) p).ToList()
                    For Each element As TraspasoPTProductoSyncModel2 In allItems.AllTraspasoPTProducto
                        Dim item As TraspasoPTProducto = ExistingTraspasoPTProductoItems.Where(Function(tt) tt.IdTraspasoPTProducto = element.IdTraspasoPTProducto).Select(Function(tt) tt).SingleOrDefault()
                        If item IsNot Nothing Then
                            ' Product lines take the received quantity and the branch-reception
                            ' flag from the branch as sent.
                            item.RecepcionEnSucursal = element.RecepcionEnSucursal
                            item.CantidadRecibida = element.CantidadRecibida
                            item.FechaRecepcion = DateTimeFromWebApp(element.FechaRecepcionTxt)
                            item.UsuarioRecepcion = element.UsuarioRecepcion
                            item.Sync = True
                            item.FechaSync = Now()
                        End If
                    Next
                    _dbEntities.SaveChanges()

                    ' Upsert of one marker row per branch for item "SendTraspasoPT": it is created
                    ' on first sync, otherwise only its date moves forward.
                    Dim logSync As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "SendTraspasoPT").Select(Function(l) l).FirstOrDefault()
                    If logSync Is Nothing Then
                        logSync = New LogSync
                        _dbEntities.LogSync.Add(logSync)
                    End If
                    logSync.IdSucursal = idSucursal
                    logSync.Fecha = MexicoTime(Now())
                    logSync.Item = "SendTraspasoPT"
                    _dbEntities.SaveChanges()

                    ' Single throws when no branch matches idSucursal; by then the transfer
                    ' updates and the marker are already saved.
                    Dim suc As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single

                    Dim log As New Log
                    ' Equipo takes the IP stored with the token, while the IP field below takes
                    ' the address of the current request.
                    log.Equipo = ValidateToken(token, False, "").IP
                    log.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                    log.Fecha = MexicoTime(Now())
                    log.Usuario = ValidateToken(token, False, "").Usuario
                    log.TipoItem1 = "Sync"
                    log.Item1 = "Sucursal: " + suc.IdSucursal + " - " + suc.Nombre
                    log.Detalle = "SYNC: TRASPASOS PT"
                    _dbEntities.Log.Add(log)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(HttpStatusCode.Accepted, res)
                Catch ex As Exception
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "-")
            End If
        End Function

    End Class
End Namespace
