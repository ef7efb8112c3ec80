' Serves two inventory-sync endpoints for a branch and holds private helpers that read values from
' a preloaded list of LogSync rows. Each helper picks the single row for a branch, split on
' whether DBLocalVersion is set: rows without it feed GetItem, GetItemAsDate and GetDatoFromVenta,
' and rows with it feed GetDatoFromLogin. getAllExistencias returns a branch's Existencia rows for
' one date, and sincronizarSucursal sets Sync to Nothing on the SucursalMovimiento rows a client
' lists. Both endpoints check the URL token against the caller's IP before touching data, and both
' use the shared _dbEntities context.
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Linq
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.FuncionesComunes.v14
Imports Flurl
Imports Flurl.Http
Imports Flurl.Http.Content
Imports System.Net.Mail
Imports AlraTec.PoS.ClassLibrary
Imports Newtonsoft
Imports Newtonsoft.Json
Imports SKIA.PrintTicket.ConvertibleNumber

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        Private Function GetItem(idSucursal As String, item As String, allSync As List(Of LogSync)) As String
            ' SingleOrDefault throws InvalidOperationException when the list holds more than one
            ' row for the branch with DBLocalVersion unset, so callers must pass at most one such
            ' row per branch.
            Dim fecha As Date? = (From s In allSync
                           Where s.IdSucursal = idSucursal AndAlso s.DBLocalVersion Is Nothing
                           Select f = s.Fecha).SingleOrDefault

            ' A date before 2021 is shown as "-" just like a missing one, so a row stamped in 2020
            ' yields "-" rather than a formatted date.
            If Not fecha Is Nothing AndAlso Convert.ToDateTime(fecha).Year >= 2021 Then
                Return GlobalFunctions.FechaHoraMayusculasMinusculas(fecha)
            Else
                Return "-"
            End If

        End Function

        ''' <summary>
        ''' Uses the same lookup as GetItem but returns the raw value, with no year cutoff and no
        ''' formatting.
        ''' </summary>
        Private Function GetItemAsDate(idSucursal As String, item As String, allSync As List(Of LogSync)) As Date?
            Return (From s In allSync
                           Where s.IdSucursal = idSucursal AndAlso s.DBLocalVersion Is Nothing
                           Select f = s.Fecha).SingleOrDefault

        End Function

        ''' <summary>
        ''' item is matched case-sensitively against the property names below, and an unknown name
        ''' or a missing row yields "-". Unlike GetDatoFromLogin, these cases return the property as
        ''' stored, so a field left Nothing comes back as Nothing rather than "-".
        ''' </summary>
        Private Function GetDatoFromVenta(idSucursal As String, item As String, allSync As List(Of LogSync)) As String
            Dim sync = (From s In allSync
                           Where s.IdSucursal = idSucursal AndAlso s.DBLocalVersion Is Nothing).SingleOrDefault

            If sync Is Nothing Then
                Return "-"
            End If

            Select Case item
                Case "AppVersion"
                    Return sync.AppVersion
                Case "WebAPIServerURL"
                    Return sync.WebAPIServerURL
                Case "WebAPIServerVersion"
                    Return sync.WebAPIServerVersion
                Case "DBServer"
                    Return sync.DBServer
                Case "DBServerVersion"
                    Return sync.DBServerVersion
                Case "WebAPILocalURL"
                    Return sync.WebAPILocalURL
                Case "WebAPILocalVersion"
                    Return sync.WebAPILocalVersion
                Case "DBLocal"
                    Return sync.DBLocal
                Case "DBLocalVersion"
                    Return sync.DBLocalVersion
                Case "DeviceUUID"
                    Return sync.DeviceUUID
                Case "DeviceManufacturer"
                    Return sync.DeviceManufacturer
                Case "DeviceModel"
                    Return sync.DeviceModel
                Case "DeviceOS"
                    Return sync.DeviceOS
                Case "DeviceOSVersion"
                    Return sync.DeviceOSVersion
                Case "DevicePlatform"
                    Return sync.DevicePlatform
                Case "DeviceIPAddressPublic"
                    Return sync.DeviceIPAddressPublic
                Case "DeviceScreenResolution"
                    Return sync.DeviceScreenResolution
                Case "DeviceLat"
                    ' The coordinates go through GlobalFunctions.DBNullIfNothingOrEmpty before
                    ' ToString instead of being returned directly like the text fields.
                    Return GlobalFunctions.DBNullIfNothingOrEmpty(sync.DeviceLat).ToString()
                Case "DeviceLng"
                    Return GlobalFunctions.DBNullIfNothingOrEmpty(sync.DeviceLng).ToString()
                Case "BrowserName"
                    Return sync.BrowserName
                Case "BrowserVersion"
                    Return sync.BrowserVersion
                Case Else
                    Return "-"
            End Select

        End Function

        ''' <summary>
        ''' Reads the branch's other row, the one whose DBLocalVersion is set, so it never sees the
        ''' row GetDatoFromVenta uses. Each field falls back to "-" when Nothing.
        ''' </summary>
        Private Function GetDatoFromLogin(idSucursal As String, item As String, allSync As List(Of LogSync)) As String
            Dim sync = (From s In allSync
                           Where s.IdSucursal = idSucursal AndAlso s.DBLocalVersion IsNot Nothing).SingleOrDefault

            If sync Is Nothing Then
                Return "-"
            End If

            Select Case item
                Case "AppVersion"
                    Return If(sync.AppVersion Is Nothing, "-", sync.AppVersion)
                Case "WebAPILocalVersion"
                    Return If(sync.WebAPILocalVersion Is Nothing, "-", sync.WebAPILocalVersion)
                Case "WinAppLocalVersion"
                    Return If(sync.WinAppLocalVersion Is Nothing, "-", sync.WinAppLocalVersion)
                Case "DBLocalVersion"
                    ' The Where filter already requires DBLocalVersion to be set, so the "-"
                    ' fallback here cannot be reached.
                    Return If(sync.DBLocalVersion Is Nothing, "-", sync.DBLocalVersion)
                Case Else
                    Return "-"
            End Select
        End Function

        <HttpGet>
        <Route("sync/getAllExistencias/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllExistencias(<FromUri()> ByVal idSucursal As String, <FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            ' The route text, including the token, is echoed back in the error body on failure.
            Dim _message As String = "sync/getAllExistencias/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The token is checked against the caller's IP, and a failure returns 401 before any
            ' database read.
            Dim tokenResult = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not tokenResult.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, _message, "El token es inválido"))
            End If


            Dim fecha As Date

            ' "-" in the URL stands for today's date, and any other text is parsed by
            ' GlobalFunctions.DateFromWebApp.
            If fechaTxt = "-" Then
                fecha = Today
            Else
                fecha = GlobalFunctions.DateFromWebApp(fechaTxt)
            End If

            ' Rows are filtered on exact equality with the chosen date. Sorting by code length and
            ' then by text puts numeric codes in natural order, so "9" comes before "10" and "10"
            ' before "100". The returned Fecha is the row's FechaCreacion, not the filter date.
            Dim all As List(Of ProductoExistenciaSaveModel) =
                (From e In _dbEntities.Existencia
                          Where e.IdSucursal = idSucursal And e.Fecha = fecha
                          Order By e.CodigoProducto.Length, e.CodigoProducto
                          Select New ProductoExistenciaSaveModel With
                          {
                            .IdSucursal = e.IdSucursal,
                            .Fecha = e.FechaCreacion,
                            .CodigoProducto = e.CodigoProducto,
                            .ProductoTxt = e.CodigoProducto & " - " & e.Producto.Nombre,
                            .ExistenciasServidor = e.ExistenciasServidor,
                            .ExistenciasSucursal = e.ExistenciasSucursal
                          }).ToList

            ' Formatting runs after ToList because GlobalFunctions.FechaHoraMayusculasMinusculas
            ' cannot be translated into the LINQ to Entities query.
            For Each i In all
                i.FechaTxt = GlobalFunctions.FechaHoraMayusculasMinusculas(i.Fecha)
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, all)
        End Function


        <HttpPost>
        <Route("sync/sincronizar/sucursal/{UUID}/{token}")>
        Public Function sincronizarSucursal(<FromBody()> itemDiferencia As SyncExistenciasDiferenciaModel2, <FromUri()> ByVal UUID As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim _message As String = "sincronizar/sucursal/" & UUID & "/" & token

            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenResult = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not tokenResult.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, _message, "El token es inválido"))
            End If

            ' An invalid body is answered with 405, not 400.
            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, _message, "El modelo envíado al WebAPI es inválido"))
            End If

            ' Single throws when the branch has no movement with that id or has more than one. An
            ' empty AllProductos list changes nothing and still returns True.
            For Each i In itemDiferencia.AllProductos
                With (From s In _dbEntities.SucursalMovimiento
                            Where s.IdSucursal = itemDiferencia.IdSucursal And s.IdSucursalMovimiento = i.IdSucursalMovimiento
                            Select s).Single
                    .Sync = Nothing
                End With

                ' Changes are saved once per item, so when a later item throws, the movements
                ' already handled stay cleared.
                _dbEntities.SaveChanges()
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function


    End Class
End Namespace
