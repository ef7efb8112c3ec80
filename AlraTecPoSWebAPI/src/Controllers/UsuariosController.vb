Imports System.Net
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports AlraTec.PoS.WebAPI.FuncionesCFDI
Imports System.Web

Namespace Controllers
    Public Class UsuariosController
        Inherits ApiController

        ''' <summary>
        ''' Single Entity Framework context for this controller instance; removals and additions
        ''' stay pending until SaveChanges writes them, and every action here reads and writes
        ''' through it.
        ''' </summary>
        Private _dbEntities As New AlraTecPoSEntities

        ''' <summary>
        ''' Deletes the user whose IdUsuario comes in the body, together with its profile link and
        ''' the profile itself, then writes an audit entry; the route supplies UUID and token, and
        ''' the token must pass validation first.
        ''' </summary>
        <HttpPost, Route("usuarios/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody()> user As UsuarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            Dim url As String = "usuarios/delete/" & UUID & "/" & token
            Dim unUserHostAddress As String = HttpContext.Current.Request.UserHostAddress
            ' Passing True with the host address checks the token against the caller's IP; a
            ' failed check returns 401 here before any database work.
            Dim validar_token = GlobalFunctions.ValidateToken(token, True, unUserHostAddress)
            If Not validar_token.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            Dim nombreUsuario As String
            Dim ouser As Usuario
            Dim oup As UsuarioPerfil
            Dim operfil As Perfil
            Dim id_perfil As Integer
            Dim id_usuario As Integer
            ' Stays "OK" unless the user is missing; every outcome, including the not-found and
            ' integrity cases, returns status 200 with this text, so callers must read the body to
            ' tell them apart.
            Dim resp As String = "OK"
            ' SingleOrDefault yields Nothing when no row matches and throws if more than one row
            ' has this id.
            ouser = _dbEntities.Usuario.Where(Function(e) e.IdUsuario = user.IdUsuario).Select(Function(e) e).SingleOrDefault
            If ouser Is Nothing Then
                resp = "No existe el usuario"
            Else
                oup = _dbEntities.UsuarioPerfil.Where(Function(up) up.IdUsuario = user.IdUsuario).Select(Function(up) up).SingleOrDefault
                ' A user with no profile link skips this block, leaving id_perfil at 0, which is
                ' the value the audit entry records as Item3.
                If oup IsNot Nothing Then
                    ' Single throws when the linked profile row does not exist.
                    operfil = _dbEntities.Perfil.Where(Function(p) p.IdPerfil = oup.IdPerfil).Select(Function(p) p).Single
                    id_perfil = operfil.IdPerfil
                    _dbEntities.UsuarioPerfil.Remove(oup)
                    ' The profile row is removed along with the link, so the link, profile and
                    ' user deletes are all saved by one SaveChanges call.
                    _dbEntities.Perfil.Remove(operfil)
                End If
                id_usuario = ouser.IdUsuario
                nombreUsuario = ouser.Usuario1
                _dbEntities.Usuario.Remove(ouser)
                ' If the database rejects the deletes, the method answers with the integrity
                ' message and no audit entry is written.
                Try
                    _dbEntities.SaveChanges()
                Catch ex As Exception
                    resp = "Por integridad de la información no se puede borrar este usuario."
                    Return Request.CreateResponse(HttpStatusCode.OK, resp)
                End Try

                ' IP and user name are read from the token again without the IP check; Item2 and
                ' Item3 hold the ids as text, so deleting user 7 with profile 3 logs "7" and "3".
                Dim olog As Log = New Log()
                olog.Equipo = UUID
                olog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                olog.Fecha = GlobalFunctions.MexicoTime(Now)
                olog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                olog.TipoItem1 = "Usuario"
                olog.Item1 = nombreUsuario
                olog.TipoItem2 = "Usuario"
                olog.Item2 = CStr(id_usuario)
                olog.TipoItem3 = "Perfil"
                olog.Item3 = CStr(id_perfil)
                olog.Detalle = "SE ELIMINO UN USUARIO"
                _dbEntities.Log.Add(olog)
                _dbEntities.SaveChanges()
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, resp)
        End Function

        ''' <summary>
        ''' Sign-in: an active user whose name and password match gets a token bound to the caller's IP,
        ''' with the permission flags of the user's profile.
        ''' </summary>
        <HttpPost, Route("usuarios/login")>
        Public Function login(<FromBody()> user As UsuarioModel) As HttpResponseMessage
            Dim url As String = "usuarios/login"
            ' The match needs the exact name and password and status "A"; if several rows match,
            ' FirstOrDefault takes the first.
            Dim ouser = _dbEntities.Usuario.Where(Function(u) u.Usuario1 = user.Usuario AndAlso u.Password = user.Password AndAlso u.IdStatus = "A").FirstOrDefault
            If ouser Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "Usuario o contraseña incorrectos"))
            End If
            ' The token carries the user id, name and requesting IP, which token validation later
            ' compares against the caller.
            Dim resp As New UsuarioModel With {.IdUsuario = ouser.IdUsuario, .Usuario = ouser.Usuario1, .Nombre = ouser.Nombre, .Ok = True,
                                               .Token = GlobalFunctions.CreateToken(ouser.IdUsuario, ouser.Usuario1, HttpContext.Current.Request.UserHostAddress)}
            ' Only the first profile linked to the user is used; with none, every permission flag
            ' stays unset.
            Dim operfil = ouser.UsuarioPerfil.Select(Function(up) up.Perfil).FirstOrDefault
            If operfil IsNot Nothing Then
                ' Each Boolean? property of UsuarioModel is copied from the Perfil property of the
                ' same name; flags with no matching Perfil property keep their default.
                For Each p In GetType(UsuarioModel).GetProperties().Where(Function(x) x.PropertyType Is GetType(Boolean?))
                    Dim pp = GetType(Perfil).GetProperty(p.Name)
                    If pp IsNot Nothing Then p.SetValue(resp, pp.GetValue(operfil))
                Next
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, resp)
        End Function

        ''' <summary>
        ''' True when a different IdUsuario already has this name, so a record keeping its own name
        ''' on update is not a duplicate; for example, user 5 with its current name returns False.
        ''' </summary>
        Private Function ExisteUsuario(idUsuario As Integer, usuario As String) As Boolean
            Return _dbEntities.Usuario.Where(Function(u) u.Usuario1 = usuario And
                                                         u.IdUsuario <> idUsuario).Select(Function(u) u).Count > 0
        End Function

        ''' <summary>
        ''' Decides whether invoicing is enabled: the global "Factura" setting is read first, and
        ''' only the value "Sucursal" defers to the branch's own setting.
        ''' </summary>
        Private Function EmiteFactura(idSucursal As String) As Boolean
            Dim _regresa As Boolean = False
            ' Single throws if the global setting row is missing.
            Dim oConfig = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "Factura").Select(Function(c) c).Single
            If oConfig.Valor <> "Sucursal" Then
                ' Convert.ToBoolean accepts "True" or "False" in any letter case and throws
                ' FormatException for other text.
                _regresa = Convert.ToBoolean(oConfig.Valor)
            ElseIf oConfig.Valor = "Sucursal" Then
                Dim oConfigSucursal = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdConfiguracion = "Factura" AndAlso
                                                                                           c.IdSucursal = idSucursal).Select(Function(c) c).SingleOrDefault
                ' A branch with no setting of its own gets False.
                If oConfigSucursal Is Nothing Then
                    _regresa = False
                Else
                    _regresa = Convert.ToBoolean(oConfigSucursal.Valor)
                End If
            End If
            Return _regresa
        End Function
    End Class
End Namespace
