Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Namespace Controllers
Partial Public Class PedidoController
    Inherits System.Web.Http.ApiController


    ''' <summary>
    ''' Creates or updates the order header in the warehouse database opened through the
    ''' "AlraTecAlmacenCnx" connection. An IdPedido with no row creates a new order with a new
    ''' folio, status PEN and creation stamps. An existing order gets edit stamps and takes IdStatus
    ''' from the request. Both paths then copy the date, store, season, level and comments, clear
    ''' Sync and FechaSync, and save once. The returned entity is what saveProductosEnDBAlmacen
    ''' takes as newPedido.
    ''' </summary>
    Public Function savePedidoEnDBAlmacen(ByVal pedido As PedidoSaveModel, token As String) As Pedido

        Dim newPedido As Pedido

        Dim dbEntitiesAlmacen As AlraTecPoSEntities = New AlraTecPoSEntities("AlraTecAlmacenCnx")


        ' Commands on this context may run for up to five minutes.
        dbEntitiesAlmacen.Database.CommandTimeout = 5 * 60
        ' SingleOrDefault gives Nothing when no order has this id, which selects the create
        ' branch, and throws when several do.
        newPedido = dbEntitiesAlmacen.Pedido.SingleOrDefault(Function(p) p.IdPedido = pedido.IdPedido)
        If newPedido Is Nothing Then

            newPedido = New Pedido()
            dbEntitiesAlmacen.Pedido.Add(newPedido)

            ' The store and its folio counter Pedido1 come from the main _dbEntities context, not
            ' the warehouse one. Single throws unless exactly one store has this id.
            Dim sucursal As Sucursal = _dbEntities.Sucursal.Single(Function(s) s.IdSucursal = pedido.IdSucursal)
            ' Pedido1 holds the two-digit Mexico-time year followed by a four-digit sequence. Zero
            ' starts it at yy0001. A counter whose first two digits equal the current yy is
            ' incremented, so nn0041 becomes nn0042. Any other prefix restarts at yy0001.
            If sucursal.Pedido1 = 0 Then
               sucursal.Pedido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001")
            Else


                If sucursal.Pedido1.ToString().Substring(0, 2) = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                    sucursal.Pedido1 = sucursal.Pedido1 + 1
                Else
                    sucursal.Pedido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001")
                End If


            End If

            ' The folio joins the store's TicketCodigo, "-PS" and the counter, so code X with
            ' counter nn0042 gives "X-PSnn0042".
            newPedido.Folio = sucursal.TicketCodigo & "-PS" & sucursal.Pedido1
            newPedido.IdStatus = "PEN"
            newPedido.FechaCreacion = GlobalFunctions.MexicoTime(Now)
            ' Only the Usuario of the token result is used here.
            newPedido.UsuarioCreacion = GlobalFunctions.ValidateToken(token).Usuario
        Else
            newPedido.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            newPedido.UsuarioEdicion = GlobalFunctions.ValidateToken(token).Usuario
            ' The status comes from the request only when editing. A new order always starts as
            ' PEN.
            newPedido.IdStatus = pedido.IdStatus
        End If
        ' The request date arrives as text and goes through ConvertToDate.
        ' saveProductosEnDBAlmacen converts the same FechaTxt for each line.
        newPedido.Fecha = GlobalFunctions.ConvertToDate(pedido.FechaTxt)
        newPedido.IdSucursal = pedido.IdSucursal
        newPedido.IdTipoTemporada = pedido.IdTemporada
        newPedido.IdTipoNivel = pedido.IdNivel
        newPedido.Comentarios = pedido.Comentarios
        ' Sync and FechaSync are reset to Nothing on both create and edit.
        newPedido.Sync = Nothing
        newPedido.FechaSync = Nothing

        ' One SaveChanges on the warehouse context writes the insert or the update.
        dbEntitiesAlmacen.SaveChanges()

        Return newPedido
    End Function

    ''' <summary>
    ''' Rebuilds an order's product lines in the warehouse database. Existing lines of a positive
    ''' IdPedido are deleted by SQL. Each item of AllProductos then becomes a PedidoProducto with
    ''' status PEN, the order's date and store, the product id found by its code, and an Orden
    ''' numbered from 1 in list order. Using disposes the warehouse context when the loop ends or
    ''' throws.
    ''' </summary>
    Public Sub saveProductosEnDBAlmacen(pedido As PedidoSaveModel, newPedido As Pedido, token As String)

        Using dbEntitiesAlmacen As AlraTecPoSEntities = New AlraTecPoSEntities("AlraTecAlmacenCnx")
        Dim sqlCmd As String
        Dim NewPedidoProducto As PedidoProducto
        Dim UsuarioEdicion As String
        Dim NumLinea As Integer
        Dim IdAlmacen As String

        dbEntitiesAlmacen.Database.CommandTimeout = 5 * 60

        ' An IdPedido of zero or less has no stored lines to delete.
        If (newPedido.IdPedido > 0) Then

            sqlCmd = "DELETE FROM pedidoProducto WHERE idPedido = @IdPedido"
            ' The delete runs at once as its own SQL command, outside the change tracker, before
            ' any new line is built.
            dbEntitiesAlmacen.Database.ExecuteSqlCommand(sqlCmd, New SqlClient.SqlParameter("@IdPedido", newPedido.IdPedido))

        End If


        ' Every line's creation user comes from one token read, made ahead of the loop.
        UsuarioEdicion = GlobalFunctions.ValidateToken(token).Usuario

        IdAlmacen = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = newPedido.IdSucursal).Select(Function(s) s.IdAlmacen).First()

        NumLinea = 1
        For Each producto In pedido.AllProductos
            NewPedidoProducto = New PedidoProducto()
            With NewPedidoProducto
                .IdPedido = newPedido.IdPedido
                .Fecha = GlobalFunctions.ConvertToDate(pedido.FechaTxt)
                .IdSucursal = pedido.IdSucursal
                .IdStatus = "PEN"


                Dim sqlCmdProducto As String
                ' The product id is read from the warehouse producto table by code. Single throws
                ' if no product, or more than one, has that code. A Nothing code is sent as an
                ' empty string.
                sqlCmdProducto = "Select idProducto FROM producto WHERE codigo = @Codigo"
                Dim IdProducto As Integer
                IdProducto = dbEntitiesAlmacen.Database.SqlQuery(Of Integer)(sqlCmdProducto, New SqlClient.SqlParameter("@Codigo", If(producto.CodigoProducto, ""))).Single

                .IdProducto = IdProducto
                .CodigoProducto = producto.CodigoProducto
                .CantidadExistencias = producto.CantidadExistencias
                .CantidadMax = producto.CantidadMax
                .CantidadPedidoSugerido = producto.CantidadPedidoSugerido
                .Cantidad = producto.CantidadPedido
                .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                .UsuarioCreacion = UsuarioEdicion
                .Orden = NumLinea
            End With

            dbEntitiesAlmacen.PedidoProducto.Add(NewPedidoProducto)
            ' SaveChanges runs once per line, so each line is written as soon as it is built, in
            ' Orden order.
            dbEntitiesAlmacen.SaveChanges()

            ' A three-item list gets Orden 1, 2 and 3.
            NumLinea = NumLinea + 1

        Next
        End Using

    End Sub

    ''' <summary>
    ''' Cancels an order in the main database. After the token and model checks, only an order in
    ''' PEN moves to CAN with Sync cleared; a log entry is then written and the reloaded model is
    ''' returned. Any other status leaves the order unchanged and returns the model with Ok False
    ''' and a message naming the current status. Both outcomes answer HTTP 200.
    ''' </summary>
    <HttpPost()>
    <Route("pedido/cancelar/{UUID}/{token}")>
    Public Function cancelar(<FromBody()> ByVal pedido As PedidoSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim req As String = "pedido/cancelar/" & UUID & "/" & token
        Dim ipCaller As String = HttpContext.Current.Request.UserHostAddress

        ' This ValidateToken call also receives the caller's address. On failure the response is
        ' 401, with the request label as the error context.
        If Not GlobalFunctions.ValidateToken(token, True, ipCaller).Valido Then
            Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
        End If

        ' An invalid body is answered with 405.
        If Not ModelState.IsValid Then
            Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, req, "El modelo envíado al WebAPI es inválido"))
        End If

        ' Single throws if no order, or more than one, has this IdPedido.
        Dim thePedido As Pedido = _dbEntities.Pedido.Single(Function(p) p.IdPedido = pedido.IdPedido)

        If thePedido.IdStatus = "PEN" Then
            thePedido.IdStatus = "CAN"
            thePedido.Sync = Nothing
            ' The status change is written by its own SaveChanges, ahead of the one for the log
            ' entry.
            _dbEntities.SaveChanges()

            Dim logEntry As New Log
            logEntry.Equipo = UUID
            ' The log's IP and user come from two more ValidateToken calls on the same token.
            logEntry.IP = GlobalFunctions.ValidateToken(token).IP
            logEntry.Fecha = GlobalFunctions.MexicoTime(Now)
            logEntry.Usuario = GlobalFunctions.ValidateToken(token).Usuario
            logEntry.TipoItem1 = "Pedido"
            logEntry.Item1 = pedido.IdPedido
            logEntry.TipoItem2 = "Sucursal"
            logEntry.Item2 = pedido.SucursalTxt
            logEntry.TipoItem3 = "Fecha"
            logEntry.Item3 = pedido.FechaTxt
            logEntry.Detalle = "SE CANCELO EL INVENTARIO"
            _dbEntities.Log.Add(logEntry)
            _dbEntities.SaveChanges()

            ' getPedido is called only after both saves.
            Dim PedidoModel As PedidoModel = getPedido(pedido.IdPedido)
            Return Request.CreateResponse(Of PedidoModel)(HttpStatusCode.OK, PedidoModel)

        Else

            Dim PedidoModel As PedidoModel = getPedido(pedido.IdPedido)
            PedidoModel.Ok = False
            ' Status.Nombre is the name of the order's current status, read through its navigation
            ' property.
            PedidoModel.Msg = "No se puede cancelar el pedido, porque ya esta en proceso (" & thePedido.Status.Nombre & ")."
            Return Request.CreateResponse(Of PedidoModel)(HttpStatusCode.OK, PedidoModel)

        End If


    End Function

    ''' <summary>
    ''' Deletes an order and its product lines from the main database by IdPedido, whatever its
    ''' status, then logs the deletion. The lines are deleted before the header, so no
    ''' PedidoProducto row is left for a removed Pedido. The response is True even when no rows
    ''' matched, because the affected-row counts are not read.
    ''' </summary>
    <HttpPost()>
    <Route("pedido/eliminar/{UUID}/{token}")>
    Public Function eliminar(<FromBody()> ByVal pedido As PedidoSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim req As String = "pedido/eliminar/" & UUID & "/" & token
        Dim ipCaller As String = HttpContext.Current.Request.UserHostAddress

        If Not GlobalFunctions.ValidateToken(token, True, ipCaller).Valido Then
            Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, req, "El token es inválido"))
        End If

        If Not ModelState.IsValid Then
            Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, req, "El modelo envíado al WebAPI es inválido"))
        End If


        Dim sqlcmd As String = "DELETE FROM PedidoProducto WHERE IdPedido = @IdPedido"
        Dim sqlparam As New List(Of SqlClient.SqlParameter)
        sqlparam.Add(New SqlClient.SqlParameter("@IdPedido", pedido.IdPedido))
        _dbEntities.Database.ExecuteSqlCommand(sqlcmd, sqlparam.ToArray())

        sqlcmd = "DELETE FROM Pedido WHERE IdPedido = @IdPedido"
        sqlparam = New List(Of SqlClient.SqlParameter)
        sqlparam.Add(New SqlClient.SqlParameter("@IdPedido", pedido.IdPedido))
        _dbEntities.Database.ExecuteSqlCommand(sqlcmd, sqlparam.ToArray())

        Dim logEntry As New Log
        logEntry.Equipo = UUID
        logEntry.IP = GlobalFunctions.ValidateToken(token).IP
        logEntry.Fecha = GlobalFunctions.MexicoTime(Now)
        logEntry.Usuario = GlobalFunctions.ValidateToken(token).Usuario
        logEntry.TipoItem1 = "Pedido"
        logEntry.Item1 = pedido.IdPedido
        logEntry.TipoItem2 = "Sucursal"
        logEntry.Item2 = pedido.SucursalTxt
        logEntry.TipoItem3 = "Fecha"
        logEntry.Item3 = pedido.FechaTxt
        logEntry.Detalle = "SE ELIMINO EL PEDIDO"
        _dbEntities.Log.Add(logEntry)
        _dbEntities.SaveChanges()

        Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)

    End Function
End Class
End Namespace
