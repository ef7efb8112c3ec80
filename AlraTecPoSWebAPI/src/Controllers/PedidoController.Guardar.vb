' Serves three token-protected order endpoints: two read a branch's order settings (its season and
' today's level), and one creates or updates an order with its product lines and logs the save.
' Every endpoint first validates the token against the caller's host address and returns 401 with
' an error body when it is invalid. guardar picks central or branch persistence from the
' application settings. On the branch path savePedido must run before saveProductos, because the
' lines need the IdPedido assigned when the order is saved. All methods share the controller's
' _dbEntities context, so saves made by one are visible to the next.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports System.Web

Imports System.Web.Http.Description
Imports System.Data.Entity.SqlServer
Imports System.Net.Mail
Imports Newtonsoft.Json.Linq
Imports System.Web.Http.Results
Imports System.Linq.Expressions
Imports AlraTec.PoS.CFDI
Imports Flurl
Imports Flurl.Http
Imports System.Dynamic
Imports System.Web.UI.WebControls
Imports SKIA.PrintTicket.Templates
Imports Microsoft.AspNet
Imports System.ComponentModel.DataAnnotations

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController


        <HttpGet>
        <Route("pedido/getTemporada/{idSucursal}/{token}")>
        Public Function getTemporada(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
            ' The caller's address is passed to ValidateToken; url is used only to build the error
            ' body when validation fails.
            Dim localAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim valid As TokenModel = GlobalFunctions.ValidateToken(token, True, localAddress)
            Dim url As String = "pedido/getTemporada/" & idSucursal & "/" & token
            If Not valid.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' Takes the first SucursalPedido row for the branch; when there is no row, or its
            ' season is null, the response is the placeholder "-".
            Dim pedidoTemporada As String = (From p In _dbEntities.SucursalPedido
                                             Where p.IdSucursal = idSucursal
                                             Select p.IdTipoTemporada).FirstOrDefault

            If pedidoTemporada Is Nothing Then
                pedidoTemporada = "-"
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, pedidoTemporada)
        End Function

        <HttpGet>
        <Route("pedido/getNivel/{idSucursal}/{token}")>
        Public Function getNivel(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage
            Dim localAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim valid As TokenModel = GlobalFunctions.ValidateToken(token, True, localAddress)
            Dim url As String = "pedido/getNivel/" & idSucursal & "/" & token
            If Not valid.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' "-" is what the client receives when no level can be chosen: no settings row, a null
            ' season, or a season other than alta or baja.
            Dim Nivel As String = "-"
            Dim Temporada As String = "-"
            Dim pedidoSucursal = (From p In _dbEntities.SucursalPedido
                                  Where p.IdSucursal = idSucursal).FirstOrDefault

            If pedidoSucursal Is Nothing Then
                Nivel = "-"
            Else
                ' The weekday comes from the server clock through Now, not through MexicoTime as
                ' the save path uses, so near midnight the chosen day can differ.
                Dim today As DayOfWeek = Now.DayOfWeek
                If pedidoSucursal Is Nothing OrElse pedidoSucursal.IdTipoTemporada Is Nothing Then
                    Nivel = "-"
                ElseIf pedidoSucursal.IdTipoTemporada.ToLower = "alta" Then
                    ' Each season has one column per weekday; for example, on a Wednesday with
                    ' season "alta" the level is Alta_Mie.
                    Select Case today
                        Case DayOfWeek.Monday
                            Nivel = pedidoSucursal.Alta_Lun
                        Case DayOfWeek.Tuesday
                            Nivel = pedidoSucursal.Alta_Mar
                        Case DayOfWeek.Wednesday
                            Nivel = pedidoSucursal.Alta_Mie
                        Case DayOfWeek.Thursday
                            Nivel = pedidoSucursal.Alta_Jue
                        Case DayOfWeek.Friday
                            Nivel = pedidoSucursal.Alta_Vie
                        Case DayOfWeek.Saturday
                            Nivel = pedidoSucursal.Alta_Sab
                        Case DayOfWeek.Sunday
                            Nivel = pedidoSucursal.Alta_Dom
                    End Select
                    ' A null weekday column falls back to "ALTO"; the baja branch below applies
                    ' the same default.
                    If Nivel Is Nothing Then
                        Nivel = "ALTO"
                    End If
                ElseIf pedidoSucursal.IdTipoTemporada.ToLower = "baja" Then
                    Select Case today
                        Case DayOfWeek.Monday
                            Nivel = pedidoSucursal.Baja_Lun
                        Case DayOfWeek.Tuesday
                            Nivel = pedidoSucursal.Baja_Mar
                        Case DayOfWeek.Wednesday
                            Nivel = pedidoSucursal.Baja_Mie
                        Case DayOfWeek.Thursday
                            Nivel = pedidoSucursal.Baja_Jue
                        Case DayOfWeek.Friday
                            Nivel = pedidoSucursal.Baja_Vie
                        Case DayOfWeek.Saturday
                            Nivel = pedidoSucursal.Baja_Sab
                        Case DayOfWeek.Sunday
                            Nivel = pedidoSucursal.Baja_Dom
                    End Select
                    If Nivel Is Nothing Then
                        Nivel = "ALTO"
                    End If
                End If
            End If
            Return Request.CreateResponse(HttpStatusCode.OK, Nivel)
        End Function

        <HttpPost>
        <Route("pedido/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody()> ByVal pedido As PedidoSaveModel, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As System.Net.Http.HttpResponseMessage

            Dim localAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim valid As TokenModel = GlobalFunctions.ValidateToken(token, True, localAddress)
            Dim url As String = "pedido/guardar/" & UUID & "/" & token
            If Not valid.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            ' If neither setting is on, result stays an unsaved Pedido, and the log and the
            ' returned model use its default IdPedido.
            Dim result As Pedido = New Pedido()

            ' ServidorCentral is checked first, so it wins when both settings are on.
            If My.Settings.ServidorCentral Then
                result = savePedidoEnDBAlmacen(pedido, token)
                saveProductosEnDBAlmacen(pedido, result, token)
            ElseIf My.Settings.ServidorSucursal Then
                result = savePedido(pedido, token)
                saveProductos(pedido, result, token)
            End If

            Dim log As New Log()
            ' The token is read again without address checking, only to get the user and IP
            ' recorded in the log row.
            Dim valid1 As AlraTec.PoS.WebAPI.Models.TokenModel = GlobalFunctions.ValidateToken(token, False, "")

            log.Equipo = UUID
            log.IP = valid1.IP
            log.Fecha = GlobalFunctions.MexicoTime(Now)
            log.Usuario = valid1.Usuario
            log.TipoItem1 = "Pedido"
            log.Item1 = result.IdPedido
            log.TipoItem2 = "Sucursal"
            log.Item2 = pedido.SucursalTxt
            log.TipoItem3 = "Fecha"
            log.Item3 = pedido.FechaTxt
            log.Detalle = "SE GUARDO UN PEDIDO"

            _dbEntities.Log.Add(log)
            ' The log is committed in its own SaveChanges after the order and its lines are
            ' already stored, so a failure here does not undo the order.
            _dbEntities.SaveChanges()

            ' The response is the order as getPedido builds it for the saved id, not the posted
            ' model.
            Dim resultPedidoModel As PedidoModel = getPedido(result.IdPedido)

            Return Request.CreateResponse(HttpStatusCode.OK, resultPedidoModel)
        End Function

        Public Function savePedido(pedido As PedidoSaveModel, token As String) As Pedido
            Dim editPedido As Pedido
            ' SingleOrDefault yields Nothing when no order has this id, for example when a new
            ' order arrives with IdPedido 0, which leads to creation.
            editPedido = (From p In _dbEntities.Pedido
                          Where p.IdPedido = pedido.IdPedido
                          Select p).SingleOrDefault
            If editPedido Is Nothing Then
                editPedido = New Pedido()
                ' The entity is attached before its fields are filled; the SaveChanges at the end
                ' inserts it with all values set.
                _dbEntities.Pedido.Add(editPedido)
                ' Single throws when the branch does not exist, so an unknown IdSucursal fails the
                ' request before anything is saved.
                Dim sucursal As Sucursal = (From s In _dbEntities.Sucursal
                                            Where s.IdSucursal = pedido.IdSucursal
                                            Select s).Single
                ' Pedido1 is a per-branch counter shaped as a two-digit year plus a four-digit
                ' sequence. For example, in year 24: 0 becomes 240001, 240015 becomes 240016, and
                ' 230087, left over from an earlier year, restarts at 240001.
                If sucursal.Pedido1 = 0 Then
                    sucursal.Pedido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001")
                Else
                    If sucursal.Pedido1.ToString().Substring(0, 2) = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                        sucursal.Pedido1 = sucursal.Pedido1 + 1
                    Else
                        sucursal.Pedido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001")
                    End If
                End If
                ' The folio joins the branch ticket code and the counter, for example "S1" and
                ' 240016 give "S1-P240016".
                editPedido.Folio = sucursal.TicketCodigo & "-P" & sucursal.Pedido1

                ' Only new orders get type "SUC"; edits keep their existing type.
                editPedido.IdTipoPedido = "SUC"

                editPedido.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                editPedido.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Else
                editPedido.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                editPedido.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If

            ' These fields are overwritten on both create and edit with what the client sent.
            editPedido.Fecha = GlobalFunctions.ConvertToDate(pedido.FechaTxt)
            editPedido.IdSucursal = pedido.IdSucursal
            editPedido.IdStatus = pedido.IdStatus
            editPedido.IdTipoTemporada = pedido.IdTemporada

            editPedido.IdTipoNivel = pedido.IdNivel
            editPedido.Comentarios = pedido.Comentarios

            ' Sync markers are cleared on every save, for both new and edited orders.
            editPedido.Sync = Nothing
            editPedido.FechaSync = Nothing

            ' One SaveChanges stores the order together with the branch counter increment and
            ' fills IdPedido for new orders.
            _dbEntities.SaveChanges()
            Return editPedido

        End Function

        Public Function saveProductos(pedido As PedidoSaveModel, newPedido As Pedido, token As String) As List(Of ProductoPedidoModel)
            Dim guardados As New List(Of ProductoPedidoModel)
            ' Lines are replaced rather than merged: all existing lines of the order are deleted
            ' and committed before the posted ones are inserted.
            If newPedido.IdPedido > 0 Then
                Dim pedidoProductos As List(Of PedidoProducto) = (From p In _dbEntities.PedidoProducto
                                                                  Where p.IdPedido = newPedido.IdPedido
                                                                  Select p).ToList
                _dbEntities.PedidoProducto.RemoveRange(pedidoProductos)
                _dbEntities.SaveChanges()
            End If
            ' The user comes from the token once and is stamped on every inserted line.
            Dim nUsuario As String = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Dim idAlmacen As String = (From s In _dbEntities.Sucursal
                                       Where s.IdSucursal = newPedido.IdSucursal
                                       Select almacen = s.IdAlmacen).First
            ' Orden is 1-based and follows the order of AllProductos, so the client's sequence is
            ' preserved.
            Dim i As Integer = 1
            For Each producto In pedido.AllProductos
                Dim DetallePedido As New PedidoProducto
                DetallePedido.IdPedido = newPedido.IdPedido
                DetallePedido.Fecha = GlobalFunctions.ConvertToDate(pedido.FechaTxt)
                DetallePedido.IdSucursal = pedido.IdSucursal
                ' Each line starts as "PEN" whatever status the order itself carries.
                DetallePedido.IdStatus = "PEN"
                DetallePedido.IdProducto = producto.IdProducto
                DetallePedido.CodigoProducto = producto.CodigoProducto
                DetallePedido.CantidadExistencias = producto.CantidadExistencias
                DetallePedido.CantidadMax = producto.CantidadMax
                DetallePedido.CantidadPedidoSugerido = producto.CantidadPedidoSugerido
                DetallePedido.Cantidad = producto.CantidadPedido

                DetallePedido.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                DetallePedido.UsuarioCreacion = nUsuario
                DetallePedido.Orden = i
                _dbEntities.PedidoProducto.Add(DetallePedido)
                ' The returned list mirrors the posted quantities; it is not read back from the
                ' database.
                guardados.Add(New ProductoPedidoModel With {.IdProducto = producto.IdProducto, .CodigoProducto = producto.CodigoProducto, .CantidadExistencias = producto.CantidadExistencias, .CantidadMax = producto.CantidadMax, .CantidadPedidoSugerido = producto.CantidadPedidoSugerido, .CantidadPedido = producto.CantidadPedido})
                ' Each line is committed on its own, so a failure partway leaves the earlier lines
                ' saved, with the old lines already deleted.
                _dbEntities.SaveChanges()
                i = i + 1
            Next
            _dbEntities.SaveChanges()
            Return guardados
        End Function

    End Class

End Namespace
