' Two token-checked GET endpoints for branch synchronisation. getWebAPI records, in a single
' LogSync row per branch, the time that branch last called it. getVersion returns every row of the
' Version table. Both rebuild the request path for error bodies, check the token with the caller's
' IP address, and answer 401 before touching data when the check fails.
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.CFDI

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        <HttpGet>
        <Route("sync/getWebAPI/{idSucursal}/{token}")>
        Public Function getWebAPI(<FromUriAttribute()> idSucursal As String, <FromUriAttribute()> token As String) As System.Net.Http.HttpResponseMessage

            ' The route template is filled with the actual values and used only in the
            ' Unauthorized error body.
            Dim url As String = "sync/getWebAPI/{idSucursal}/{token}"
            url = url.Replace("{idSucursal}", idSucursal).Replace("{token}", token)
            Dim client_ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validacion = GlobalFunctions.ValidateToken(token, True, client_ipAddress)
            If Not validacion.Valido Then
                Return Request.CreateResponse(System.Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(System.Net.HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' Taking the first matching row keys the log on branch plus the fixed item
            ' "GetDBWebAPI", so repeat calls overwrite one timestamp instead of adding rows.
            Dim logSync = (From l In _dbEntities.LogSync
                    Where l.IdSucursal = idSucursal AndAlso l.Item = "GetDBWebAPI"
                    Select l).FirstOrDefault
            If logSync Is Nothing Then
                ' A new entity is added to the context so SaveChanges inserts it; a found row is
                ' already tracked and is updated in place.
                logSync = New LogSync
                _dbEntities.LogSync.Add(logSync)
            End If
            logSync.IdSucursal = idSucursal
            ' The stored time is the current server time passed through MexicoTime.
            logSync.Fecha = GlobalFunctions.MexicoTime(Now)
            logSync.Item = "GetDBWebAPI"
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(Of Boolean)(System.Net.HttpStatusCode.OK, True)

        End Function


        <HttpGet>
        <Route("sync/getVersion/{fechaTxt}/{token}")> _
        Public Function getVersion(<FromUriAttribute()> fechaTxt As String, <FromUriAttribute()> token As String) As System.Net.Http.HttpResponseMessage


            Dim url As String = "sync/getVersion/{fechaTxt}/{token}"
            url = url.Replace("{fechaTxt}", fechaTxt).Replace("{token}", token)
            Dim client_ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validacion = GlobalFunctions.ValidateToken(token, True, client_ipAddress)
            If Not validacion.Valido Then
                Return Request.CreateResponse(System.Net.HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(System.Net.HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            Dim fechaSolicitud = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value

            Dim allCatalogosSyncModel As New AllCatalogosSyncModel
            ' Each Version row is projected into a VersionSyncModel, with the entity's Version1
            ' column mapped to Version; the query runs on ToList.
            allCatalogosSyncModel.AllVersion = (From c In _dbEntities.Version
                                         Select New VersionSyncModel With {.Id = c.Id, .Version = c.Version1, .VersionDB = c.VersionDB, _
                                                            .VersionWebAPI = c.VersionWebAPI, .VersionWebApp = c.VersionWebApp, .VersionWinApp = c.VersionWinApp}).ToList()

            ' Only AllVersion is filled on the returned model.
            Return Request.CreateResponse(Of AllCatalogosSyncModel)(System.Net.HttpStatusCode.OK, allCatalogosSyncModel)

        End Function


    End Class
End Namespace
