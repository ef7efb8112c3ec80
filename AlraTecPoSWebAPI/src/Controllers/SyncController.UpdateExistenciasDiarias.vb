Imports Microsoft.AspNet.Identity.Owin
Imports System
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.Entity
Imports AlraTec.PoS.ClassLibrary.Extensions
Imports AlraTec.PoS.ClassLibrary
Imports System.Web
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The branch's stock snapshot for one date is replaced. Stored Existencia rows for the
        ''' branch and date are deleted, and one row is added per posted item, pairing the branch's
        ''' count with the server's count for the same product. A bad token gets 401, and every
        ''' other outcome gets 202 with a text body.
        ''' </summary>
        <HttpPost()>
        <HttpOptions()>
        <Route("sync/updateExistenciasDiarias/{idSucursal}/{token}")>
        Public Function updateExistenciasDiarias(<FromBody()> allItems As List(Of ProductoExistenciaSaveModel), <FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            ' A null or empty list skips all work and gets the "No trae datos" reply.
            If Not allItems Is Nothing AndAlso allItems.Count > 0 Then
                Dim ur As String = "sync/updateExistenciasDiarias/" & idSucursal & "/" & token
                Dim ipUsuario As String = System.Web.HttpContext.Current.Request.UserHostAddress
                Dim responseToken As TokenModel = ValidateToken(token, True, ipUsuario)

                If Not responseToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, ur, "El token es inválido"))
                End If

                Dim rsp As String = "OK"
                Try
                    ' The date comes from the first item only, and every row is stored under it.
                    ' This line converts with DateTimeFromWebAPI, not DateTimeFromWebApp as the
                    ' other endpoints do.
                    Dim fechaExistencias As DateTime = DateTimeFromWebAPI(allItems(0).FechaTxt)
                    ' A separate context and transaction cover the delete and the inserts. The log
                    ' written later goes through _dbEntities, outside this transaction.
                    Using dbEntities As New AlraTecPoSEntities
                    Using tran = dbEntities.Database.BeginTransaction()

                    ' REMOVER LAS EXISTENCIAS DE LA FECHA
                    Dim ex = (From e In dbEntities.Existencia
                              Where e.IdSucursal = idSucursal And e.Fecha = fechaExistencias
                              Select e).ToList
                    dbEntities.Existencia.RemoveRange(ex)

                    ' The delete is saved before the inserts but inside the transaction, so
                    ' resending the same date replaces that day's rows instead of adding to them.
                    dbEntities.SaveChanges()

                    ' LEER Y GUARDAR TODAS LAS EXISTENCIAS
                    Dim exController As ExistenciasController = New ExistenciasController
                    ' The server's own stock for the same branch and date is read once and
                    ' searched in memory for each item.
                    Dim listaEx As List(Of ProductoExistenciaModel) = exController.getExistenciasDia(idSucursal, 0, "", fechaExistencias)

                    For Each item As ProductoExistenciaSaveModel In allItems
                        ' ExistenciasServidor sums CantidadExistencias over the server rows with
                        ' the same IdProducto. DefaultIfEmpty makes a product with no server rows
                        ' count as 0. For example, rows of 3 and 4 for product 12 give 7.
                        ' IdSucursal comes from each item, not from the route.
                        Dim existencia As New Existencia With {
                            .IdSucursal = item.IdSucursal,
                            .Fecha = fechaExistencias,
                            .IdProducto = item.IdProducto,
                            .CodigoProducto = item.CodigoProducto,
                            .ExistenciasServidor = (From a In listaEx Where a.IdProducto = item.IdProducto Select a.CantidadExistencias).DefaultIfEmpty.Sum,
                            .ExistenciasSucursal = item.ExistenciasSucursal,
                            .FechaCreacion = MexicoTime(Now),
                            .UsuarioCreacion = "soporte"
                        }
                        ' Rows are only added here. They are written by the single SaveChanges
                        ' before the Commit.
                        dbEntities.Existencia.Add(existencia)
                    Next

                    ' GRABAR
                    dbEntities.SaveChanges()
                    ' If anything above throws, the Using blocks dispose the transaction without a
                    ' commit, so the previous day's rows stay as they were.
                    tran.Commit()
                    End Using
                    End Using

                    ' TERMINADO - log
                    Dim suc As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Single
                    ' The log is written after the commit. A failure here returns error text even
                    ' though the new snapshot is already stored.
                    Dim logEntry As New Log
                    logEntry.Equipo = ValidateToken(token, False, "").IP
                    logEntry.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                    logEntry.Fecha = MexicoTime(Now)
                    logEntry.Usuario = ValidateToken(token, False, "").Usuario
                    logEntry.TipoItem1 = "Sync"
                    logEntry.Item1 = "Sucursal: " & suc.IdSucursal & " - " & suc.Nombre
                    logEntry.TipoItem2 = "Sync"
                    ' Item2 records the snapshot date as formatted by FechaMayusculasMinusculas.
                    logEntry.Item2 = "Fecha: " & FechaMayusculasMinusculas(fechaExistencias)
                    logEntry.Detalle = "SYNC: EXISTENCIAS DIARIAS"
                    _dbEntities.Log.Add(logEntry)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(HttpStatusCode.Accepted, rsp)

                Catch ex As Exception
                    Dim msg As String = ex.Message
                    If ex.InnerException IsNot Nothing Then msg &= " >> " & ex.InnerException.Message
                    If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then msg &= " >> " & ex.InnerException.InnerException.Message
                    ' The exception message and up to two inner messages are returned with 202, so
                    ' callers must read the body.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, msg)
                End Try
            End If

            ' This reply covers both a null body and an empty list.
            Return Request.CreateResponse(HttpStatusCode.Accepted, "No trae datos")
        End Function

        ''' <summary>
        ''' Redemption data is copied from the branch onto promo codes that already exist on the
        ''' server. Ids the server does not have are ignored, and no transaction is used, so each
        ''' saved promo stays saved if a later one fails.
        ''' </summary>
        <HttpPost()>
        <HttpOptions()>
        <Route("sync/updatePromoCodigo/{idSucursal}/{token}")>
        Public Function updatePromoCodigo(<FromBody()> allItems As List(Of PromocionCodigoSyncModel2), <FromUri()> idSucursal As String, <FromUri()> token As String) As HttpResponseMessage
            ' Only a null body is rejected. An empty list still updates LogSync and writes the log
            ' entry.
            If Not allItems Is Nothing Then
                Dim rt As String = "sync/updatePromoCodigo/" & idSucursal & "/" & token
                Dim ipUsuario As String = System.Web.HttpContext.Current.Request.UserHostAddress
                Dim responseToken As TokenModel = ValidateToken(token, True, ipUsuario)

                If Not responseToken.Valido Then
                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, rt, "El token es inválido"))
                End If

                Dim rsp As String = "OK"
                Try
                    Dim ids As List(Of Integer) = allItems.Select(Function(tp) tp.IdPromocionCodigo).Distinct.ToList
                    ' All targeted promos are loaded in one query, and each posted item is matched
                    ' against this list in memory.
                    Dim promos As List(Of PromocionCodigo) = _dbEntities.PromocionCodigo.Where(Function(t) ids.Contains(t.IdPromocionCodigo)).Select(Function(t) t).ToList
                    For Each itp As PromocionCodigoSyncModel2 In allItems
                        ' If the payload repeats an id, the same entity is updated twice and the
                        ' last item wins.
                        Dim searchPromo = (From a As PromocionCodigo In promos Where a.IdPromocionCodigo = itp.IdPromocionCodigo Select a).SingleOrDefault
                        If searchPromo IsNot Nothing Then
                            searchPromo.IdSucursal = itp.IdSucursal
                            searchPromo.Usado = itp.Usado
                            searchPromo.FechaUso = DateTimeFromWebApp(itp.FechaUsoTxt)
                            searchPromo.UsuarioUso = itp.UsuarioUso
                            searchPromo.FechaEdicion = DateTimeFromWebApp(itp.FechaEdicionTxt)
                            searchPromo.UsuarioEdicion = itp.UsuarioEdicion
                            ' Each promo is saved on its own.
                            _dbEntities.SaveChanges()
                        End If
                    Next

                    ' Each branch has one LogSync row with Item "SendPromoCodigo". If several
                    ' exist, the first one is updated.
                    Dim loSync As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "SendPromoCodigo").FirstOrDefault
                    If loSync Is Nothing Then
                        loSync = New LogSync
                        _dbEntities.LogSync.Add(loSync)
                    End If
                    loSync.IdSucursal = idSucursal
                    loSync.Fecha = MexicoTime(Now)
                    loSync.Item = "SendPromoCodigo"
                    _dbEntities.SaveChanges()

                    ' Single throws for an unknown branch. Promo updates already saved stay
                    ' stored, and the error text is returned.
                    Dim suc As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Single
                    Dim logEntry = New Log With {
                       .Equipo = ValidateToken(token, False, "").IP,
                       .IP = System.Web.HttpContext.Current.Request.UserHostAddress,
                       .Fecha = MexicoTime(Now),
                       .Usuario = ValidateToken(token, False, "").Usuario,
                       .TipoItem1 = "Sync",
                       .Item1 = "Sucursal: " & suc.IdSucursal & " - " & suc.Nombre,
                       .Detalle = "SYNC: Promo Codigo"
                    }
                    _dbEntities.Log.Add(logEntry)
                    _dbEntities.SaveChanges()

                    Return Request.CreateResponse(HttpStatusCode.Accepted, rsp)
                Catch ex As Exception
                    ' Errors come back as 202 with the text from LogError.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "allItems is Nothing")
            End If
        End Function

    End Class
End Namespace
