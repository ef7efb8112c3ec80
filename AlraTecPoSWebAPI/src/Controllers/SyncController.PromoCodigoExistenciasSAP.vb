' Serves three GET endpoints that branches call to sync data: one returns used promotion codes
' from the PoS database, one reads per-warehouse item stock straight from the ERP database through
' raw SQL on a second connection, and one clears a branch's stored movement rows. Each method
' first builds its request path only to put it in the error body. It then validates the token
' against the caller's address and answers 401 before any database work. The first and third
' endpoints share the controller's _dbEntities context, while stock is read through a context the
' method creates and disposes itself.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Newtonsoft.Json

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        <HttpGet>
        <Route("sync/getAllPromoCodigo/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllPromoCodigo(<FromUri> ByVal idSucursal As String, <FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/getAllPromoCodigo/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim currentHost As String = HttpContext.Current.Request.UserHostAddress
            Dim checkToken = GlobalFunctions.ValidateToken(token, True, currentHost)
            If Not checkToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            Dim usuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
            ' Going back one day widens the window: a request for day 10 at 08:00 returns codes
            ' used from day 9 at 08:00 onward.
            fecha = fecha.AddDays(-1)
            ' The filter is only on FechaUso. The query stays deferred here, so it is translated
            ' to SQL together with the projection below.
            Dim query = _dbEntities.PromocionCodigo.Where(Function(c) (c.FechaUso >= fecha))
            ' The projection runs in the database, and ToList executes the query so that the
            ' response serializes a materialized list.
            Dim result = query.Select(Function(c) New PromocionCodigoSyncModel With {
                                        .IdPromocionCodigo = c.IdPromocionCodigo,
                                        .IdPromocion = c.IdPromocion,
                                        .Codigo = c.Codigo,
                                        .IdSucursal = c.IdSucursal,
                                        .Usado = c.Usado,
                                        .FechaUso = c.FechaUso,
                                        .UsuarioUso = c.UsuarioUso,
                                        .FechaCreacion = c.FechaCreacion,
                                        .UsuarioCreacion = c.UsuarioCreacion,
                                        .FechaEdicion = c.FechaEdicion,
                                        .UsuarioEdicion = c.UsuarioEdicion
                                    }).ToList()
            Return Request.CreateResponse(Of List(Of PromocionCodigoSyncModel))(HttpStatusCode.OK, result)
        End Function

        <Route("sync/getAllExistenciasSAP/{idSucursal}/{token}")>
        <HttpGet>
        Public Function getAllExistenciasSAP(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/getAllExistenciasSAP/" & idSucursal & "/" & token
            Dim currentHost As String = HttpContext.Current.Request.UserHostAddress
            Dim checkToken = GlobalFunctions.ValidateToken(token, True, currentHost)
            If Not checkToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            ' The aliases must match the ExistenciasSAPSyncModel property names because SqlQuery
            ' maps columns by name. The join adds each item's name. ISNULL turns missing stock or
            ' max into 0, and the cast to int truncates, so 3.7 on hand comes back as 3.
            Dim CommandText As String = "SELECT T0.ItemCode as CodigoProducto,
                                    T1.ItemName as Nombre,
                                    ISNULL(cast(T0.OnHand as int), 0) as Cantidad, 
                                    ISNULL(cast(t0.MaxStock as int), 0) as Max 
                                FROM OITW T0  
                                    INNER JOIN OITM T1 ON T0.ItemCode = T1.ItemCode 
                                WHERE t0.WhsCode = @IdSucursal
                                ORDER BY T0.ItemCode"

            ' The branch id travels as a parameter rather than being concatenated into the SQL
            ' text.
            Dim listParameters As New Generic.List(Of SqlClient.SqlParameter)
            With listParameters
                .Add(New System.Data.SqlClient.SqlParameter("@IdSucursal", idSucursal))
            End With

            Dim _dbSAP As AlraTecPoSEntities
            ' This is a separate context on the "AlraTecSAPCnx" connection, so the query runs
            ' against the ERP database rather than the PoS one.
            _dbSAP = New AlraTecPoSEntities("AlraTecSAPCnx")
            Dim result As List(Of ExistenciasSAPSyncModel)
            ' ToList must finish inside Try because SqlQuery is deferred. Enumerating after the
            ' Finally has disposed the context would fail.
            Try
                result = _dbSAP.Database.SqlQuery(Of ExistenciasSAPSyncModel)(CommandText, listParameters.ToArray()).ToList()
            Finally
                ' Disposal runs even when the query throws, so the extra connection is released on
                ' every path.
                _dbSAP.Dispose()
            End Try

            Return Request.CreateResponse(Of List(Of ExistenciasSAPSyncModel))(HttpStatusCode.OK, result)
        End Function


        <Route("sync/SyncAllExistencias/{idSucursal}/{token}")>
        <HttpGet>
        Public Function SyncAllExistencias(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim url As String = "sync/SyncAllExistencias/" & idSucursal & "/" & token
            Dim currentHost As String = HttpContext.Current.Request.UserHostAddress
            Dim checkToken = GlobalFunctions.ValidateToken(token, True, currentHost)
            If Not checkToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If


            ' Only the constant table name is concatenated. The branch id stays a parameter.
            Dim CommandText As String = "DELETE FROM " & "sucursalMovimiento" & " WHERE idSucursal = @idSucursal;"

            ' If the id were Nothing, DBNull is sent instead, and "= NULL" matches no rows, so
            ' nothing is deleted.
            _dbEntities.Database.ExecuteSqlCommand(CommandText, New System.Data.SqlClient.SqlParameter("@idSucursal", If(CObj(idSucursal), DBNull.Value)))

            ' The row count from ExecuteSqlCommand is ignored, so "OK" is returned whether zero or
            ' many rows were removed.
            Return Request.CreateResponse(HttpStatusCode.OK, "OK")
        End Function

    End Class
End Namespace
