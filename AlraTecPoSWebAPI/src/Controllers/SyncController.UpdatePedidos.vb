Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Data.Entity
Imports System.Web

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Receives one branch's batch of tag receipts, orders and order lines, and writes them
        ''' into the warehouse database in a single request. After the token check, tags are updated
        ''' and saved first. Then each order is either created together with its lines, or, if it
        ''' already exists, only its status and reception fields are refreshed. Finally a per-branch
        ''' "SendPedido" sync timestamp and a general log entry are written through _dbEntities
        ''' rather than the local dbEntities. Apart from an invalid token (401), every path answers
        ''' 202 Accepted, so callers must read the body ("OK", "-" or the LogError result) to tell
        ''' success from failure.
        ''' </summary>
        <System.Web.Http.HttpPost, System.Web.Http.HttpOptions, Route("sync/updatePedidos/{idSucursal}/{token}")>
        Public Function updatePedidos(<FromBody> ByVal allItems As AllPedidosSyncModel2, <FromUri> ByVal idSucursal As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' A missing body, as an OPTIONS request would send, skips all work and answers "-".
            If allItems IsNot Nothing Then
                ' Used only as context in the error payload.
                Dim endpoint As String = "sync/updatePedidos/" & idSucursal & "/" & token
                Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
                ' The token is checked together with the caller's IP address, and this is the only
                ' path that returns a status other than 202.
                If ValidateToken(token, True, ipAddress).Valido() = False Then

                    Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, endpoint, "El token es inválido"))

                Else
                    Dim resultOK As String = "OK"

                    Try
                        Using dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities("AlraTecAlmacenCnx")
                        ' The timeout is in seconds; 300 leaves room for large batches.
                        dbEntities.Database.CommandTimeout = 300

                        ' All referenced tags are loaded in one query, and later matching happens
                        ' in memory. Distinct keeps the Contains list short when a tag repeats.
                        Dim listOfTags = allItems.AllTags.Select(Function(a) a.IdTag).Distinct.ToList
                        Dim tagsToUpdate As List(Of Tag) = (From t As Tag In dbEntities.Tag Where listOfTags.Contains(t.IdTag) Select t).ToList

                        For Each tag As TagSyncModel2 In allItems.AllTags
                            ' Tags absent from the database are skipped silently. If a tag appears
                            ' twice in AllTags, the later entry overwrites the earlier one.
                            Dim tagToUpdate As Tag = (From t As Tag In tagsToUpdate Where t.IdTag = tag.IdTag Select t).SingleOrDefault
                            If tagToUpdate IsNot Nothing Then
                                tagToUpdate.RecepcionEnSucursal = tag.RecepcionEnSucursal
                                tagToUpdate.CantidadRecibidaEnSucursal = tag.CantidadRecibidaEnSucursal
                                tagToUpdate.FechaRecepcion = DateTimeFromWebApp(tag.FechaRecepcionTxt)
                                tagToUpdate.UsuarioRecepcion = tag.UsuarioRecepcion
                                tagToUpdate.Sync = True
                                tagToUpdate.FechaSync = MexicoTime(Now)
                            End If
                        Next
                        ' Tag changes are committed before orders are touched, so a later failure
                        ' in the order loop does not undo them.
                        dbEntities.SaveChanges()

                        For Each pedido In allItems.AllPedidos
                            ' VB's And binds tighter than Or. A "UNK" order is matched by the
                            ' warehouse IdPedido, and a "SUC" order by IdSync; both are restricted
                            ' to the URL's branch. Any other type matches nothing and is always
                            ' created. For example, "SUC" with IdPedido 57 finds the branch row
                            ' whose IdSync is 57. If two rows match, SingleOrDefault throws.
                            Dim pedidoToUpdate As Pedido = (From p As Pedido In dbEntities.Pedido Where (pedido.IdTipoPedido = "UNK" And p.IdPedido = pedido.IdPedido Or pedido.IdTipoPedido = "SUC" And p.IdSync = pedido.IdPedido) And p.IdSucursal = idSucursal Select p).SingleOrDefault

                            If pedidoToUpdate Is Nothing Then
                                ' no existe el pedido, hay que crearlo y crear sus correspondientes pedidoProductos
                                pedidoToUpdate = New Pedido
                                ' sync
                                pedidoToUpdate.IdSync = pedido.IdPedido
                                pedidoToUpdate.Folio = pedido.Folio
                                pedidoToUpdate.IdTipoPedido = pedido.IdTipoPedido
                                pedidoToUpdate.Fecha = DateTimeFromWebApp(pedido.FechaTxt)
                                ' The parsed date is moved forward one day, so a FechaTxt that
                                ' parses to the 10th is stored as the 11th.
                                pedidoToUpdate.Fecha = Convert.ToDateTime(pedidoToUpdate.Fecha).AddDays(1)
                                ' The branch comes from the payload, not the URL. A later resend
                                ' finds this row only if the two agree.
                                pedidoToUpdate.IdSucursal = pedido.IdSucursal
                                pedidoToUpdate.IdStatus = pedido.IdStatus
                                pedidoToUpdate.EnArmado = False
                                pedidoToUpdate.Armado = False
                                pedidoToUpdate.EnTraspaso_Ant_Tunel = False
                                pedidoToUpdate.EnTraspaso_Ant_Aduana = False
                                pedidoToUpdate.Enviado = False
                                pedidoToUpdate.IdTipoTemporada = pedido.IdTemporada
                                pedidoToUpdate.IdTipoNivel = pedido.IdNivel
                                pedidoToUpdate.Comentarios = pedido.Comentarios
                                pedidoToUpdate.FechaCreacion = DateTimeFromWebApp(pedido.FechaCreacionTxt)
                                pedidoToUpdate.UsuarioCreacion = pedido.UsuarioCreacion
                                pedidoToUpdate.Sync = True
                                pedidoToUpdate.FechaSync = MexicoTime(Now)

                                dbEntities.Pedido.Add(pedidoToUpdate)

                                ' Saving now assigns the new IdPedido, which the lines below need
                                ' as their foreign key.
                                dbEntities.SaveChanges()

                                ' ahora los productos por armar
                                Dim productos As List(Of PedidoProductoSyncModel2) = allItems.AllPedidosProductos.Where(Function(p) p.IdPedido = pedido.IdPedido).Select(Function(p) p).ToList
                                ' Lines are selected by the branch-side IdPedido from the payload,
                                ' before it is remapped to the warehouse id.
                                For Each producto In productos
                                    ' An existing line with the same IdSync in this branch is
                                    ' reused, so resending a line updates it instead of
                                    ' duplicating it.
                                    Dim pedidoProducto As PedidoProducto = (From p As PedidoProducto In dbEntities.PedidoProducto Where p.IdSync = producto.IdPedidoProducto And p.Pedido.IdSucursal = idSucursal Select p).SingleOrDefault

                                    If pedidoProducto Is Nothing Then

                                        pedidoProducto = New PedidoProducto
                                        dbEntities.PedidoProducto.Add(pedidoProducto)

                                    End If

                                    With pedidoProducto
                                        .IdSync = producto.IdPedidoProducto
                                        .IdPedido = pedidoToUpdate.IdPedido
                                        .IdSucursal = producto.IdSucursal
                                        .Fecha = DateTimeFromWebApp(producto.FechaTxt)
                                        ' The same one-day shift is applied as for the order date.
                                        .Fecha = Convert.ToDateTime(pedidoProducto.Fecha).AddDays(1)
                                        ' obtener el IdProducto a partir del código
                                        Try
                                            Dim SQL As String = "SELECT idProducto FROM producto WHERE codigo = {0}"
                                            ' {0} is passed as a query parameter. Single throws on
                                            ' zero or several matches, and that error is rethrown
                                            ' with the product code in the message. It reaches the
                                            ' outer Catch, while everything saved earlier stays
                                            ' saved.
                                            .IdProducto = dbEntities.Database.SqlQuery(Of Integer)(SQL, producto.CodigoProducto).Single
                                        Catch ex As Exception
                                            Throw (New Exception("No existe producto: " & producto.CodigoProducto & " en la base de datos de almacén"))
                                        End Try
                                        .CodigoProducto = producto.CodigoProducto
                                        .CantidadExistencias = producto.CantidadExistencias
                                        .CantidadMax = producto.CantidadMax
                                        .CantidadPedidoSugerido = producto.CantidadPedidoSugerido
                                        .Cantidad = producto.Cantidad
                                        .EnArmado = False
                                        .Armado = False
                                        ' Assembly and transfer progress always start at zero for
                                        ' a newly synced line.
                                        .CantidadArmado = 0
                                        .EnTraspaso = False
                                        .Enviado = False
                                        .CantidadTraspaso = 0
                                        .IdStatus = producto.IdStatus
                                        .FechaCreacion = DateTimeFromWebApp(producto.FechaCreacionTxt)
                                        .UsuarioCreacion = producto.UsuarioCreacion
                                        .Orden = producto.Orden
                                        .OrdenTxt = producto.OrdenTxt
                                        .Sync = True
                                        .FechaSync = MexicoTime(Now)
                                    End With

                                    ' Each line is saved on its own, so a failure partway through
                                    ' leaves the order and its earlier lines stored.
                                    dbEntities.SaveChanges()

                                Next

                            Else  ' ya existe el pedido, cambiar de estatus y recibido del tag y hacer el sync
                                With pedidoToUpdate
                                    ' solo debe de cambiarle el status, fecha recepción y usuario recepción
                                    .IdStatus = pedido.IdStatus
                                    ' In VB, Nothing also equals "", so a missing or empty date
                                    ' clears FechaRecepcion. Any other text is parsed with
                                    ' DateTimeFromWebAPI.
                                    If pedido.FechaRecepcionTxt = "" Then
                                        .FechaRecepcion = Nothing
                                    Else
                                        .FechaRecepcion = DateTimeFromWebAPI(pedido.FechaRecepcionTxt)
                                    End If
                                    .UsuarioRecepcion = pedido.UsuarioRecepcion
                                    .Sync = True
                                    .FechaSync = Now
                                End With

                            End If

                        Next

                        ' Commits the status and reception changes made to existing orders.
                        dbEntities.SaveChanges()

                        Dim logSyncSendPedido As LogSync
                        ' One LogSync row is kept per branch for the item "SendPedido". It is
                        ' created on the first sync and only its date is overwritten afterwards.
                        logSyncSendPedido = (From l As LogSync In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "SendPedido" Select l).FirstOrDefault
                        If logSyncSendPedido Is Nothing Then
                            logSyncSendPedido = New LogSync
                            _dbEntities.LogSync.Add(logSyncSendPedido)
                        End If
                        logSyncSendPedido.IdSucursal = idSucursal
                        logSyncSendPedido.Fecha = MexicoTime(Now)
                        logSyncSendPedido.Item = "SendPedido"
                        _dbEntities.SaveChanges()

                        '' actualizar bitácora general
                        Dim oSucursal As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single
                        ' The branch lookup just above uses Single, so an unknown idSucursal
                        ' throws and returns the error response after all sync data has already
                        ' been saved.
                        Dim log As New Log
                        ' ValidateToken is called again without an IP to read the token's stored
                        ' IP and user. Equipo gets the token's IP, while IP gets the request
                        ' address.
                        log.Equipo = ValidateToken(token, False, "").IP
                        log.IP = HttpContext.Current.Request.UserHostAddress
                        log.Fecha = MexicoTime(Now)
                        log.Usuario = ValidateToken(token, False, "").Usuario
                        log.TipoItem1 = "Sync"
                        log.Item1 = "Sucursal: " & oSucursal.IdSucursal & " - " & oSucursal.Nombre
                        log.Detalle = "SYNC: PEDIDOS / TAGS"
                        _dbEntities.Log.Add(log)

                        _dbEntities.SaveChanges()

                        ' Returning inside Using still disposes dbEntities.
                        Return Request.CreateResponse(HttpStatusCode.Accepted, resultOK)
                        End Using
                    Catch ex As Exception
                        ' Failures also answer 202, with the LogError result as the body in place
                        ' of "OK".
                        Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                    End Try
                End If
            Else
                Return Request.CreateResponse(HttpStatusCode.Accepted, "-")
            End If
        End Function

    End Class
End Namespace
