Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http.ModelBinding
Imports System.Data.SqlClient

Namespace Controllers

''' <summary>
''' Web API controller for branch inventories: it lists them, reads their product lines and the
''' sales made since the inventory date, and moves an inventory through its statuses or deletes it.
''' saveInventario creates an inventory as "PEN", iniciar and cancelar set "PR", and terminar sets
''' "TER". Every routed action checks the token first, and every write action adds a Log row before
''' it answers.
''' </summary>
Public Class InventarioController
    Inherits ApiController

    ''' <summary>
    ''' One context is shared by all actions and helpers of a controller instance. Because the
    ''' helpers call SaveChanges themselves, any change a caller has already made to a tracked
    ''' entity is committed at that point too.
    ''' </summary>
    Private ReadOnly _dbEntities As New ClassLibrary.AlraTecPoSEntities

    ' GET api/inventario/getAllInventarios/000/-/-/token
    <HttpGet()>
    <Route("inventario/getAllInventarios/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{token}")>
    Public Function getAllInventarios(<FromUri()> idSucursal As String, <FromUri()> fechaInicialTxt As String, <FromUri()> fechaFinalTxt As String, <FromUri()> token As String) As HttpResponseMessage

        ' The route text is rebuilt from the arguments and is used only as the method name inside
        ' error bodies.
        Dim metodoNombre As String = "inventario/getAllInventarios/" & idSucursal & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        ' Only the Valido flag decides here, and a failed check returns 401 before any database
        ' work. ValidateToken is called again further on to read the user.
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))

        ' A default window is set only when all three segments are "-": from thirty days before
        ' the MexicoTime value for Now up to that day, both as yyyy-MM-dd text. A request like
        ' 05/-/- keeps its "-" dates and gets no date filter.
        If idSucursal = "-" AndAlso fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
            fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
            fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
        End If

        Dim sucSql As String = ""
        Dim sqlParams As New List(Of SqlParameter)
        ' "-" and "000" both mean no explicit branch, so the filter comes from the user's
        ' Sucursales list. If that list is Nothing or contains "000", sucSql stays empty and every
        ' branch is returned.
        If idSucursal = "-" Or idSucursal = "000" Then
            Dim IdUsuario As Integer = ValidateToken(token, True, IP).IdUsuario
            ' Single throws if the token's user id has no Usuario row.
            Dim sucursales As String = _dbEntities.Usuario.Single(Function(u) u.IdUsuario = IdUsuario).Sucursales
            ' The list is split on commas with no trimming, so "01, 02" produces the value " 02",
            ' which only matches a branch id with that leading space.
            If Not sucursales Is Nothing AndAlso Not sucursales.Split(","c).Contains("000") Then
                ' The literal 'x-x' opens the IN list so that each parameter can be appended with
                ' a leading comma. For Sucursales "01,02" the result is " AND inv.IdSucursal IN
                ' ('x-x',@Suc0,@Suc1) ". Parameter names come from the growing list count, so they
                ' stay unique.
                sucSql = " AND inv.IdSucursal IN ('x-x'"
                Dim sucs As String() = sucursales.Split(",")
                For Each suc As String In sucs
                    Dim nombreParam As String = "@Suc" & sqlParams.Count
                    sqlParams.Add(New SqlParameter(nombreParam, suc))
                    sucSql &= "," & nombreParam
                Next
                sucSql &= ") "
            End If
        Else
            ' An explicit branch is matched through a single parameter.
            sucSql = "AND inv.IdSucursal IN (@IdSucursal) "
            sqlParams.Add(New SqlParameter("@IdSucursal", idSucursal))
        End If
        ' Both date parameters are always supplied, but the SQL references them only when neither
        ' date is "-".
        sqlParams.Add(New SqlParameter("@FechaInicial", fechaInicialTxt))
        sqlParams.Add(New SqlParameter("@FechaFinal", fechaFinalTxt))

        ' Rows dated before 2020 never appear. The date filter compares only the date part, so
        ' both ends are inclusive. Rows are ordered by newest date, then branch Orden, then
        ' highest id. The column aliases must match InventarioModel property names, because
        ' SqlQuery fills properties by name.
        Dim sql As String = "SELECT inv.IdSucursalInventario as idInventario,
                                    CONVERT(date, inv.fecha) as Fecha, 
	                                inv.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
                                    inv.IdAlmacen,
	                                inv.IdStatus, st.nombre as StatusTxt
                                FROM sucursalInventario inv
	                                JOIN Sucursal suc ON inv.IdSucursal = suc.IdSucursal
									JOIN Status st ON inv.IdStatus = st.IdStatus
                                WHERE inv.fecha > '2020-01-01' -- Trae inventarios del 2020 para adelante
                                    " & sucSql & IIf(fechaInicialTxt <> "-" And fechaFinalTxt <> "-", " AND (convert(date, inv.fecha) >= @FechaInicial AND convert(date, inv.fecha) <= @FechaFinal) ", "") &
                                "
                                ORDER BY CONVERT(date, inv.fecha) DESC, suc.Orden, inv.IdSucursalInventario DESC"

        ' The rows are materialised with ToList so the text fields can be filled on the in-memory
        ' objects.
        Dim inventarios As List(Of InventarioModel) = _dbEntities.Database.SqlQuery(Of InventarioModel)(sql, sqlParams.ToArray).ToList
        For Each inventario As InventarioModel In inventarios
            ' Two display forms of the same date are produced, one by DateToWebApp and one by
            ' FechaMayusculasMinusculas.
            inventario.FechaTxt = DateToWebApp(inventario.Fecha)
            inventario.FechaTxt2 = FechaMayusculasMinusculas(inventario.Fecha)
        Next
        Return Request.CreateResponse(HttpStatusCode.OK, inventarios)
    End Function

    ' GET api/inventario/getAllProductos/1/token
    <HttpGet()>
    <Route("inventario/getAllProductos/{idInventario}/{token}")>
    Public Function getAllProductos(<FromUri()> idInventario As Integer, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/getAllProductos/" & idInventario & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))

        ' Single throws when no inventory has this id, so an unknown id ends in an exception
        ' rather than an empty list.
        Dim idSuc As String = _dbEntities.SucursalInventario.Single(Function(i) i.IdSucursalInventario = idInventario).IdSucursal
        ' The branch is read from the inventory itself, so the branch condition inside
        ' getAllProductos2 always matches on this path.
        Dim allProductos As List(Of ProductoInventarioModel) = getAllProductos2(idSuc, idInventario)

        Return Request.CreateResponse(HttpStatusCode.OK, allProductos)

    End Function

    ''' <summary>
    ''' Builds an inventory's product lines, with product, category and segment names, and fills
    ''' CantidadVenta with the sales recorded at the branch since the inventory's FechaInventario.
    ''' getAllProductos calls it; it carries no Route attribute.
    ''' </summary>
    Public Function getAllProductos2(<FromUri()> idSuc As String, <FromUri()> idInventario As Integer) As List(Of ProductoInventarioModel)

        ' Sorting by code length and then by code puts numeric-looking codes in numeric order:
        ' "9", "10", "100" instead of "10", "100", "9". A product without a TipoSegmento gets 9999
        ' as OrdenTipoSegmento, and a Nothing Kit becomes False.
        Dim allProductos As List(Of ProductoInventarioModel) = _dbEntities.SucursalInventarioProducto.Where(Function(p) p.IdSucursalInventario = idInventario And p.SucursalInventario.IdSucursal = idSuc).OrderBy(Function(p) p.CodigoProducto.Length).ThenBy(Function(p) p.CodigoProducto).
            Select(Function(p) New ProductoInventarioModel With {
                                    .IdProducto = p.IdProducto,
                                    .CodigoProducto = p.CodigoProducto,
                                    .ProductoTxt = p.Producto.Nombre,
                                    .IdCategoria = p.Producto.IdCategoria,
                                    .CategoriaTxt = p.Producto.Categoria.Nombre,
                                    .OrdenCategoria = p.Producto.Categoria.Orden,
                                    .IdTipoSegmento = p.Producto.IdTipoSegmento,
                                    .TipoSegmentoTxt = p.Producto.TipoSegmento.Nombre,
                                    .OrdenTipoSegmento = If(p.Producto.TipoSegmento Is Nothing, 9999, p.Producto.TipoSegmento.Orden),
                                    .IdStatus = p.IdStatus,
                                    .Kit = If(p.Producto.Kit, False),
                                    .CantidadExistencias = p.CantidadExistencias,
                                    .CantidadInventario = p.CantidadInventario
                                    }).ToList()

        'Traemos ventas del día. 20210626
        Dim fecha = _dbEntities.SucursalInventario.Where(Function(i) i.IdSucursalInventario = idInventario).Select(Function(i) New With {.FechaInventario = i.FechaInventario, .IdSucursal = i.IdSucursal}).Single
        ' Sales are movements with IdTipoProceso "VEN" and IdTipoMovimiento "S" at the inventory's
        ' branch, created at or after FechaInventario. They are loaded once and then matched to
        ' each product in memory.
        Dim ventas = _dbEntities.SucursalMovimiento.Where(Function(m) m.IdTipoProceso = "VEN" And m.IdTipoMovimiento = "S" And m.IdSucursal = fecha.IdSucursal And m.FechaCreacion >= fecha.FechaInventario).
            Select(Function(m) New With {.CodigoProducto = m.CodigoProducto, .Cantidad = m.Cantidad}).ToList
        For Each producto As ProductoInventarioModel In allProductos
            ' Movements are matched by CodigoProducto, not IdProducto, and the total is negated:
            ' movements of -2 and -1 give CantidadVenta 3. DefaultIfEmpty gives 0 to a product
            ' with no sales.
            producto.CantidadVenta = ventas.Where(Function(v) v.CodigoProducto = producto.CodigoProducto).Select(Function(v) v.Cantidad).DefaultIfEmpty.Sum * -1
        Next

        Return allProductos

    End Function

    ' GET api/inventario/getAllVentas/1/token
    <HttpGet()>
    <Route("inventario/getAllVentas/{idInventario}/{token}")>
    Public Function getAllVentas(<FromUri()> idInventario As Integer, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/getAllVentas/" & idInventario & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))

        ' Uses the same cut-off and movement filter as getAllProductos2, but returns each movement
        ' as its own row with its stored sign. Single throws if the id does not exist.
        Dim fecha = _dbEntities.SucursalInventario.Where(Function(i) i.IdSucursalInventario = idInventario).Select(Function(i) New With {.FechaInventario = i.FechaInventario, .IdSucursal = i.IdSucursal}).Single
        Dim allVentas As List(Of ProductoVentaModel) = _dbEntities.SucursalMovimiento.Where(Function(m) m.IdTipoProceso = "VEN" And m.IdTipoMovimiento = "S" And m.IdSucursal = fecha.IdSucursal And m.FechaCreacion >= fecha.FechaInventario).
            Select(Function(m) New ProductoVentaModel With {.IdProducto = m.IdProducto, .CodigoProducto = m.CodigoProducto, .Cantidad = m.Cantidad}).ToList

        Return Request.CreateResponse(HttpStatusCode.OK, allVentas)

    End Function

    ' POST api/inventario/guardar/token
    <HttpPost()>
    <Route("inventario/guardar/{UUID}/{token}")>
    Public Function guardar(<FromBody()> inventario As InventarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/guardar/" & UUID & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        ' The model is checked only after the token. An invalid body gets a 405 answer and nothing
        ' is written.
        If Not ModelState.IsValid Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodoNombre, "El modelo envíado al WebAPI es inválido"))

        'Guardando...
        Dim newInv As SucursalInventario = Me.saveInventario(inventario, token)
        ' Product lines are replaced only when the client sent an existing id, so a new inventory
        ' saved through guardar gets a header only. saveProductos deletes the current lines and
        ' inserts the list that was sent.
        If inventario.IdInventario > 0 Then Me.saveProductos(inventario, newInv, False, token)

        'Log
        Dim log As Log = New Log
        log.Equipo = UUID
        ' ValidateToken with False and an empty IP is used here only to read the caller's IP and
        ' user name for the log.
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Inventario"
        ' newInv already holds the id generated by saveInventario's SaveChanges, so a newly
        ' created inventory is logged under its new id.
        log.Item1 = newInv.IdSucursalInventario
        log.TipoItem2 = "Sucursal"
        log.Item2 = inventario.SucursalTxt
        log.TipoItem3 = "Fecha"
        log.Item3 = inventario.FechaTxt2
        log.Detalle = "SE GUARDO EL INVENTARIO"

        _dbEntities.Log.Add(log)

        ' This save commits the Log row; the inventory changes were already saved inside the
        ' helpers.
        _dbEntities.SaveChanges()

        'Response
        Dim inventarioRes As InventarioModel = Me.getInventario(newInv.IdSucursalInventario)

        ' The answer is reread through getInventario, so status and names come from the stored
        ' rows.
        Return Request.CreateResponse(HttpStatusCode.OK, inventarioRes)

    End Function

    ' POST api/inventario/iniciar/token
    <HttpPost()>
    <Route("inventario/iniciar/{UUID}/{token}")>
    Public Function iniciar(<FromBody()> inventario As InventarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/iniciar/" & UUID & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        If Not ModelState.IsValid Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodoNombre, "El modelo envíado al WebAPI es inválido"))

        'Guardando...
        Dim newInv As ClassLibrary.SucursalInventario = Me.saveInventario(inventario, token)
        ' FechaInventario is set when the count starts. getAllProductos2 and getAllVentas use it
        ' as the cut-off for sales.
        newInv.FechaInventario = MexicoTime(Now)
        newInv.IdStatus = "PR"
        ' The new status and FechaInventario are stored before crearProductos builds the lines;
        ' crearProductos takes the current time on its own.
        _dbEntities.SaveChanges()
        ' Creates every product line with CantidadInventario 0 and the computed stock.
        Me.crearProductos(newInv, token)

        'Log
        Dim log As Log = New Log
        log.Equipo = UUID
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Inventario"
        log.Item1 = newInv.IdSucursalInventario
        log.TipoItem2 = "Sucursal"
        log.Item2 = inventario.SucursalTxt
        log.TipoItem3 = "Fecha"
        log.Item3 = inventario.FechaTxt2
        log.Detalle = "SE INICIALIZO EL INVENTARIO"

        _dbEntities.Log.Add(log)

        _dbEntities.SaveChanges()

        'Response
        Dim inventarioRes As InventarioModel = Me.getInventario(newInv.IdSucursalInventario)

        Return Request.CreateResponse(HttpStatusCode.OK, inventarioRes)

    End Function

    ' POST api/inventario/terminar/token
    <HttpPost()>
    <Route("inventario/terminar/{UUID}/{token}")>
    Public Function terminar(<FromBody()> inventario As InventarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/terminar/" & UUID & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        If Not ModelState.IsValid Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodoNombre, "El modelo envíado al WebAPI es inválido"))

        'Guardando...
        Dim newInv As ClassLibrary.SucursalInventario = Me.saveInventario(inventario, token)
        ' "TER" is the status crearProductos looks for when it picks the previous inventory, so a
        ' finished inventory becomes the starting point for the branch's next one.
        newInv.IdStatus = "TER"
        _dbEntities.SaveChanges()
        ' Replaces the lines with the counts sent by the client, after the header has been saved
        ' as finished.
        Me.saveProductos(inventario, newInv, True, token)

        'Log
        Dim log As Log = New Log
        log.Equipo = UUID
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Inventario"
        ' Logged with the id from the request body, while guardar and iniciar use newInv's id.
        log.Item1 = inventario.IdInventario
        log.TipoItem2 = "Sucursal"
        log.Item2 = inventario.SucursalTxt
        log.TipoItem3 = "Fecha"
        log.Item3 = inventario.FechaTxt2
        log.Detalle = "SE TERMINO EL INVENTARIO"

        _dbEntities.Log.Add(log)

        _dbEntities.SaveChanges()

        'Response
        Dim inventarioRes As InventarioModel = Me.getInventario(newInv.IdSucursalInventario)

        Return Request.CreateResponse(HttpStatusCode.OK, inventarioRes)

    End Function

    ' POST api/inventario/cancelar/token
    <HttpPost()>
    <Route("inventario/cancelar/{UUID}/{token}")>
    Public Function cancelar(<FromBody()> inventario As InventarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/cancelar/" & UUID & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        If Not ModelState.IsValid Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodoNombre, "El modelo envíado al WebAPI es inválido"))

        'Guardando...
        Dim newInv As ClassLibrary.SucursalInventario = Me.saveInventario(inventario, token)
        ' The inventory goes back to "PR" and Sync is cleared. Its product lines are left as they
        ' are.
        newInv.IdStatus = "PR"
        newInv.Sync = Nothing
        _dbEntities.SaveChanges()

        'Log
        Dim log As Log = New Log
        log.Equipo = UUID
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Inventario"
        log.Item1 = inventario.IdInventario
        log.TipoItem2 = "Sucursal"
        log.Item2 = inventario.SucursalTxt
        log.TipoItem3 = "Fecha"
        log.Item3 = inventario.FechaTxt2
        log.Detalle = "SE CANCELO EL INVENTARIO"

        _dbEntities.Log.Add(log)

        _dbEntities.SaveChanges()

        'Response
        Dim inventarioRes As InventarioModel = Me.getInventario(newInv.IdSucursalInventario)

        Return Request.CreateResponse(HttpStatusCode.OK, inventarioRes)

    End Function

    ' POST api/inventario/eliminar/token
    <HttpPost()>
    <Route("inventario/eliminar/{UUID}/{token}")>
    Public Function eliminar(<FromBody()> inventario As InventarioSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

        Dim metodoNombre As String = "inventario/eliminar/" & UUID & "/" & token
        Dim IP As String = HttpContext.Current.Request.UserHostAddress
        If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        If Not ModelState.IsValid Then Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodoNombre, "El modelo envíado al WebAPI es inválido"))

        ' Product lines are deleted before the header because they refer to it through
        ' IdSucursalInventario. Both statements run directly on the database, outside the
        ' context's change tracking, and take effect at once.
        Dim sqlP As String = "DELETE FROM SucursalInventarioProducto WHERE IdSucursalInventario = @IdInventario"
        Dim paramsP As New List(Of SqlParameter)
        paramsP.Add(New SqlParameter("@IdInventario", inventario.IdInventario))
        _dbEntities.Database.ExecuteSqlCommand(sqlP, paramsP.ToArray)

        Dim sql As String = "DELETE FROM SucursalInventario WHERE IdSucursalInventario = @IdInventario"
        Dim params As New List(Of SqlParameter)
        params.Add(New SqlParameter("@IdInventario", inventario.IdInventario))
        _dbEntities.Database.ExecuteSqlCommand(sql, params.ToArray)

        'Log
        Dim log As Log = New Log
        log.Equipo = UUID
        log.IP = ValidateToken(token, False, "").IP
        log.Fecha = MexicoTime(Now)
        log.Usuario = ValidateToken(token, False, "").Usuario
        log.TipoItem1 = "Inventario"
        log.Item1 = inventario.IdInventario
        log.TipoItem2 = "Sucursal"
        log.Item2 = inventario.SucursalTxt
        log.TipoItem3 = "Fecha"
        log.Item3 = inventario.FechaTxt2

        log.Detalle = "SE ELIMINO EL INVENTARIO"

        _dbEntities.Log.Add(log)
        _dbEntities.SaveChanges()

        ' The answer is True even when no row had that id.
        Return Request.CreateResponse(HttpStatusCode.OK, True)

    End Function

    ''' <summary>
    ''' Inserts or updates the header from the request model and saves it immediately, so the
    ''' returned entity carries its database id. An IdInventario that matches no row, such as 0,
    ''' creates a new inventory with status "PEN". An existing inventory keeps its status and only
    ''' gets edit stamps; callers set the status afterwards.
    ''' </summary>
    Private Function saveInventario(inv As InventarioSaveModel, token As String) As SucursalInventario

        Dim newInv As SucursalInventario = _dbEntities.SucursalInventario.SingleOrDefault(Function(i) i.IdSucursalInventario = inv.IdInventario)
        If newInv Is Nothing Then
            newInv = New SucursalInventario
            _dbEntities.SucursalInventario.Add(newInv)

            newInv.IdStatus = "PEN"
            newInv.FechaCreacion = MexicoTime(Now)
            newInv.UsuarioCreacion = ValidateToken(token, False, "").Usuario
        Else
            newInv.FechaEdicion = MexicoTime(Now)
            newInv.UsuarioEdicion = ValidateToken(token, False, "").Usuario
        End If

        With newInv
            .IdTipoInventario = "SUC"
            .Fecha = ConvertToDate(inv.FechaTxt)
            .IdSucursal = inv.IdSucursal
            ' The almacén is always copied from the branch row and never taken from the request.
            ' Single throws if IdSucursal is not a known branch.
            .IdAlmacen = _dbEntities.Sucursal.Single(Function(s) s.IdSucursal = inv.IdSucursal).IdAlmacen
        End With

        ' Callers depend on this save, because they use newInv.IdSucursalInventario right after it
        ' returns.
        _dbEntities.SaveChanges()

        Return newInv

    End Function

    ''' <summary>
    ''' Creates a new inventory's product lines with CantidadInventario 0. CantidadExistencias is
    ''' the quantity counted in the branch's last finished inventory plus the movements recorded
    ''' since then. For example, a count of 10 followed by movements of +5 and -3 gives 12.
    ''' </summary>
    Private Sub crearProductos(invActual As ClassLibrary.SucursalInventario, token As String)

        Dim fechaInventario As Date = MexicoTime(Now)

        'Buscando el IdSucursalInventario del último inventario...
        Dim invAnterior As SucursalInventario = _dbEntities.SucursalInventario.Where(Function(i) i.FechaInventario < fechaInventario AndAlso i.IdSucursal = invActual.IdSucursal AndAlso i.IdStatus = "TER").
            OrderByDescending(Function(i) i.FechaInventario).Select(Function(i) i).FirstOrDefault '"TER" = Terminado.
        ' With no earlier finished inventory, a placeholder with id 0 is used. It matches no
        ' product rows, and the SQL then drops its date condition, so all of the branch's
        ' movements are summed.
        If invAnterior Is Nothing Then
            invAnterior = New SucursalInventario
            invAnterior.IdSucursalInventario = 0
        End If

        'Obteniendo inventarios productos actuales...
        Dim invProdActual = _dbEntities.SucursalInventarioProducto.Where(Function(invProducto) invProducto.IdSucursalInventario = invAnterior.IdSucursalInventario).
            Select(Function(invProducto) New With {.invProducto = invProducto, .Producto = invProducto.Producto}).ToList

        'Agregando existencias... 
        Dim prodsUnicosSelect As String = "SELECT tmp.IdProducto, tmp.CodigoProducto, tmp.IdCategoria, tmp.IdStatus, tmp.CantidadExistencias
                                 FROM 
	                                (
	                                SELECT p.IdProducto, p.CodigoProducto, p.Nombre, p.IdCategoria, p.IdStatus,
		                                ISNULL(SUM(m.Cantidad), 0) as CantidadExistencias
	                                FROM producto p
		                                JOIN categoria c ON p.IdCategoria = c.IdCategoria
		                                LEFT JOIN sucursalMovimiento m ON p.IdProducto = m.IdProducto 
                                            AND m.IdSucursal = @IdSucursal 
                                    " & IIf(invAnterior.IdSucursalInventario = 0, "",
                                            "       AND m.fechaCreacion > (SELECT FechaInventario 
                                                                   FROM SucursalInventario 
                                                                   WHERE IdSucursalInventario = @IdInventarioAnterior) -- Recupera movimientos posteriores al ultimo inventario
                                    ") &
                                    "
	                                WHERE c.sucursalInventario = 1 -- En categorias hay una bandera que indica que productos se muestran en inventario
	                                GROUP BY p.IdProducto, p.CodigoProducto, p.Nombre, p.IdCategoria, p.IdStatus
	                                ) tmp
                                 WHERE tmp.IdStatus = 'A' OR (tmp.IdStatus = 'I' AND tmp.CantidadExistencias > 0)"

        'IdStatus: "Activado o Desactivado"

        Dim prodsUnicos As New List(Of SqlParameter)
        ' Only movements of the current inventory's branch are counted.
        prodsUnicos.Add(New SqlParameter("@IdSucursal", invActual.IdSucursal))
        prodsUnicos.Add(New SqlParameter("@IdInventarioAnterior", invAnterior.IdSucursalInventario))

        ' The SQL returns one row per product in a category flagged with sucursalInventario. Each
        ' row carries the sum of matching movements, which is 0 when there are none, through the
        ' LEFT JOIN and ISNULL. Only movements strictly after the previous inventory's
        ' FechaInventario count. Status 'A' products are kept, and 'I' products only when that sum
        ' is positive.
        Dim allProductos As List(Of ProductoModel) = _dbEntities.Database.SqlQuery(Of ProductoModel)(prodsUnicosSelect, prodsUnicos.ToArray).ToList()
        For Each producto As ProductoModel In allProductos
            ' Adds the quantity counted in the previous inventory; DefaultIfEmpty gives 0 to
            ' products that inventory did not contain.
            producto.CantidadExistencias += invProdActual.Where(Function(p) p.invProducto.IdProducto = producto.IdProducto).Select(Function(p) p.invProducto.CantidadInventario).DefaultIfEmpty.Sum
        Next

        'Agregando nuevos...
        For Each invProd In invProdActual
            ' Products counted last time but filtered out by the SQL are kept with their counted
            ' quantity only: a category without the flag, or status 'I' with no positive movement
            ' sum. Only missing ids are added, so allProductos holds at most one entry per
            ' IdProducto, which the SingleOrDefault below relies on.
            If allProductos.Where(Function(p) p.IdProducto = invProd.invProducto.IdProducto).Select(Function(p) p).Count <= 0 Then
                Dim invProducto As New ProductoModel
                invProducto.IdProducto = invProd.invProducto.IdProducto
                invProducto.CodigoProducto = invProd.invProducto.CodigoProducto
                invProducto.IdCategoria = invProd.Producto.IdCategoria
                invProducto.IdStatus = invProd.Producto.IdStatus
                invProducto.CantidadExistencias = invProd.invProducto.CantidadInventario
                allProductos.Add(invProducto)
            End If
        Next

        'Creando SucursalInventarioProducto
        Dim idsConExistencias = allProductos.Where(Function(a) a.CantidadExistencias > 0).Select(Function(a) a.IdProducto).ToList
        ' Lines are created only for products flagged Sucursal that are active ("A") or have
        ' positive computed stock, in the same length-then-code order as getAllProductos2. Entries
        ' in allProductos that fail this filter get no line.
        Dim prods = _dbEntities.Producto.Where(Function(p) p.Sucursal = True And (p.IdStatus = "A" Or idsConExistencias.Contains(p.IdProducto))).OrderBy(Function(p) p.CodigoProducto.Length).ThenBy(Function(p) p.CodigoProducto).
            Select(Function(p) New With {p.IdProducto, p.CodigoProducto}).Distinct.ToList
        For Each prod In prods
            Dim newSucursalInventarioProducto As New SucursalInventarioProducto
            With newSucursalInventarioProducto
                .IdSucursalInventario = invActual.IdSucursalInventario
                .Fecha = MexicoTime(Now)
                .IdProducto = prod.IdProducto
                .CodigoProducto = prod.CodigoProducto
                .IdStatus = "A" 'Activo
                ' A product chosen here but absent from allProductos starts with 0 stock.
                .CantidadExistencias = If(allProductos.Where(Function(a) a.IdProducto = prod.IdProducto).SingleOrDefault Is Nothing, 0, allProductos.Where(Function(a) a.IdProducto = prod.IdProducto).SingleOrDefault.CantidadExistencias)
                .CantidadInventario = 0
                .FechaCreacion = MexicoTime(Now)
                .UsuarioCreacion = ValidateToken(token, False, "").Usuario
            End With
            _dbEntities.SucursalInventarioProducto.Add(newSucursalInventarioProducto)
        Next

        ' One save inserts all the new lines together.
        _dbEntities.SaveChanges()

    End Sub

    ''' <summary>
    ''' Replaces every line of the inventory with the list sent by the client. The existing rows are
    ''' removed and saved first, then each sent product is inserted with its status and both
    ''' quantities exactly as received. An empty AllProductos leaves the inventory with no lines.
    ''' </summary>
    Private Sub saveProductos(inv As InventarioSaveModel, newInv As SucursalInventario, soloMayoresCero As Boolean, token As String)

        If newInv.IdSucursalInventario > 0 Then
            Dim productos As List(Of SucursalInventarioProducto) = _dbEntities.SucursalInventarioProducto.Where(Function(p) p.IdSucursalInventario = newInv.IdSucursalInventario).Select(Function(p) p).ToList
            _dbEntities.SucursalInventarioProducto.RemoveRange(productos)
            _dbEntities.SaveChanges()
        End If

        For Each prod As ProductoInventarioModel In inv.AllProductos
            Dim newSucursalInventarioProducto As New SucursalInventarioProducto
            With newSucursalInventarioProducto
                .IdSucursalInventario = newInv.IdSucursalInventario
                .Fecha = MexicoTime(Now)
                .IdProducto = prod.IdProducto
                .CodigoProducto = prod.CodigoProducto
                .IdStatus = prod.IdStatus
                .CantidadExistencias = prod.CantidadExistencias
                .CantidadInventario = prod.CantidadInventario
                .FechaCreacion = MexicoTime(Now)
                .UsuarioCreacion = ValidateToken(token, False, "").Usuario
            End With
            _dbEntities.SucursalInventarioProducto.Add(newSucursalInventarioProducto)
        Next
        _dbEntities.SaveChanges()

    End Sub

    ''' <summary>
    ''' Rereads one inventory header for responses. A missing id does not throw; it returns a model
    ''' with Ok False and a message.
    ''' </summary>
    Private Function getInventario(idInventario As Integer) As InventarioModel

        Dim inventario As InventarioModel = _dbEntities.SucursalInventario.Where(Function(i) i.IdSucursalInventario = idInventario).
                            Select(Function(i) New InventarioModel With {
                                        .IdInventario = i.IdSucursalInventario,
                                        .Fecha = i.Fecha,
                                        .IdSucursal = i.IdSucursal,
                                        .SucursalTxt = i.Sucursal.IdAlmacen & " - " & i.Sucursal.Nombre,
                                        .IdStatus = i.IdStatus,
                                        .StatusTxt = i.Status.Nombre
                            }).SingleOrDefault()
        If inventario Is Nothing Then
            inventario = New InventarioModel
            inventario.Ok = False
            inventario.Msg = "No existe inventario con ese IdInventario"

        Else
            ' The same two date texts as in getAllInventarios are filled only when the row exists,
            ' and Ok is then True.
            inventario.FechaTxt = DateToWebApp(inventario.Fecha)
            inventario.FechaTxt2 = FechaMayusculasMinusculas(inventario.Fecha)
            inventario.Ok = True
        End If

        Return inventario

    End Function

End Class

End Namespace
