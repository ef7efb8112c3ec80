Imports System.Data.Entity
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    ''' <summary>
    ''' Web API controller whose routes return diagnostic data about the server, its database, the
    ''' calling client and registered devices. Most answers are wrapped in a SoporteModel whose
    ''' Texto carries the value as text.
    ''' </summary>
    Public Class SoporteController
        Inherits ApiController

        ''' <summary>
        ''' Database context created once per controller instance in the constructor and shared by
        ''' Soporte and getAllServerInfo. Device builds its own context instead.
        ''' </summary>
        Private ReadOnly _dbEntities As ClassLibrary.AlraTecPoSEntities
        Public Sub New()
            _dbEntities = New ClassLibrary.AlraTecPoSEntities
        End Sub

        ''' <summary>
        ''' Chooses a single diagnostic value by the lowercased tipo, so "DBVer" and "dbver" behave
        ''' the same. Some values have two spellings, such as "ver" and "version". A tipo matching
        ''' no case returns a SoporteModel whose Texto was never assigned.
        ''' </summary>
        <HttpGet>
        <Route("soporte/{tipo}")>
        Public Function Soporte(<FromUri> tipo As String) As SoporteModel

            Dim info As New SoporteModel
            Select Case tipo.ToLower
                Case "cnx"
                    ' Password entries are stripped by QuitarCredenciales before the connection
                    ' string is sent back to the caller.
                    info.Texto = QuitarCredenciales(_dbEntities.Database.Connection.ConnectionString)
                Case "ver", "version"
                    info.Texto = "v1.1.6." & GlobalFunctions.VersionAssembly()
                Case "dbserver"
                    info.Texto = _dbEntities.Database.Connection.Database & "@" & _dbEntities.Database.Connection.DataSource
                Case "dbver"
                    ' FirstOrDefault yields Nothing when the Version table has no rows, instead of
                    ' throwing.
                    info.Texto = (From p In _dbEntities.Version Select p.VersionDB).FirstOrDefault
                Case "webappver", "appver"
                    info.Texto = (From p In _dbEntities.Version Select p.VersionWebApp).FirstOrDefault
                Case "dblogupdate"
                    Try
                        ' First throws on an empty Log table. The Catch turns that, or any other
                        ' failure in the query or the formatting, into "-".
                        info.Texto = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas((From p In _dbEntities.Log Order By p.Fecha Descending Select p.Fecha).First)
                    Catch ex As Exception
                        info.Texto = "-"
                    End Try
                Case "test", "dbtest"
                    ' The Integer count is converted implicitly when assigned to the text
                    ' property, so 12 users become "12".
                    info.Texto = (From p In _dbEntities.Usuario Select p.IdUsuario).Count
                Case "time"
                    info.Texto = Now().ToString("dd/MMM/yyyy HH:mm:ss")
                Case "mexicotime"
                    info.Texto = GlobalFunctions.MexicoTime(Now).ToString("dd/MMM/yyyy HH:mm:ss")
                Case "ipclient"
                    info.Texto = GetClientIp()
                Case "ipserver"
                    info.Texto = Request.RequestUri.Host
                Case "whoami"
                    info.Texto = GlobalFunctions.WhoAmI()
                Case "saptest"
                    info.Texto = SAPTest()
                Case "sapcnx"
                    info.Texto = "SAP Cnx Deshabilitado"
                Case "browser"
                    ' Edge is recognised by the substring "edg" in the capabilities text, in any
                    ' case, rather than by the browser name the framework reports.
                    If HttpContext.Current.Request.Browser.Capabilities("").ToString.ToLower.Contains("edg") Then
                        info.Texto = "Edge"
                    Else
                        info.Texto = HttpContext.Current.Request.Browser.Browser
                    End If
                Case "browserver"
                    If HttpContext.Current.Request.Browser.Capabilities("").ToString.ToLower.Contains("edg") Then
                        ' For Edge, the version is taken as the segment after the last "/". For
                        ' example, "Mozilla/5.0 ... Edg/120.0" splits into three parts, and index
                        ' n - 1 = 2 gives "120.0".
                        Dim n As Int32 = HttpContext.Current.Request.Browser.Capabilities("").ToString.Split("/").Count
                        info.Texto = HttpContext.Current.Request.Browser.Capabilities("").ToString.Split("/")(n - 1)
                    Else
                        info.Texto = HttpContext.Current.Request.Browser.Version
                    End If
                Case "sucursalactiva"
                    ' The active branch row is joined to Sucursal to produce "Id - Nombre", for
                    ' example 3 and "Centro" give "3 - Centro". The result is Nothing if there is
                    ' no active branch.
                    info.Texto = (From sa In _dbEntities.SucursalActiva Join suc In _dbEntities.Sucursal On sa.IdSucursal Equals suc.IdSucursal Select suc.IdSucursal & " - " & suc.Nombre).FirstOrDefault
                Case "tiposervidor"
                    ' ServidorCentral is tested first, so when both settings are true the answer
                    ' is "ServidorGeneral".
                    If My.Settings.ServidorCentral Then
                        info.Texto = "ServidorGeneral"
                    ElseIf My.Settings.ServidorSucursal Then
                        info.Texto = "ServidorSucursal"
                    Else
                        info.Texto = "NotSet"
                    End If
                Case "servidorgeneral"
                    ' The Boolean setting is converted implicitly, so Texto is "True" or "False".
                    info.Texto = My.Settings.ServidorCentral
                Case "servidorsucursal"
                    info.Texto = My.Settings.ServidorSucursal
                Case "webcnx"
                    ' A second context is created with the "AlraTecWebCnx" connection name, so
                    ' this case and "webdbtest" inspect that database rather than the default one.
                    Dim dbEntitiesWebCnx As New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx")
                    info.Texto = QuitarCredenciales(dbEntitiesWebCnx.Database.Connection.ConnectionString)
                Case "webdbtest"
                    Dim dbEntitiesWeb As New ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx")
                    info.Texto = (From p In dbEntitiesWeb.Producto Select p.IdProducto).Count.ToString
            End Select

            Return info
        End Function

        ''' <summary>
        ''' Gathers into one DeviceInfoModel the values that Soporte returns case by case, using the
        ''' same queries and the same "-" fallback for the log date.
        ''' </summary>
        <HttpGet>
        <Route("soporte/getAllServerInfo")>
        Public Function getAllServerInfo() As DeviceInfoModel

            Dim info As New DeviceInfoModel

            info.WebAppServerVersion = (From p In _dbEntities.Version Select p.VersionWebApp).FirstOrDefault
            info.WebAPIServerVersion = "v1.1.6." & GlobalFunctions.VersionAssembly()
            info.WebAPIServerType = GlobalFunctions.WhoAmI()
            info.ServidorSucursal = My.Settings.ServidorSucursal
            info.ServidorCentral = My.Settings.ServidorCentral
            info.DBServer = _dbEntities.Database.Connection.Database & "@" & _dbEntities.Database.Connection.DataSource
            info.DBServerVersion = (From p In _dbEntities.Version Select p.VersionDB).FirstOrDefault
            Try
                info.DBServerLogUpdate = GlobalFunctions.FechaHoraSegundosMayusculasMinusculas((From p In _dbEntities.Log Order By p.Fecha Descending Select p.Fecha).First)

            Catch ex As Exception
                info.DBServerLogUpdate = "-"
            End Try

            info.DeviceIPAddressPublic = GetClientIp()

            ' BrowserVersion is filled only for non-Edge browsers. For Edge it keeps the model's
            ' default.
            If HttpContext.Current.Request.Browser.Capabilities("").ToString.ToLower.Contains("edg") Then
                info.BrowserName = "Edge"
            Else
                info.BrowserName = HttpContext.Current.Request.Browser.Browser
                info.BrowserVersion = HttpContext.Current.Request.Browser.Version
            End If

            ' Two separate queries are used. The id comes from the first SucursalActiva row
            ' without a join, while the name needs a matching Sucursal row, so the name can be
            ' Nothing even when an id is present.
            info.IdSucursalActiva = (From sa In _dbEntities.SucursalActiva Select sa.IdSucursal).FirstOrDefault
            info.SucursalActivaTxt = (From sa In _dbEntities.SucursalActiva Join suc In _dbEntities.Sucursal On sa.IdSucursal Equals suc.IdSucursal Select suc.Nombre).FirstOrDefault
            Return info
        End Function

        <HttpGet>
        <Route("soporte/validateToken/{token}")>
        Public Function ValidateToken(<FromUri> token As String) As TokenModel
            Return GlobalFunctions.ValidateToken(token, False, "")
        End Function


        ''' <summary>
        ''' Returns the NumeroDispositivo stored for a UUID. An unknown UUID is registered first
        ''' with the next free number.
        ''' </summary>
        <HttpGet>
        <Route("soporte/device/{UUID}")>
        Public Function Device(<FromUri> UUID As String) As SoporteModel
            Dim dbEntities As New ClassLibrary.AlraTecPoSEntities()
            ' SingleOrDefault throws if more than one Dispositivo row shares the UUID.
            Dim disp As ClassLibrary.Dispositivo = (From d In dbEntities.Dispositivo Where d.UUID = UUID Select d).SingleOrDefault
            If disp Is Nothing Then
                ' Reading the current maximum and inserting the new row happen inside one
                ' Serializable transaction. The Commit after SaveChanges makes the new number
                ' permanent.
                Using transaccion = dbEntities.Database.BeginTransaction(System.Data.IsolationLevel.Serializable)
                disp = New ClassLibrary.Dispositivo
                ' DefaultIfEmpty lets Max run on an empty table, and the Nothing it returns
                ' becomes 0. The first device therefore gets 1, and with a current maximum of 7
                ' the new device gets 8.
                Dim maxNumeroDispositivo As Integer? = (From d In dbEntities.Dispositivo Select d.NumeroDispositivo).DefaultIfEmpty().Max()
                If maxNumeroDispositivo Is Nothing Then maxNumeroDispositivo = 0
                disp.UUID = UUID
                disp.NumeroDispositivo = maxNumeroDispositivo + 1
                dbEntities.Dispositivo.Add(disp)
                dbEntities.SaveChanges()
                transaccion.Commit()
                End Using
            End If
            ' The number, whether just assigned or already stored, is returned as text.
            Return New SoporteModel With {.Texto = CType(disp.NumeroDispositivo, String)}
        End Function

        <HttpGet>
        <Route("soporte/encrypt/{dato}")>
        Public Function encrypt(<FromUri> dato As String) As String
            Return SKIA.FuncionesComunes.v14.Crypto.Encrypt(dato)
        End Function

        ''' <summary>
        ''' Always reports "Unavailable". This is what the "saptest" case shows.
        ''' </summary>
        Private Function SAPTest() As String
            Return "Unavailable"
        End Function

        ''' <summary>
        ''' Parses the string with DbConnectionStringBuilder, whose key lookup ignores case, and
        ''' removes the "password" and "pwd" keys if present. The rebuilt string is returned, so
        ''' "Data Source=s;Pwd=p" keeps only the Data Source entry.
        ''' </summary>
        Private Shared Function QuitarCredenciales(cadena As String) As String
            Dim builder As New System.Data.Common.DbConnectionStringBuilder()
            builder.ConnectionString = cadena
            For Each clave As String In {"password", "pwd"}
                If builder.ContainsKey(clave) Then builder.Remove(clave)
            Next
            Return builder.ConnectionString
        End Function

        ''' <summary>
        ''' Tries three sources for the caller's address in order. First the ASP.NET context stored
        ''' in the request properties, then the WCF remote endpoint property, then
        ''' HttpContext.Current. It returns Nothing when none is available.
        ''' </summary>
        Public Function GetClientIp() As String
            If Request IsNot Nothing AndAlso Request.Properties.ContainsKey("MS_HttpContext") Then
                Return CType(Request.Properties("MS_HttpContext"), System.Web.HttpContextWrapper).Request.UserHostAddress
            ElseIf Request IsNot Nothing AndAlso Request.Properties.ContainsKey(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name) Then
                Return CType(Request.Properties(System.ServiceModel.Channels.RemoteEndpointMessageProperty.Name), System.ServiceModel.Channels.RemoteEndpointMessageProperty).Address
            ElseIf System.Web.HttpContext.Current IsNot Nothing Then
                Return System.Web.HttpContext.Current.Request.UserHostAddress
            Else
                Return Nothing
            End If
        End Function

    End Class
End Namespace
