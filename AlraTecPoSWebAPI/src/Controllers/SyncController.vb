' Serves the branch synchronization endpoints of the Web API. Each action first checks the URL
' token against the caller's IP through ValidateToken and answers 401 with a CreateError body when
' the check fails. syncLog stores the versions and the sales, invoice, stock and points totals
' that a branch reports in a LogSync row. The script, WinApp and WebApp actions each stamp their
' own LogSync row with the MexicoTime of the request. getAllSyncItems and getUpdate read the Sync
' catalog so a branch can tell which items changed after a given date, and every action shares the
' one entity context held in _dbEntities.
Option Infer On
Imports Microsoft.AspNet.Identity

Imports Newtonsoft.Json
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http
Imports System.Net.Http
Imports System.Net
Imports System.Linq
Imports System.Web.Configuration
Imports System.IO
Imports SKIA.FuncionesComunes.v14

Imports Flurl.Http
Imports System.Web

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        ''' <summary>
        ''' Single entity context shared by every action of this controller instance; each upsert
        ''' adds or edits rows on it and commits them with one SaveChanges call.
        ''' </summary>
        Private _dbEntities As New AlraTecPoSEntities

        <HttpPost>
        <Route("sync/log/{token}")>
        Public Function syncLog(<FromBody> ByVal syncData As SyncModel3, <FromUri> ByVal token As String) As HttpResponseMessage
            ' Route text, token included, used only to label the error body when validation fails.
            Dim req = "sync/syncLog/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' The caller's address goes to ValidateToken together with the token; only the Valido
            ' flag of the result is read here.
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If
            ' One SyncLog row per branch per day: a row dated today or later is reused and
            ' overwritten, so repeated calls on the same day keep only the last report. The filter
            ' compares with today's date in MexicoTime, the same clock that Fecha is written from.
            Dim hoyMexico As Date = MexicoTime(Now).Date
            Dim ls = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = syncData.IdSucursal And l.Item = "SyncLog" And l.Fecha >= hoyMexico).Select(Function(l) l).FirstOrDefault
            If ls Is Nothing Then
                ls = New LogSync
                _dbEntities.LogSync.Add(ls)
            End If
            ' Every field is overwritten from the request body on both a new and a reused row, so
            ' a total the client does not send replaces the earlier value with the model's
            ' default.
            ls.IdSucursal = syncData.IdSucursal
            ls.Fecha = MexicoTime(Now)
            ls.Item = "SyncLog"
            ls.WinAppLocalVersion = syncData.WinAppVer
            ls.WebAPILocalVersion = syncData.WebAPIVer
            ls.AppVersion = syncData.WebAppVer
            ls.DBLocalVersion = syncData.DBVer
            ls.VentasTotal = syncData.VentasTotal
            ls.VentasPagoTotal = syncData.VentasPagoTotal
            ls.VentasProductoTotal = syncData.VentasProductoTotal
            ls.VentasPiezas = syncData.VentasPiezas
            ls.FacturasClienteCantidad = syncData.FacturasClienteCantidad
            ls.FacturasClienteTotal = syncData.FacturasClienteTotal
            ls.FacturasClienteVentasCantidad = syncData.FacturasClienteVentasCantidad
            ls.FacturasClienteVentasTotal = syncData.FacturasClienteVentasTotal
            ls.FacturasGlobalCantidad = syncData.FacturasGlobalCantidad
            ls.FacturasGlobalTotal = syncData.FacturasGlobalTotal
            ls.FacturasGlobalVentasCantidad = syncData.FacturasGlobalVentasCantidad
            ls.FacturasGlobalVentasTotal = syncData.FacturasGlobalVentasTotal
            ls.ExistenciasCantidad = syncData.ExistenciasCantidad
            ls.ExistenciasTotal = syncData.ExistenciasTotal
            ls.UsuariosWebCantidad = syncData.UsuariosWebCantidad
            ls.UsuariosWebPuntos = syncData.UsuariosWebPuntos
            ls.VentaPuntosCantidad = syncData.VentaPuntosCantidad
            ls.VentaPuntosAcumulados = syncData.VentaPuntosAcumulados
            ls.VentaPuntosCanjeados = syncData.VentaPuntosCanjeados
            ls.SyncTxt = syncData.SyncTxt
            ' One commit covers both the insert of a new row and the update of a reused one.
            _dbEntities.SaveChanges()
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        <HttpGet>
        <Route("sync/getAllSyncItems/{token}")>
        Public Function getAllSyncItems(<FromUri> ByVal token As String) As HttpResponseMessage
            Dim req = "sync/getAllSyncItems/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If

            ' Projects every Sync row to a SyncModel with no filter or ordering; an empty table
            ' yields an empty list, still answered with 200.
            Dim qRes = _dbEntities.Sync.Select(Function(s) New SyncModel With {.IdSync = s.IdSync, .Nombre = s.Nombre, .Orden = s.Orden, .FechaUpdate = s.FechaUpdate, .FechaEdicion = s.FechaEdicion, .UsuarioEdicion = s.UsuarioEdicion}).ToList

            Return Request.CreateResponse(HttpStatusCode.OK, qRes)

        End Function

        <HttpGet>
        <Route("sync/getUpdate/{idSync}/{fechaTxt}/{token}")>
        Public Function getUpdate(<FromUri> ByVal idSync As String, <FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim req = "sync/getUpdate/" + idSync + "/" + fechaTxt + "/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If

            ' SingleOrDefault takes the edit date of the one row whose IdSync matches and throws
            ' if more than one row matches; when the query gives Nothing, fechaEdicion has no
            ' value.
            Dim fechaEdicion As Date? = _dbEntities.Sync.Where(Function(a) a.IdSync = idSync).Select(Function(a) a.FechaEdicion).SingleOrDefault

            Dim res As Boolean
            ' res starts as False, so both an item without an edit date and one edited before the
            ' client's date answer False.
            If Not fechaEdicion.HasValue Then
                res = False
            Else
                ' fechaTxt is parsed by DateTimeFromWebApp. True means the item was edited at or
                ' after that moment: an edit at 2 p.m. against a client date of noon on the same
                ' day gives True, and an edit at 11 a.m. gives False.
                Dim fecha As Date = DateTimeFromWebApp(fechaTxt)
                If fechaEdicion >= fecha Then
                    res = True
                End If
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, res)

        End Function

        <HttpGet>
        <Route("sync/getDBScript/{idSucursal}/{token}")>
        Public Function getDBSCript(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim req = "sync/getDBSCript/" + idSucursal + "/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If
            ' Reads every .sql file in the site's SQLScripts folder and joins them into one text,
            ' in the order Directory.GetFiles returns them because no sort is applied; an empty
            ' folder returns an empty string.
            Dim sqlDirectory = HttpContext.Current.Server.MapPath("~/SQLScripts/")
            Dim lsScripts = Directory.GetFiles(sqlDirectory, "*.sql").ToList
            Dim strScript = ""
            For Each dbScript In lsScripts
                ' Each file is preceded by a dashed banner naming its full path, so the combined
                ' script shows where each part came from.
                strScript += vbCrLf + vbCrLf + "--------------------------------------------"
                strScript += vbCrLf + "----- " + dbScript + " -----"
                strScript += vbCrLf + "--------------------------------------------"
                strScript += vbCrLf + vbCrLf
                strScript += File.ReadAllText(dbScript)
            Next
            ' Unlike syncLog, this lookup has no date filter, so each branch keeps a single
            ' GetDBScript row holding the time of its latest download.
            Dim ls = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetDBScript").Select(Function(l) l).FirstOrDefault
            If ls Is Nothing Then
                ls = New LogSync
                _dbEntities.LogSync.Add(ls)
            End If
            ls.IdSucursal = idSucursal
            ls.Fecha = MexicoTime(Now)
            ls.Item = "GetDBScript"
            _dbEntities.SaveChanges()
            Return Request.CreateResponse(HttpStatusCode.OK, strScript)

        End Function

        <HttpGet>
        <Route("sync/getWinApp/{idSucursal}/{token}")>
        Public Function getWinApp(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim req = "sync/getWinApp/" + idSucursal + "/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If
            ' Only records the request in LogSync under GetDBWinApp and answers True; no
            ' application content is returned.
            Dim ls = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetDBWinApp").Select(Function(l) l).FirstOrDefault
            If ls Is Nothing Then
                ls = New LogSync
                _dbEntities.LogSync.Add(ls)
            End If
            ls.IdSucursal = idSucursal
            ls.Fecha = MexicoTime(Now)
            ls.Item = "GetDBWinApp"
            _dbEntities.SaveChanges()
            Return Request.CreateResponse(HttpStatusCode.OK, True)

        End Function

        <HttpGet>
        <Route("sync/getWebApp/{idSucursal}/{token}")>
        Public Function getWebApp(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim req = "sync/getWebApp/" + idSucursal + "/" + token
            Dim userIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim validToken = ValidateToken(token, True, userIP)
            If Not validToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
            End If
            ' Same single-row upsert as getWinApp, keyed by the GetDBWebApp item, so each branch
            ' keeps one row with its latest request time.
            Dim ls = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetDBWebApp").Select(Function(l) l).FirstOrDefault
            If ls Is Nothing Then
                ls = New LogSync
                _dbEntities.LogSync.Add(ls)
            End If
            ls.IdSucursal = idSucursal
            ls.Fecha = MexicoTime(Now)
            ls.Item = "GetDBWebApp"
            _dbEntities.SaveChanges()
            Return Request.CreateResponse(HttpStatusCode.OK, True)

        End Function


    End Class

End Namespace
