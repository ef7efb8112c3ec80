Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports MITETIX.FuncionesComunes.v14


Namespace Controllers

    ''' <summary>
    ''' Web API controller for the loyalty program's customer accounts and point movements; every
    ''' action checks the route token before touching data and reads or writes through the shared
    ''' _dbEntities context.
    ''' </summary>
    Public Class FidelidadController

        Inherits ApiController

        ''' <summary>
        ''' Single entity context created with the controller and used by every action here,
        ''' including the re-read in getUsuarioWeb2 after a save.
        ''' </summary>
        Private _dbEntities As New AlraTecPoSEntities


#Region "Usuario Web"

        ' ENDPOINT: GET -> Consulta General de clientes de Premios Fidelidad de la pantalla de CRM
        <HttpGet()>
        <Route("fidelidad/getAllUsuarios/{texto}/{token}")>
        Public Function getAllUsuarios(<FromUri> ByVal texto As String, <FromUri> ByVal token As String) As HttpResponseMessage

            ' Any exception from token validation, the query or the formatting loop is turned into
            ' a 202 Accepted response carrying only the exception message, not the list.
            Try

                ' methodName is only used as the origin text inside the error body built by
                ' CreateError.
                Dim methodName As String = "fidelidad/getAllUsuarios/" & texto & "/" & token
                Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
                ' The token is validated with True and the caller's host address; on failure the
                ' action returns 401 before any database access.
                Dim validacionToken = ValidateToken(token, True, ipAddress)

                If (validacionToken.Valido = False) Then

                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))

                End If

                Dim lista As List(Of UsuarioWebModel)

                ' A lone dash stands for an empty search term, since the route needs a segment
                ' there; it returns an empty list without querying.
                If texto = "-" Then

                    lista = New List(Of UsuarioWebModel)
                    Return Request.CreateResponse(HttpStatusCode.OK, lista)

                End If

                ' texto2 strips phone punctuation so a formatted number such as "(555) 123-4567"
                ' matches the stored digits "5551234567"; the other fields are matched against the
                ' raw text. Input made only of these characters, for example "( )", leaves texto2
                ' empty, and Contains("") then matches every row whose phone is not null.
                Dim texto2 As String = texto.Replace("(", "").Replace(")", "").Replace("-", "").Replace(" ", "")

                ' Matches folio, name and email case-insensitively by lowercasing both sides, and
                ' phone by the stripped text; results are ordered by IdUsuario. The projection
                ' sets Password to Nothing, so listed users carry no password.
                lista = (From u In _dbEntities.UsuarioWeb
                         Where u.Folio.ToLower.Contains(texto.ToLower) Or
                               u.Telefono.Contains(texto2) Or
                               u.Nombre.ToLower.Contains(texto.ToLower) Or
                               u.Email.ToLower.Contains(texto.ToLower)
                         Order By u.IdUsuario
                         Select New UsuarioWebModel With {
                             .IdUsuario = u.IdUsuario,
                             .Usuario = u.Usuario,
                             .Folio = u.Folio,
                             .Nombre = u.Nombre,
                             .Email = u.Email,
                             .Telefono = u.Telefono,
                             .Domicilio = u.Domicilio,
                             .Password = Nothing,
                             .FechaCreacion = u.FechaCreacion,
                             .FechaEdicion = u.FechaEdicion,
                             .IdStatus = u.IdStatus,
                             .DeviceUUID = u.DeviceUUID,
                             .FechaNacimiento = u.FechaNacimiento,
                             .PuntosTotales = u.PuntosTotales,
                             .Colonia = u.Colonia,
                             .IdColonia = u.IdColonia,
                             .CodigoPostal = u.CodigoPostal,
                             .IdMunicipio = u.IdMunicipio,
                             .IdEstado = u.IdEstado,
                             .IdPais = u.IdPais,
                             .Sexo = u.Sexo,
                             .Avatar = u.Avatar,
                             .PrimerLogin = u.PrimerLogin,
                             .PlayerId = u.PlayerId,
                             .IdFacebook = u.IdFacebook
                         }).ToList()

                ' Runs after ToList, so the formatting helpers work on materialized objects rather
                ' than inside the database query.
                For Each u In lista

                    u.FechaNacimientoTxt = If(u.FechaNacimiento.HasValue, DateToWebApp(u.FechaNacimiento), Nothing)
                    u.FechaNacimientoTxt2 = FechaMayusculasMinusculas(u.FechaNacimiento)
                    ' Numbers of 10 or more characters become "(555)123-4567" from "5551234567",
                    ' with no space after the parenthesis and any characters past the tenth
                    ' dropped; shorter or null values are left as they are.
                    u.TelefonoTxt = If(u.Telefono IsNot Nothing AndAlso u.Telefono.Length >= 10, "(" & u.Telefono.Substring(0, 3) & ")" & u.Telefono.Substring(3, 3) & "-" & u.Telefono.Substring(6, 4), u.Telefono)

                Next

                Return Request.CreateResponse(HttpStatusCode.OK, lista)

            Catch ex As Exception

                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)

            End Try

        End Function

#End Region

#Region "Venta Puntos"

        ' ENDPOINT: GET -> Lista de Altas y Canjes de puntos para los Premios Fidelidad
        <HttpGet()>
        <Route("fidelidad/getAllVentaPuntos/{folio}/{token}")>
        Public Function getAllVentaPuntos(<FromUri> ByVal folio As String, <FromUri> ByVal token As String) As HttpResponseMessage

            ' This action has no Try block, so any query or formatting exception goes to the Web
            ' API pipeline instead of becoming a 202 response.
            Dim methodName As String = "fidelidad/getAllVentaPuntos/" & folio & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim validacionToken = ValidateToken(token, True, ipAddress)

            If (validacionToken.Valido = False) Then

                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))

            End If

            ' Rows for the folio are grouped by ticket, branch id and branch name, and each group
            ' becomes one movement. For example, two rows for the same ticket and branch with
            ' accrued 10 and 5 and redeemed 0 and 2 give one row with 15 accrued, 2 redeemed, the
            ' latest Fecha and the greatest Observaciones.
            Dim listaVPM As List(Of VentaPuntosModel) = (From vp In _dbEntities.VentaPuntos
                                                         Where vp.FolioUsuarioWeb = folio
                                                         Group vp By keys = New With {Key vp.Ticket, Key vp.IdSucursal, Key vp.Sucursal.Nombre} Into Group
                                                         Select New VentaPuntosModel With {.Ticket = keys.Ticket,
                                                                                           .IdSucursal = keys.IdSucursal,
                                                                                           .SucursalTxt = keys.Nombre,
                                                                                           .Fecha = Group.Max(Function(x) x.Fecha),
                                                                                           .PuntosAcumulados = Group.Sum(Function(x) x.PuntosAcumulados),
                                                                                           .PuntosCanjeados = Group.Sum(Function(x) x.PuntosCanjeados),
                                                                                           .Observaciones = Group.Max(Function(x) x.Observaciones)}
                                                         Distinct).ToList

            ' Sorting by date happens in memory before the balance loop, because the running
            ' balance depends on chronological order.
            listaVPM = (From vp In listaVPM
                        Order By vp.Fecha
                        Select vp).ToList

            ' Saldo is a running balance. Rows of (15 accrued, 2 redeemed) then (0, 5) yield
            ' balances 13 and then 8, so the last row holds the current total from these
            ' movements.
            Dim Saldo As Integer = 0
            For Each vp In listaVPM

                vp.FechaTxt = FechaHoraMayusculasMinusculas(vp.Fecha)
                Saldo = Saldo + vp.PuntosAcumulados - vp.PuntosCanjeados
                vp.Saldo = Saldo

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, listaVPM)

        End Function

#End Region

#Region "App de Clientes"

        ' ENDPOINT: GET -> Datos del usuario web desde la base de datos en Servidor para validar su sesión
        <HttpGet()>
        <Route("fidelidad/getUsuarioWeb/{folio}/{token}")>
        Public Function getUsuarioWeb(<FromUri> ByVal folio As String, <FromUri> ByVal token As String) As HttpResponseMessage

            ' As in getAllUsuarios, exceptions become a 202 response with the message text.
            Try

                Dim methodName As String = "fidelidad/getUsuarioWeb/" & folio & "/" & token
                Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
                Dim validacionToken = ValidateToken(token, True, ipAddress)

                If (validacionToken.Valido = False) Then

                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))

                End If

                ' A lookup that finds no user still returns 200; the client must check Ok on the
                ' returned model.
                Dim usuarioWeb = getUsuarioWeb2(folio)
                Return Request.CreateResponse(HttpStatusCode.OK, usuarioWeb)

            Catch ex As Exception

                Return Request.CreateResponse(HttpStatusCode.Accepted, ex.Message.ToString)

            End Try

        End Function

        ''' <summary>
        ''' Resolves one user from a value that may be a folio, a username or a phone number, and
        ''' returns a display-ready model with Ok set. The save endpoints also call it to build
        ''' their response.
        ''' </summary>
        Private Function getUsuarioWeb2(ByVal folio As String) As UsuarioWebModel

            ' Lowercasing and removing dashes lets "F-123" match a stored "f123" or "F-123" in
            ' either Folio or Usuario.
            Dim txt1 = folio.ToLower.Replace("-", "")
            ' Removing the letter f is meant for phone input; a plain number such as "5551234567"
            ' passes through unchanged and is compared with the stored phone.
            Dim txt2 = folio.Replace("f", "").Replace("F", "")

            ' Several rows can match different criteria, so rows whose folio matches exactly or
            ' after normalization sort first, then by IdUsuario, and FirstOrDefault takes the top
            ' one. Unlike getAllUsuarios, this projection copies Password.
            Dim usuarioWeb As UsuarioWebModel = (From u In _dbEntities.UsuarioWeb
                                                 Where (u.Folio.ToLower.Replace("-", "") = txt1 Or
                                                       u.Usuario.ToLower.Replace("-", "") = txt1 Or
                                                       u.Folio = folio Or
                                                       u.Telefono = txt2)
                                                 Order By If(u.Folio = folio Or u.Folio.ToLower.Replace("-", "") = txt1, 0, 1), u.IdUsuario
                                                 Select New UsuarioWebModel With {
                                                     .IdUsuario = u.IdUsuario,
                                                     .Usuario = u.Usuario,
                                                     .Folio = u.Folio,
                                                     .Nombre = u.Nombre,
                                                     .Email = u.Email,
                                                     .Telefono = u.Telefono,
                                                     .Domicilio = u.Domicilio,
                                                     .Password = u.Password,
                                                     .FechaCreacion = u.FechaCreacion,
                                                     .FechaEdicion = u.FechaEdicion,
                                                     .IdStatus = u.IdStatus,
                                                     .DeviceUUID = u.DeviceUUID,
                                                     .FechaNacimiento = u.FechaNacimiento,
                                                     .PuntosTotales = u.PuntosTotales,
                                                     .Colonia = u.Colonia,
                                                     .IdColonia = u.IdColonia,
                                                     .CodigoPostal = u.CodigoPostal,
                                                     .IdMunicipio = u.IdMunicipio,
                                                     .IdEstado = u.IdEstado,
                                                     .IdPais = u.IdPais,
                                                     .Sexo = u.Sexo,
                                                     .Avatar = u.Avatar,
                                                     .PrimerLogin = u.PrimerLogin,
                                                     .PlayerId = u.PlayerId,
                                                     .IdFacebook = u.IdFacebook}).FirstOrDefault()

            ' With no match, an empty model is returned with only Ok = False set.
            If usuarioWeb Is Nothing Then

                usuarioWeb = New UsuarioWebModel
                usuarioWeb.Ok = False

            Else

                ' Only found users get formatting: the name goes through MayusculaPrimerLetra and
                ' the birth date text uses DateTimeToWebApp, not the DateToWebApp used in the
                ' list.
                usuarioWeb.Nombre = Texto.MayusculaPrimerLetra(usuarioWeb.Nombre)
                usuarioWeb.FechaNacimientoTxt = If(usuarioWeb.FechaNacimiento.HasValue, DateTimeToWebApp(usuarioWeb.FechaNacimiento), Nothing)
                ' Appends the age from Age, for example "... (34 años)"; it is an empty string
                ' when there is no birth date.
                usuarioWeb.FechaNacimientoTxt2 = If(usuarioWeb.FechaNacimiento.HasValue, FechaMayusculasMinusculas(usuarioWeb.FechaNacimiento) & " (" & Age(usuarioWeb.FechaNacimiento) & " años)", String.Empty)
                ' Overwrites Telefono itself with "(555) 123-4567", with a space after the
                ' parenthesis; the save endpoints strip these characters again before storing.
                usuarioWeb.Telefono = If(usuarioWeb.Telefono IsNot Nothing AndAlso usuarioWeb.Telefono.Length >= 10, "(" & usuarioWeb.Telefono.Substring(0, 3) & ") " & usuarioWeb.Telefono.Substring(3, 3) & "-" & usuarioWeb.Telefono.Substring(6, 4), usuarioWeb.Telefono)
                usuarioWeb.Ok = True

            End If

            Return usuarioWeb

        End Function

        ' ENDPOINT: POST -> Guarda un registro en el servidor desde el alta en la App de clientes
        <HttpPost()>
        <HttpOptions()>
        <Route("fidelidad/guardarUsuarioWeb/servidor/{UUID}/{token}")>
        Public Function guardarUsuarioWebEnServidor(<FromBody()> ByVal usuarioWeb As UsuarioWebSaveModel, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage

            ' The token is checked with False and an empty string here, while the other endpoints
            ' pass True and the caller's address.
            Dim methodName As String = "fidelidad/guardarUsuarioWeb/servidor/" & UUID & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim validacionToken = ValidateToken(token, False, "")

            ' The token check runs before model validation, so a bad token gets 401 even when the
            ' body is also invalid; an invalid model gets 405 with an error body.
            If (validacionToken.Valido = False) Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))
            If (Not ModelState.IsValid) Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, methodName, "El modelo envíado al WebAPI es inválido"))

            ' A missing body is not an HTTP error: it returns 200 with Ok = False and a message in
            ' Msg.
            If (usuarioWeb IsNot Nothing) Then

                ' Users are matched by exact Folio; SingleOrDefault throws if more than one row
                ' shares the folio, and there is no Try here to catch it.
                Dim usuarioWebEntity As UsuarioWeb = (From a In _dbEntities.UsuarioWeb
                                                      Where a.Folio = usuarioWeb.Folio
                                                      Select a).SingleOrDefault

                ' A new record takes IdUsuario from the client and gets both timestamps from
                ' MexicoTime(Now). An existing record keeps its FechaCreacion and only gets a new
                ' FechaEdicion.
                If (usuarioWebEntity Is Nothing) Then

                    usuarioWebEntity = New UsuarioWeb
                    usuarioWebEntity.IdUsuario = usuarioWeb.IdUsuario
                    usuarioWebEntity.FechaCreacion = MexicoTime(Now)
                    usuarioWebEntity.FechaEdicion = MexicoTime(Now)
                    _dbEntities.UsuarioWeb.Add(usuarioWebEntity)

                Else

                    usuarioWebEntity.FechaEdicion = MexicoTime(Now)

                End If

                ' Email, Nombre and Telefono are dereferenced, so each must be non-null or the
                ' call throws. Usuario is always set to the lowercased email, and the name is
                ' stored in upper case.
                With usuarioWebEntity

                    .Usuario = usuarioWeb.Email.ToLower()
                    .Folio = usuarioWeb.Folio
                    .Nombre = usuarioWeb.Nombre.ToUpper()
                    .IdStatus = usuarioWeb.IdStatus
                    .Email = usuarioWeb.Email.ToLower()
                    .Password = usuarioWeb.Password
                    .Domicilio = usuarioWeb.Domicilio
                    .CodigoPostal = usuarioWeb.CodigoPostal
                    .IdColonia = usuarioWeb.IdColonia
                    .Colonia = usuarioWeb.Colonia
                    .IdMunicipio = usuarioWeb.IdMunicipio
                    .IdEstado = usuarioWeb.IdEstado
                    .IdPais = usuarioWeb.IdPais
                    ' Strips phone punctuation so "(555) 123-4567" is stored as "5551234567", the
                    ' digit form that the searches compare against.
                    .Telefono = usuarioWeb.Telefono.Replace("(", "").Replace(")", "").Replace("-", "").Replace(" ", "")
                    ' The birth date is only replaced when text is sent, so an existing date
                    ' survives an update that omits it.
                    If (usuarioWeb.FechaNacimientoTxt IsNot Nothing) Then
                        .FechaNacimiento = DateFromWebApp(usuarioWeb.FechaNacimientoTxt)
                    End If
                    .Sexo = usuarioWeb.Sexo
                    ' Points are never taken from the client: an existing total is kept and a new
                    ' record starts at 0.
                    .PuntosTotales = If(.PuntosTotales, 0)
                    .PrimerLogin = usuarioWeb.PrimerLogin
                    .PlayerId = usuarioWeb.PlayerId
                    .IdFacebook = usuarioWeb.IdFacebook
                    ' The device identifier comes from the route segment, not from the body.
                    .DeviceUUID = UUID

                End With

                ' After saving, the user is read back through getUsuarioWeb2 so the response has
                ' the same formatted shape as getUsuarioWeb; exact folio matches sort first there,
                ' so the saved user is the one returned.
                _dbEntities.SaveChanges()
                Dim usuarioWebModel2 As UsuarioWebModel = getUsuarioWeb2(usuarioWebEntity.Folio)
                usuarioWebModel2.Ok = True
                Return Request.CreateResponse(HttpStatusCode.OK, usuarioWebModel2)

            Else

                Dim usuarioWeb3 As New UsuarioWebModel
                usuarioWeb3.Ok = False
                usuarioWeb3.Msg = "Objeto usuarioWebModel vacío"
                Return Request.CreateResponse(HttpStatusCode.OK, usuarioWeb3)

            End If

        End Function

        ' ENDPOINT: POST -> Guarda un registro en la sucursal desde el alta en la App de clientes
        <HttpPost()>
        <HttpOptions()>
        <Route("fidelidad/guardarUsuarioWeb/sucursal/{UUID}/{token}")>
        Public Function guardarUsuarioWebEnSucursal(<FromBody()> ByVal usuarioWeb As UsuarioWebSaveModel, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage

            ' Same save logic as guardarUsuarioWebEnServidor; the only difference is that the
            ' token is validated with True and the caller's host address.
            Dim methodName As String = "fidelidad/guardadUsuarioWeb/sucursal/" & UUID & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            Dim validacionToken = ValidateToken(token, True, ipAddress)

            If (validacionToken.Valido = False) Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, methodName, "El token es inválido"))
            ' Same order as the server variant: 401 for a bad token first, then 405 for an invalid
            ' model.
            If (Not ModelState.IsValid) Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, methodName, "El modelo envíado al WebAPI es inválido"))

            If (usuarioWeb IsNot Nothing) Then

                ' Exact Folio lookup; more than one matching row makes SingleOrDefault throw.
                Dim usuarioWebEntity As UsuarioWeb = (From a In _dbEntities.UsuarioWeb
                                                      Where a.Folio = usuarioWeb.Folio
                                                      Select a).SingleOrDefault

                ' Creation fills IdUsuario from the client and both timestamps; an update only
                ' refreshes FechaEdicion.
                If (usuarioWebEntity Is Nothing) Then

                    usuarioWebEntity = New UsuarioWeb
                    usuarioWebEntity.IdUsuario = usuarioWeb.IdUsuario
                    usuarioWebEntity.FechaCreacion = MexicoTime(Now)
                    usuarioWebEntity.FechaEdicion = MexicoTime(Now)
                    _dbEntities.UsuarioWeb.Add(usuarioWebEntity)

                Else

                    usuarioWebEntity.FechaEdicion = MexicoTime(Now)

                End If

                ' Same copy rules as the server variant: Usuario mirrors the lowercased email, the
                ' name is stored in upper case, and Email, Nombre and Telefono must not be null.
                With usuarioWebEntity

                    .Usuario = usuarioWeb.Email.ToLower()
                    .Folio = usuarioWeb.Folio
                    .Nombre = usuarioWeb.Nombre.ToUpper()
                    .IdStatus = usuarioWeb.IdStatus
                    .Email = usuarioWeb.Email.ToLower()
                    .Password = usuarioWeb.Password
                    .Domicilio = usuarioWeb.Domicilio
                    .CodigoPostal = usuarioWeb.CodigoPostal
                    .IdColonia = usuarioWeb.IdColonia
                    .Colonia = usuarioWeb.Colonia
                    .IdMunicipio = usuarioWeb.IdMunicipio
                    .IdEstado = usuarioWeb.IdEstado
                    .IdPais = usuarioWeb.IdPais
                    .Telefono = usuarioWeb.Telefono.Replace("(", "").Replace(")", "").Replace("-", "").Replace(" ", "")
                    ' A birth date is written only when text is supplied, so an existing one stays
                    ' otherwise.
                    If (usuarioWeb.FechaNacimientoTxt IsNot Nothing) Then
                        .FechaNacimiento = DateFromWebApp(usuarioWeb.FechaNacimientoTxt)
                    End If
                    .Sexo = usuarioWeb.Sexo
                    ' The stored point total is preserved, or starts at 0 for a new user.
                    .PuntosTotales = If(.PuntosTotales, 0)
                    .PrimerLogin = usuarioWeb.PrimerLogin
                    .PlayerId = usuarioWeb.PlayerId
                    .IdFacebook = usuarioWeb.IdFacebook
                    .DeviceUUID = UUID

                End With

                ' The save is followed by the same formatted re-read used by the server variant,
                ' with Ok forced to True.
                _dbEntities.SaveChanges()
                Dim usuarioWebModel2 As UsuarioWebModel = getUsuarioWeb2(usuarioWebEntity.Folio)
                usuarioWebModel2.Ok = True
                Return Request.CreateResponse(HttpStatusCode.OK, usuarioWebModel2)

            Else

                ' A null body gives 200 with Ok = False and a message in Msg, not an HTTP error.
                Dim usuarioWeb3 As New UsuarioWebModel
                usuarioWeb3.Ok = False
                usuarioWeb3.Msg = "Objeto usuarioWebModel vacío"
                Return Request.CreateResponse(HttpStatusCode.OK, usuarioWeb3)

            End If

        End Function

#End Region

    End Class

End Namespace
