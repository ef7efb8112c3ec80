' Returns a branch's online sales that have not been synced, each with its cart and cart items,
' and copies any of those carts or items that the default database lacks into it, keeping their
' original keys. Control runs in order: token check, date parse, one query for the sales, then per
' sale a query for its cart, a query for its items, and the insert step. Reads use one context on
' a named connection. Each sale gets a second context for existence checks and inserts, and a cart
' is always written before its items. The list of sales is built first, filled in inside the loop,
' and then returned.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.SqlClient
Imports System.Web
Imports AlraTec.PoS.CFDI_v4
Imports Flurl.Http
Imports Newtonsoft.Json

Namespace Controllers
Partial Public Class SyncController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Returns the branch's online sales ("VeL") dated on or after fechaTxt whose Sync is not True,
    ''' each with its cart and cart items. Any cart or item missing from the database behind the
    ''' parameterless AlraTecPoSEntities is inserted there with its original key. If nothing
    ''' matches, the response is 200 with an empty list.
    ''' </summary>
    <HttpGet()>
    <Route("sync/getAllVentaEnLinea/{idSucursal}/{fechaTxt}/{token}")>
    Function getAllVentaEnLinea(<FromUri()> ByVal idSucursal As String, <FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        Dim fecha As Date
        ' Rebuilds the request route from the actual argument values so that the error payload
        ' names the exact call that failed; it is used only in the unauthorized response.
        Dim pr As String = "sync/getAllVentaEnLinea/" + idSucursal + "/" + fechaTxt + "/" + token
        ' The caller's address goes into token validation together with the token; nothing else in
        ' this method uses it.
        Dim ip As String = HttpContext.Current.Request.UserHostAddress

        Dim ValidateTokenModel As TokenModel = GlobalFunctions.ValidateToken(token, True, ip)

        ' A rejected token returns 401 before the date is parsed and before any database is
        ' opened, so nothing is read or written for that request.
        If Not ValidateTokenModel.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, pr, "El token es inválido"))
        End If

        ' The parsed date is the inclusive lower bound of the sales query; a sale dated exactly at
        ' this instant is included.
        fecha = GlobalFunctions.DateFromWebApp(fechaTxt)

        ' Reads come from the "AlraTecWebCnx" connection. The existence checks and inserts below
        ' use db1, which is built without that name.
        Using db As New AlraTecPoSEntities("AlraTecWebCnx")
        ' 5 * 60 gives a 300-second command timeout. It applies only to commands issued through
        ' this read context; db1 below keeps its own default.
        db.Database.CommandTimeout = 5 * 60
        ' Filters on sale type "VeL", on the branch, on date, and on Sync being null or False, and
        ' sorts by IdVenta so the response is in ascending id order. Id and IdVenta both carry the
        ' same key. Coordinates are converted through Double to String. ToList materializes every
        ' matching sale before the loop, so the per-sale queries below do not run while this
        ' reader is still open on the same context.
        Dim VentaEnLineaColl As List(Of VentaEnLineaModel) = (From v In db.Venta
                                                              Where v.IdTipoVenta = "VeL" And v.Fecha >= fecha And v.IdSucursal = idSucursal And (v.Sync = Nothing Or v.Sync = False)
                                                              Order By v.IdVenta
                                                              Select New VentaEnLineaModel With {
                                                                  .Id = v.IdVenta,
                                                                  .IdVenta = v.IdVenta,
                                                                  .Fecha = v.Fecha,
                                                                  .IdSucursal = v.IdSucursal,
                                                                  .Ticket = v.Ticket,
                                                                  .Cantidad = v.Cantidad,
                                                                  .DescuentoMonto = v.DescuentoMonto,
                                                                  .IEPSMonto = v.IEPSMonto,
                                                                  .IEPSPorcentaje = v.IEPSPorcentaje,
                                                                  .IVAMonto = v.IVAMonto,
                                                                  .IVAPorcentaje = v.IVAPorcentaje,
                                                                  .SubtotalAntesDeImpuestos = v.SubtotalAntesDeImpuestos,
                                                                  .Total = v.Total,
                                                                  .Cobrado = v.Cobrado,
                                                                  .IdStatus = v.IdStatus,
                                                                  .IdCarrito = v.IdCarrito,
                                                                  .IdPaypal = v.IdPayPal,
                                                                  .IdTipoPedido = v.IdTipoPedido,
                                                                  .Domicilio = v.Domicilio,
                                                                  .UserLatitude = CStr(CDbl(v.UserLatitude)),
                                                                  .UserLongitude = CStr(CDbl(v.UserLongitude)),
                                                                  .Municipio = v.Municipio,
                                                                  .IdStatusVentaWeb = v.IdStatusVentaWeb,
                                                                  .NombreCliente = v.NombreCliente,
                                                                  .MotivoCancelacion = v.MotivoCancelacion,
                                                                  .IdTipoVenta = v.IdTipoVenta,
                                                                  .IdAlmacenOrigen = v.IdAlmacenOrigen,
                                                                  .Partidas = v.Partidas,
                                                                  .Facturado = v.Facturado,
                                                                  .Uber = v.Uber,
                                                                  .Rappi = v.Rappi,
                                                                  .Didi = v.Didi,
                                                                  .Vale = v.Vale,
                                                                  .AppVersion = v.AppVersion,
                                                                  .WebAPIServerURL = v.WebAPIServerURL,
                                                                  .WebAPIServerVersion = v.WebAPIServerVersion,
                                                                  .DBServer = v.DBServer,
                                                                  .DBServerVersion = v.DBServerVersion,
                                                                  .WebAPILocalURL = v.WebAPILocalURL,
                                                                  .WebAPILocalVersion = v.WebAPILocalVersion,
                                                                  .DBLocal = v.DBLocal,
                                                                  .DBLocalVersion = v.DBLocalVersion,
                                                                  .DeviceUUID = v.DeviceUUID,
                                                                  .DeviceManufacturer = v.DeviceManufacturer,
                                                                  .DeviceModel = v.DeviceModel,
                                                                  .DeviceOS = v.DeviceOS,
                                                                  .DeviceOSVersion = v.DeviceOSVersion,
                                                                  .DevicePlatform = v.DevicePlatform,
                                                                  .DeviceIPAddressPublic = v.DeviceIPAddressPublic,
                                                                  .DeviceScreenResolution = v.DeviceScreenResolution,
                                                                  .DeviceLat = v.DeviceLat,
                                                                  .DeviceLng = v.DeviceLng,
                                                                  .BrowserName = v.BrowserName,
                                                                  .BrowserVersion = v.BrowserVersion,
                                                                  .FechaCreacion = v.FechaCreacion,
                                                                  .UsuarioCreacion = v.UsuarioCreacion
                                                              }).ToList

        ' Each pass mutates r in place. The cart, item count and item list set here are what the
        ' caller receives, because the same list is returned at the end.
        For Each r As VentaEnLineaModel In VentaEnLineaColl
            ' Single requires exactly one cart with the sale's IdCarrito in the read database. If
            ' there is none, or more than one, it throws, and the exception leaves the method, so
            ' one such sale makes the whole request fail with no response list.
            r.Carrito = (From c In db.Carrito
                         Where c.IdCarrito = r.IdCarrito
                         Select New CarritoModel With {
                             .IdCarrito = c.IdCarrito,
                             .IdTipoPedido = c.IdTipoPedido,
                             .Fecha = c.Fecha,
                             .IdStatus = c.IdStatus,
                             .IdSucursal = c.IdSucursal,
                             .FechaCreacion = c.FechaCreacion,
                             .FechaEdicion = c.FechaEdicion,
                             .DeviceUUID = c.DeviceUUID,
                             .Token = c.Token
                         }).Single

            ' Collects every item of the sale's cart. The list serves two purposes: it is attached
            ' to the response, and it drives the item inserts further down. IdProductoWeb is
            ' converted to Integer in the projection.
            Dim CarritoProductoColl As List(Of CarritoProductoModel) = (From a In db.CarritoProducto
                                                                        Where a.IdCarrito = r.IdCarrito
                                                                        Select New CarritoProductoModel With {
                                                                                .IdCarritoProducto = a.IdCarritoProducto,
                                                                                .IdCarrito = a.IdCarrito,
                                                                                .Fecha = a.Fecha,
                                                                                .IdSucursal = a.IdSucursal,
                                                                                .IdProductoWeb = CInt(a.IdProductoWeb),
                                                                                .CodigoProducto = a.CodigoProducto,
                                                                                .Cantidad = a.Cantidad,
                                                                                .IdTamano = a.IdTamano,
                                                                                .PrecioPublico = a.PrecioPublico,
                                                                                .DescuentoMontoTotal = a.DescuentoMontoTotal,
                                                                                .DescuentoPorcentaje = a.DescuentoPorcentaje,
                                                                                .IEPSMonto = a.IEPSMonto,
                                                                                .IEPSPorcentaje = a.IEPSPorcentaje,
                                                                                .IVAMonto = a.IVAMonto,
                                                                                .IVAPorcentaje = a.IVAPorcentaje,
                                                                                .SubtotalAntesDeImpuestos = a.SubtotalAntesDeImpuestos,
                                                                                .Subtotal = a.Subtotal,
                                                                                .FechaCreacion = a.FechaCreacion,
                                                                                .MensajeTarjeta = a.MensajeTarjeta,
                                                                                .UsuarioCreacion = a.UsuarioCreacion
                                                                             }).ToList

            ' Partidas is overwritten only when items exist. For example, a sale stored with
            ' Partidas 3 whose cart has 2 items is returned with 2. A cart with no items leaves
            ' the stored value unchanged and adds nothing to AllCarritoProductos.
            If CarritoProductoColl.Count > 0 Then
                r.Partidas = CarritoProductoColl.Count
                r.AllCarritoProductos.AddRange(CarritoProductoColl)
            End If

            ' A new context from the parameterless constructor is created for each sale and
            ' disposed after that sale's cart and items are handled. The existence checks
            ' therefore look at that database, not at the one the sales were read from.
            Using db1 As New AlraTecPoSEntities
            ' SingleOrDefault returns Nothing only when no cart row has this id, and only then is
            ' the cart inserted. If two rows share the id, it throws instead.
            If (From c In db1.Carrito Where c.IdCarrito = r.IdCarrito Select c).SingleOrDefault Is Nothing Then
                ' The transaction holds the three commands on one connection, so the
                ' IDENTITY_INSERT setting and the insert run in the same session.
                Using trans = db1.Database.BeginTransaction
                    ' The statement writes the key explicitly, so the copied cart keeps the same
                    ' IdCarrito as the source row. FechaEdicion is read into the model but is not
                    ' part of this insert.
                    Dim sql As String = "INSERT INTO [Carrito]
                                                   ([IdCarrito]
                                                          ,[IdTipoPedido]
                                                          ,[Fecha]
                                                          ,[IdStatus]
                                                          ,[IdSucursal]
                                                          ,[FechaCreacion]
                                                          ,[DeviceUUID]
                                                          ,[Token])
                                                VALUES
                                                          (@IdCarrito
                                                          ,@IdTipoPedido
                                                          ,@Fecha
                                                          ,@IdStatus
                                                          ,@IdSucursal
                                                          ,@FechaCreacion
                                                          ,@DeviceUUID
                                                          ,@Token)"

                    Dim sqlParams As New List(Of SqlParameter)

                    ' Every value passes through DBNullIfNothing before binding. ADO.NET treats a
                    ' SqlParameter whose Value is Nothing as not supplied, so a bare Nothing would
                    ' make the command fail.
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@IdCarrito", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.IdCarrito)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@IdTipoPedido", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.IdTipoPedido)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@Fecha", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.Fecha)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@IdStatus", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.IdStatus)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@IdSucursal", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.IdSucursal)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@FechaCreacion", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.FechaCreacion)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@DeviceUUID", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.DeviceUUID)})
                    sqlParams.Add(New SqlParameter With {.ParameterName = "@Token", .Value = GlobalFunctions.DBNullIfNothing(r.Carrito.Token)})

                    ' An explicit value for an identity column is only accepted while
                    ' IDENTITY_INSERT is ON for that table. It is switched OFF again straight
                    ' after the insert because SQL Server allows only one table per session to
                    ' have it ON, and the item inserts below switch it on for CarritoProducto.
                    db1.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Carrito] ON")
                    db1.Database.ExecuteSqlCommand(sql, sqlParams.ToArray)
                    db1.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [Carrito] OFF")
                    ' Commit runs only after all three commands succeed. If any of them throws,
                    ' the Using disposes the transaction without committing, which rolls the
                    ' insert back, and the exception ends the request.
                    trans.Commit()
                End Using
            End If

            ' This loop runs whether or not the cart was just inserted. For a cart that already
            ' existed, only the items missing from it are added. The cart insert above comes
            ' first, so an item is not written before its parent cart row exists.
            For Each Item In CarritoProductoColl
                ' One existence query per item. The check uses IdCarritoProducto alone, so an item
                ' row that is already present is skipped even if its other columns differ.
                If (From c In db1.CarritoProducto Where c.IdCarritoProducto = Item.IdCarritoProducto Select c).SingleOrDefault Is Nothing Then
                    Using trans = db1.Database.BeginTransaction
                        ' As with the cart, IdCarritoProducto is written explicitly so the copied
                        ' row keeps its source key. IdCarrito links the item to the cart handled
                        ' just above.
                        Dim sql As String = "INSERT INTO [CarritoProducto]
                                                           ([IdCarritoProducto]
                                                          ,[IdCarrito]
                                                          ,[Fecha]
                                                          ,[IdSucursal]
                                                          ,[IdProductoWeb]
                                                          ,[CodigoProducto]
                                                          ,[Cantidad]
                                                          ,[IdTamano]
                                                          ,[PrecioPublico]
                                                          ,[FechaCreacion]
                                                          ,[UsuarioCreacion]
                                                          ,[IEPSMonto]
                                                          ,[IEPSPorcentaje]
                                                          ,[Subtotal]
                                                          ,[SubtotalAntesDeImpuestos]
                                                          ,[IVAMonto]
                                                          ,[IVAPorcentaje]
                                                          ,[DescuentoMontoTotal]
                                                          ,[DescuentoPorcentaje]
                                                          ,[MensajeTarjeta])
                                                     VALUES
                                                           (@IdCarritoProducto
                                                            ,@IdCarrito
                                                            ,@Fecha
                                                            ,@IdSucursal
                                                            ,@IdProductoWeb
                                                            ,@CodigoProducto
                                                            ,@Cantidad
                                                            ,@IdTamano
                                                            ,@PrecioPublico
                                                            ,@FechaCreacion
                                                            ,@UsuarioCreacion
                                                            ,@IEPSMonto
                                                            ,@IEPSPorcentaje
                                                            ,@Subtotal
                                                            ,@SubtotalAntesDeImpuestos
                                                            ,@IVAMonto
                                                            ,@IVAPorcentaje
                                                            ,@DescuentoMontoTotal
                                                            ,@DescuentoPorcentaje
                                                            ,@MensajeTarjeta
                                                            )"

                        ' Fresh parameter list per item; SqlParameter objects are not reused
                        ' across commands here.
                        Dim sqlParams As New List(Of SqlParameter)

                        ' Same conversion as for the cart parameters. A zero or empty value is
                        ' bound as is, and only Nothing becomes a database null.
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IdCarritoProducto", .Value = GlobalFunctions.DBNullIfNothing(Item.IdCarritoProducto)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IdCarrito", .Value = GlobalFunctions.DBNullIfNothing(Item.IdCarrito)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@Fecha", .Value = GlobalFunctions.DBNullIfNothing(Item.Fecha)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IdSucursal", .Value = GlobalFunctions.DBNullIfNothing(Item.IdSucursal)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IdProductoWeb", .Value = GlobalFunctions.DBNullIfNothing(Item.IdProductoWeb)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@CodigoProducto", .Value = GlobalFunctions.DBNullIfNothing(Item.CodigoProducto)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@Cantidad", .Value = GlobalFunctions.DBNullIfNothing(Item.Cantidad)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IdTamano", .Value = GlobalFunctions.DBNullIfNothing(Item.IdTamano)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@PrecioPublico", .Value = GlobalFunctions.DBNullIfNothing(Item.PrecioPublico)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@FechaCreacion", .Value = GlobalFunctions.DBNullIfNothing(Item.FechaCreacion)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@UsuarioCreacion", .Value = GlobalFunctions.DBNullIfNothing(Item.UsuarioCreacion)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IEPSMonto", .Value = GlobalFunctions.DBNullIfNothing(Item.IEPSMonto)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IEPSPorcentaje", .Value = GlobalFunctions.DBNullIfNothing(Item.IEPSPorcentaje)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@Subtotal", .Value = GlobalFunctions.DBNullIfNothing(Item.Subtotal)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@SubtotalAntesDeImpuestos", .Value = GlobalFunctions.DBNullIfNothing(Item.SubtotalAntesDeImpuestos)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IVAMonto", .Value = GlobalFunctions.DBNullIfNothing(Item.IVAMonto)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@IVAPorcentaje", .Value = GlobalFunctions.DBNullIfNothing(Item.IVAPorcentaje)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@DescuentoMontoTotal", .Value = GlobalFunctions.DBNullIfNothing(Item.DescuentoMontoTotal)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@DescuentoPorcentaje", .Value = GlobalFunctions.DBNullIfNothing(Item.DescuentoPorcentaje)})
                        sqlParams.Add(New SqlParameter With {.ParameterName = "@MensajeTarjeta", .Value = GlobalFunctions.DBNullIfNothing(Item.MensajeTarjeta)})

                        ' ON, insert, OFF, in the same order and for the same reason as for
                        ' Carrito. Leaving the setting ON would block the next sale's cart insert
                        ' in the same session.
                        db1.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [CarritoProducto] ON")
                        db1.Database.ExecuteSqlCommand(sql, sqlParams.ToArray)
                        db1.Database.ExecuteSqlCommand("SET IDENTITY_INSERT [CarritoProducto] OFF")

                        ' Each item has its own transaction. If a later item fails, items already
                        ' committed for this cart, and the cart itself, stay in place, and the
                        ' exception ends the request.
                        trans.Commit()
                    End Using
                End If

            Next
            End Using

        Next

        ' The response is built from model objects rather than tracked entities, so closing the
        ' read context when the Using ends does not affect them. Nothing in this method updates
        ' Venta.Sync, so the same sales match again on the next call with the same date, and their
        ' carts and items are then found and skipped rather than inserted twice.
        Return Request.CreateResponse(HttpStatusCode.OK, VentaEnLineaColl.ToList)
        End Using

    End Function

End Class
End Namespace
