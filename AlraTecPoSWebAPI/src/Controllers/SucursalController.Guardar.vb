' Exposes two token-protected endpoints of the branch controller: one lists every active branch
' with its order stock type and the newest stock levels for a given product, and the other saves a
' branch together with its related data. Both endpoints check the token against the caller's IP
' before touching the database and answer 401 when it fails. guardar runs the save helpers in a
' fixed order over the shared _dbEntities context. It then stamps the "Sucursales" and
' "Configuracion" Sync rows, writes a Log entry, and returns the branch re-read through
' getSucursal.
Option Explicit On
Option Strict On
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http

Namespace Controllers
    Partial Public Class SucursalController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns one row per active branch, not one per SucursalProducto, so branches with no
        ''' record for the product still appear, carrying only IdSucursal, SucursalTxt and
        ''' TipoStock.
        ''' </summary>
        <HttpGet()>
        <Route("sucursal/getAllSucursalProductos/{codigoProducto}/{token}")>
        Function getAllSucursalProductos(<FromUri()> ByVal codigoProducto As String, <FromUri()> ByVal token As String) As HttpResponseMessage

            ' The path is rebuilt only to be echoed in the error body when validation fails.
            Dim _path As String = "sucursal/getAllSucursalProductos/" &
                codigoProducto & "/" & token
            Dim _ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The token is validated together with the client IP; a result whose Valido is False
            ' stops the request before any query runs.
            Dim _response = ValidateToken(token, True, _ip)
            If Not _response.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                              CreateError(HttpStatusCode.Unauthorized, _path,
                                          "El token es inválido"))
            Else

                ' All three lists are loaded up front, so the loop below filters in memory instead
                ' of querying once per branch; for example IdAlmacen "03" and Nombre "Centro" give
                ' SucursalTxt "03 - Centro".
                Dim listSucursales = (From s In _dbEntities.Sucursal
                                  Where s.IdStatus = "A"
                                  Select New ProductoExistenciaConfigModel() With {.IdSucursal = s.IdSucursal,
                                               .SucursalTxt = s.IdAlmacen & " - " & s.Nombre}).ToList

                Dim listSucursalProductos = (From p In _dbEntities.SucursalProducto
                                             Where p.CodigoProducto = codigoProducto AndAlso
                                                   p.IdStatus = "A"
                                             Select p).ToList

                ' Only the PedidosTipoStock setting is read, for every branch at once.
                Dim listSucursalConfiguracion = (From c In _dbEntities.SucursalConfiguracion
                                                 Where c.IdConfiguracion = "PedidosTipoStock"
                                                 Select c).ToList

                ' Inside the loop, SingleOrDefault throws if a branch has more than one
                ' PedidosTipoStock row, and yields Nothing if it has none.
                For Each item In listSucursales

                    'obtenemos la configuracion tipo pedido stock
                    '****************************************************************************************************
                    item.TipoStock = (From c In listSucursalConfiguracion
                                      Where c.IdSucursal = item.IdSucursal
                                      Select c.Valor).SingleOrDefault

                    ' Branches without the setting fall back to the stock type "1N".
                    If item.TipoStock Is Nothing Then
                        item.TipoStock = "1N"
                    End If

                    '****************************************************************************************************

                    Dim sucursalProducto = (From a In (From s In listSucursalProductos Where s.IdSucursal = item.IdSucursal)
                           Order By a.FechaCreacion Descending
                           Select a).FirstOrDefault

                    ' When several active records exist for the branch, the one with the latest
                    ' FechaCreacion wins; when none exist, the quantity and season fields keep the
                    ' model's defaults.
                    If Not sucursalProducto Is Nothing Then

                        item.CantidadMax = sucursalProducto.Maximo
                        item.CantidadMed = sucursalProducto.Medio
                        item.CantidadMin = sucursalProducto.Minimo

                        item.TemporadaAltaNivelAlto = sucursalProducto.TemporadaAltaNivelAlto
                        item.TemporadaAltaNivelMedio = sucursalProducto.TemporadaAltaNivelMedio
                        item.TemporadaAltaNivelBajo = sucursalProducto.TemporadaAltaNivelBajo

                        item.TemporadaBajaNivelAlto = sucursalProducto.TemporadaBajaNivelAlto
                        item.TemporadaBajaNivelMedio = sucursalProducto.TemporadaBajaNivelMedio
                        item.TemporadaBajaNivelBajo = sucursalProducto.TemporadaBajaNivelBajo

                    End If

                Next

                Return Request.CreateResponse(HttpStatusCode.OK, listSucursales)

            End If
        End Function

        ''' <summary>
        ''' Creates or updates a branch from the posted model; UUID only identifies the device in
        ''' the log entry.
        ''' </summary>
        <HttpPost()>
        <Route("sucursal/guardar/{UUID}/{token}")>
        Function guardar(<FromBody()> ByVal sucursal As SucursalModel,
                         <FromUri()> ByVal UUID As String,
                         <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim _path As String = "sucursal/guardar/" & UUID & "/" & token
            Dim _ip As String = System.Web.HttpContext.Current.Request.UserHostAddress

            Dim _response = ValidateToken(token, True, _ip)
            If Not _response.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                              CreateError(HttpStatusCode.Unauthorized, _path,
                                          "El token es inválido"))
            Else
                ' An invalid model is answered with 405 rather than 400.
                If ModelState.IsValid = False Then
                    Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed,
                                  CreateError(HttpStatusCode.MethodNotAllowed, _path,
                                              "El modelo envíado al WebAPI es inválido"))
                Else

                    ' saveSucursal and saveConfiguracion each run before the try, and saveSucursal
                    ' has already called SaveChanges, so a failure in saveSucursalPedido leaves
                    ' the branch row stored.
                    Dim newSuc = saveSucursal(sucursal, token)
                    saveConfiguracion(sucursal, token)

                    Try
                        saveSucursalPedido(sucursal, token)
                    Catch ex As Exception
                        ' The pedido error is reported as 200 with Ok False and the exception
                        ' message, so callers must inspect Ok instead of the status code.
                        Dim msg As SucursalModel = New SucursalModel
                        msg.Ok = False
                        msg.Msg = ex.Message
                        Return Request.CreateResponse(HttpStatusCode.OK, msg)
                    End Try

                    saveSucursalProductos(sucursal, token)

                    ' Single throws unless exactly one Sync row with this id exists; updating
                    ' FechaEdicion marks the branch data as changed.
                    Dim _sync1 = (From a In _dbEntities.Sync
                                 Where a.IdSync = "Sucursales"
                                 Select a).Single
                    _sync1.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                    ' Calling ValidateToken with False and an empty IP is used here only to read
                    ' the user tied to the token.
                    _sync1.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                    _dbEntities.SaveChanges()

                    Dim _sync2 = (From a In _dbEntities.Sync
                                 Where a.IdSync = "Configuracion"
                                 Select a).Single
                    _sync2.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                    _sync2.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                    _dbEntities.SaveChanges()

                    ' The log records the device UUID, the token's IP and user, and the saved
                    ' branch as "id - name".
                    Dim _log As New Log
                    _log.Equipo = UUID
                    _log.IP = ValidateToken(token, False, "").IP
                    _log.Fecha = GlobalFunctions.MexicoTime(Now)
                    _log.Usuario = ValidateToken(token, False, "").Usuario
                    _log.TipoItem1 = "Sucursal"
                    _log.Item1 = newSuc.IdSucursal & " - " & newSuc.Nombre
                    _log.Detalle = "SE GUARDO LA SUCURSAL / CONFIGURACION"
                    _dbEntities.Log.Add(_log)
                    _dbEntities.SaveChanges()

                    ' The response is a fresh read of the branch by the IdSucursal the client
                    ' sent, not the posted model.
                    Dim resp = getSucursal(sucursal.IdSucursal)
                    Return Request.CreateResponse(HttpStatusCode.OK, resp)

                End If
            End If
        End Function

#Region "Save"

        ''' <summary>
        ''' Inserts a new branch when no row has the given IdSucursal, otherwise updates it, and
        ''' commits immediately.
        ''' </summary>
        Private Function saveSucursal(ByVal suc As SucursalModel, ByVal token As String) As Sucursal
            Dim _sucursal = (From s In _dbEntities.Sucursal
                             Where s.IdSucursal = suc.IdSucursal
                             Select s).SingleOrDefault

            ' A new branch starts active with creation stamps, while an existing one only gets
            ' edit stamps; IdStatus is never changed on update.
            If _sucursal Is Nothing Then
                _sucursal = New Sucursal
                _dbEntities.Sucursal.Add(_sucursal)
                _sucursal.IdStatus = "A"
                _sucursal.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                _sucursal.UsuarioCreacion = ValidateToken(token, False, "").Usuario
            Else
                _sucursal.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                _sucursal.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            End If

            ' The key comes from the client, so the new entity gets its IdSucursal after being
            ' added to the set.
            _sucursal.IdSucursal = suc.IdSucursal
            _sucursal.Nombre = suc.Nombre
            _sucursal.Domicilio = suc.Domicilio

            ' Saving here persists the branch independently of the later steps in guardar.
            _dbEntities.SaveChanges()
            Return _sucursal
        End Function

#End Region

    End Class

End Namespace
