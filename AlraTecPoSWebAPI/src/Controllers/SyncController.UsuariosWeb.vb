Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns the UsuarioWeb rows created or edited on or after fechaTxt, ordered by
        ''' IdUsuario. They are read through a context of its own opened with the "AlraTecWebCnx"
        ''' connection name, not through _dbEntities. The token and caller address are checked
        ''' first, and a rejected token returns 401 before any database work.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllUsuariosWeb/{fechaTxt}/{token}")>
        Public Function getAllUsuariosWeb(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim fecha As Date
            ' Used only as the label of the error body on a failed token check.
            Dim endPoint As String = "sync/getAllUsuariosWeb/" & fechaTxt & "/" & token

            Dim req As HttpContext = HttpContext.Current
            Dim ipAddress As String = req.Request.UserHostAddress

            Dim retToken = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not retToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endPoint, "El token es inválido"))
            End If

            ' DateFromWebApp is used here, not DateTimeFromWebApp as in the categories and users
            ' methods, and its result is assigned directly without .Value.
            fecha = GlobalFunctions.DateFromWebApp(fechaTxt)

            ' The context is disposed when the Using block ends, so the query must be fully read
            ' before that. ToList below does this before Return leaves the block.
            Using db As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx")
            ' Sets the command timeout to 300 seconds for this context only; _dbEntities keeps its
            ' own setting.
            db.Database.CommandTimeout = 300

            Dim dbUsuariosWeb As DbSet(Of AlraTec.PoS.ClassLibrary.UsuarioWeb)
            dbUsuariosWeb = db.UsuarioWeb

            ' The filter runs in the database. A user is included when either date reaches the
            ' cutoff, and a row with an empty date can match only through the other date.
            Dim query = From u As AlraTec.PoS.ClassLibrary.UsuarioWeb In dbUsuariosWeb
                        Where u.FechaCreacion >= fecha Or u.FechaEdicion >= fecha
            ' Ordering by IdUsuario keeps the order the same between calls. The projection copies
            ' fields into UsuarioWebModel, so no entity tied to the disposed context is
            ' serialized.
            Dim dbUsuarios = query _
                .OrderBy(Function(u) u.IdUsuario) _
                .Select(Function(u) New UsuarioWebModel With {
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
                        .IdFacebook = u.IdFacebook
            }).ToList()

            ' Returning inside Using still disposes the context once the response object exists.
            ' The list is already in memory, so the response does not depend on the context.
            Return Request.CreateResponse(HttpStatusCode.OK, dbUsuarios)
            End Using
        End Function

        ''' <summary>
        ''' Returns the VentaPuntos rows from the "AlraTecWebCnx" database that are dated strictly
        ''' after fechaTxt and have an empty IdSucursal. It follows the same token check, timeout
        ''' and disposal pattern as getAllUsuariosWeb.
        ''' </summary>
        <HttpGet>
        <Route("sync/getVentaPuntos/hosting/{fechaTxt}/{token}")>
        Public Function getVentaPuntosHosting(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim fecha As Date
            Dim endPoint As String = "sync/getVentaPuntos/hosting/" & fechaTxt & "/" & token

            Dim req As HttpContext = HttpContext.Current
            Dim ipAddress As String = req.Request.UserHostAddress

            Dim retToken = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not retToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endPoint, "El token es inválido"))
            End If

            fecha = GlobalFunctions.DateFromWebApp(fechaTxt)

            Using db As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities("AlraTecWebCnx")
            db.Database.CommandTimeout = 300

            Dim dbVentasPuntos As DbSet(Of AlraTec.PoS.ClassLibrary.VentaPuntos)
            dbVentasPuntos = db.VentaPuntos

            ' Fecha is compared with a strict greater-than, so a row stamped exactly at the cutoff
            ' is left out. With a cutoff of 1 March 00:00, a row at 00:00 is skipped and one at
            ' 00:01 is sent. Rows with any IdSucursal are excluded whatever their date.
            Dim query = From v As AlraTec.PoS.ClassLibrary.VentaPuntos In dbVentasPuntos
                        Where v.Fecha > fecha And v.IdSucursal Is Nothing
            ' There is no OrderBy here, so row order is whatever the database returns.
            ' FechaEdicion and UsuarioEdicion are not copied into the model.
            Dim dbVentas = query _
                .Select(Function(v) New VentaPuntosModel With {
                        .IdVentaPuntos = v.IdVentaPuntos,
                        .Folio = v.Folio,
                        .Fecha = v.Fecha,
                        .Ticket = v.Ticket,
                        .IdSucursal = v.IdSucursal,
                        .IdProducto = v.IdProducto,
                        .CodigoProducto = v.CodigoProducto,
                        .Cantidad = v.Cantidad,
                        .PrecioPublico = v.PrecioPublico,
                        .Subtotal = v.Subtotal,
                        .IdUsuarioWeb = v.IdUsuarioWeb,
                        .FolioUsuarioWeb = v.FolioUsuarioWeb,
                        .PuntosAcumulados = v.PuntosAcumulados,
                        .PuntosCanjeados = v.PuntosCanjeados,
                        .IdTipoVenta = v.IdTipoVenta,
                        .FechaCreacion = v.FechaCreacion,
                        .UsuarioCreacion = v.UsuarioCreacion,
                        .AbonoDirecto = v.AbonoDirecto,
                        .Observaciones = v.Observaciones
            }).ToList()

            ' ToList already ran inside the Using block, so the returned list outlives the
            ' context.
            Return Request.CreateResponse(HttpStatusCode.OK, dbVentas)
            End Using
        End Function

        ''' <summary>
        ''' Returns the VentaPuntos rows from _dbEntities whose creation, edit, movement or sync
        ''' date falls after the cutoff. The model carries both the creation and the edit stamps.
        ''' The token check matches the other methods.
        ''' </summary>
        <HttpGet>
        <Route("sync/getVentaPuntos/{fechaTxt}/{token}")>
        Public Function getVentaPuntos(<FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim fecha As Date
            Dim endPoint As String = "sync/getVentaPuntos/" & fechaTxt & "/" & token

            Dim req As HttpContext = HttpContext.Current
            Dim ipAddress As String = req.Request.UserHostAddress

            Dim retToken = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not retToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endPoint, "El token es inválido"))
            End If

            ' The value parsed from fechaTxt is replaced on the next line by midnight of the
            ' current server day. The query below therefore always uses the start of today as its
            ' cutoff, whatever the client sends.
            fecha = DateFromWebApp(fechaTxt)
            fecha = New DateTime(Now.Year, Now.Month, Now.Day)

            Dim dbVentasPuntos As DbSet(Of AlraTec.PoS.ClassLibrary.VentaPuntos)
            dbVentasPuntos = _dbEntities.VentaPuntos

            ' Creation and edit dates match on or after the cutoff, while Fecha and FechaSync
            ' match only strictly after it. A row is sent if any one of the four matches: with
            ' today 00:00 as cutoff, a row created yesterday but synced today at 09:00 is sent.
            Dim query = From v As AlraTec.PoS.ClassLibrary.VentaPuntos In dbVentasPuntos
                        Where v.FechaCreacion >= fecha Or v.FechaEdicion >= fecha Or v.Fecha > fecha Or v.FechaSync > fecha
            ' Unlike the hosting variant, this projection also carries FechaEdicion and
            ' UsuarioEdicion.
            Dim dbVentas = query _
                .Select(Function(v) New VentaPuntosModel With {
                        .IdVentaPuntos = v.IdVentaPuntos,
                        .Folio = v.Folio,
                        .Fecha = v.Fecha,
                        .Ticket = v.Ticket,
                        .IdSucursal = v.IdSucursal,
                        .IdProducto = v.IdProducto,
                        .CodigoProducto = v.CodigoProducto,
                        .Cantidad = v.Cantidad,
                        .PrecioPublico = v.PrecioPublico,
                        .Subtotal = v.Subtotal,
                        .IdUsuarioWeb = v.IdUsuarioWeb,
                        .FolioUsuarioWeb = v.FolioUsuarioWeb,
                        .PuntosAcumulados = v.PuntosAcumulados,
                        .PuntosCanjeados = v.PuntosCanjeados,
                        .IdTipoVenta = v.IdTipoVenta,
                        .AbonoDirecto = v.AbonoDirecto,
                        .Observaciones = v.Observaciones,
                        .FechaCreacion = v.FechaCreacion,
                        .UsuarioCreacion = v.UsuarioCreacion,
                        .FechaEdicion = v.FechaEdicion,
                        .UsuarioEdicion = v.UsuarioEdicion
            }).ToList()

            Return Request.CreateResponse(HttpStatusCode.OK, dbVentas)
        End Function


        ''' <summary>
        ''' Builds and saves an automatic Pedido for idSucursal dated today. It picks the season and
        ''' level from the branch's SucursalPedido row, gets the product list from PedidoController
        ''' and orders each suggested quantity. It then saves the order and its products and writes
        ''' a Log row. Success and failure both return 202 Accepted, so callers must read the body,
        ''' "OK:" plus the folio or the exception text, to tell them apart.
        ''' </summary>
        <HttpPost>
        <HttpOptions>
        <Route("sync/updateNewPedido/{idSucursal}/{token}")>
        Public Function updateNewPedido(<FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim endPoint As String = "sync/updateNewPedido/" & idSucursal & "/" & token

            Dim req As HttpContext = HttpContext.Current
            Dim ipAddress As String = req.Request.UserHostAddress

            Dim retToken = GlobalFunctions.ValidateToken(token, True, ipAddress)
            If Not retToken.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endPoint, "El token es inválido"))
            Else
                Dim response As String = "OK"
                Try
                    Dim pedidoController As New PedidoController

                    ' Only IdSucursal is set here. Date, season, level and products are filled in
                    ' below before the model goes to savePedido.
                    Dim p As PedidoSaveModel = New PedidoSaveModel With {.IdSucursal = idSucursal}

                    ' Fecha and FechaTxt both hold today at midnight on the server clock. FechaTxt
                    ' is the eight-digit year, month, day text of that date.
                    p.Fecha = New DateTime(Now.Year, Now.Month, Now.Day)
                    p.FechaTxt = New DateTime(Now.Year, Now.Month, Now.Day).ToString("yyyyMMdd")

                    ' If no SucursalPedido row exists for the branch, sucursal is Nothing and the
                    ' next line throws. The Catch then returns the exception message with status
                    ' 202.
                    Dim sucursal = _dbEntities.SucursalPedido.Where(Function(c) c.IdSucursal = idSucursal).Select(Function(c) c).FirstOrDefault
                    Dim temporada As String = sucursal.IdTipoTemporada
                    Dim nivel As String = ""
                    ' The level is read from the column for today's weekday in the branch's
                    ' season, compared without regard to case. On a Tuesday, season "Alta" takes
                    ' Alta_Mar, "BAJA" takes Baja_Mar, and any other text leaves the level empty.
                    ' A season of Nothing makes ToLower throw, which ends in the Catch.
                    Select Case Today.DayOfWeek
                        Case DayOfWeek.Monday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Lun, If(temporada.ToLower = "alta", sucursal.Alta_Lun, ""))
                        Case DayOfWeek.Tuesday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Mar, If(temporada.ToLower = "alta", sucursal.Alta_Mar, ""))
                        Case DayOfWeek.Wednesday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Mie, If(temporada.ToLower = "alta", sucursal.Alta_Mie, ""))
                        Case DayOfWeek.Thursday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Jue, If(temporada.ToLower = "alta", sucursal.Alta_Jue, ""))
                        Case DayOfWeek.Friday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Vie, If(temporada.ToLower = "alta", sucursal.Alta_Vie, ""))
                        Case DayOfWeek.Saturday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Sab, If(temporada.ToLower = "alta", sucursal.Alta_Sab, ""))
                        Case DayOfWeek.Sunday
                            nivel = If(temporada.ToLower = "baja", sucursal.Baja_Dom, If(temporada.ToLower = "alta", sucursal.Alta_Dom, ""))
                    End Select
                    p.IdTemporada = temporada
                    p.IdNivel = nivel

                    ' The product list arrives with its suggested quantities already worked out
                    ' for this season and level; only the fields needed for saving are copied.
                    Dim allProds As List(Of ProductoPedidoModel) = pedidoController.getAllProductos2(idSucursal, 0, temporada, nivel, "")
                    p.AllProductos = New List(Of ProductoSaveModel)
                    For Each pr As ProductoPedidoModel In allProds
                        ' Each product's ordered quantity is set equal to its suggested quantity,
                        ' so the automatic order takes the suggestion as it is.
                        p.AllProductos.Add(New ProductoSaveModel With {
                            .IdProducto = pr.IdProducto,
                            .CodigoProducto = pr.CodigoProducto,
                            .CantidadExistencias = pr.CantidadExistencias,
                            .CantidadMax = pr.CantidadMax,
                            .CantidadPedidoSugerido = pr.CantidadPedidoSugerido,
                            .CantidadPedido = pr.CantidadPedidoSugerido
                        })
                    Next

                    ' savePedido must run first, because saveProductos receives the saved Pedido
                    ' it returns.
                    Dim dbPedido As Pedido = pedidoController.savePedido(p, token)
                    Dim retProd As List(Of ProductoPedidoModel) = pedidoController.saveProductos(p, dbPedido, token)

                    ' IP and user come from reading the token again without the address check, and
                    ' Equipo is filled with the same IP.
                    Dim l As New Log
                    l.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                    l.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                    l.Fecha = GlobalFunctions.MexicoTime(Now)
                    l.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    l.TipoItem1 = "Pedido"
                    ' Item1 needs dbPedido.IdPedido, so the log can only be built after savePedido
                    ' returns.
                    l.Item1 = dbPedido.IdPedido
                    l.TipoItem2 = "Sucursal"
                    l.Item2 = p.SucursalTxt
                    l.TipoItem3 = "Fecha"
                    l.Item3 = p.FechaTxt
                    l.Detalle = "SE GUARDO UN PEDIDO AUTOMATICO"
                    _dbEntities.Log.Add(l)

                    ' Persists the Log row added above, together with any other pending changes on
                    ' _dbEntities.
                    _dbEntities.SaveChanges()

                    ' A folio of 1520, for example, gives the body "OK:1520".
                    response = "OK:" & dbPedido.Folio

                    Return Request.CreateResponse(HttpStatusCode.Accepted, response)
                Catch ex As Exception
                    ' The exception is flattened to text by LogError and returned with the same
                    ' 202 status as success.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            End If
        End Function

        ''' <summary>
        ''' Builds one message from the exception and at most two levels of InnerException, joined
        ''' by " &gt;&gt; ", and writes it nowhere. Outer "A" wrapping "B" wrapping "C" wrapping "D"
        ''' yields "A &gt;&gt; B &gt;&gt; C", and "D" is dropped.
        ''' </summary>
        Private Function LogError(ByVal ex As Exception) As String
            Dim msg As String = ex.Message
            If ex.InnerException IsNot Nothing Then
                msg = msg & " >> " & ex.InnerException.Message
            End If
            ' AndAlso stops the second level from being read when the first inner exception is
            ' Nothing.
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException IsNot Nothing Then
                msg = msg & " >> " & ex.InnerException.InnerException.Message
            End If
            Return msg
        End Function

    End Class
End Namespace
