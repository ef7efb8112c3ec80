Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    ''' <summary>
    ''' Web API controller for Alta records. It lists them by branch and date, returns their product
    ''' lines, saves a header together with its lines and stock movements, and deletes all three.
    ''' Every method works through the single _dbEntities context, so rows added in one helper are
    ''' written by whichever SaveChanges runs next.
    ''' </summary>
    Public Class AltaController
        Inherits ApiController

        ''' <summary>
        ''' Created once per controller instance in the constructor and shared by every action and
        ''' helper, including saveAlta and saveProductos, which rely on seeing the same tracked
        ''' entities.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities

        Public Sub New()
            _dbEntities = New AlraTecPoSEntities()
        End Sub

        <HttpGet>
        <Route("alta/getAllAltas/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{token}")>
        Public Function getAllAltas(<FromUri()> idSucursal As String, <FromUri()> fechaInicialTxt As String, <FromUri()> fechaFinalTxt As String, <FromUri()> token As String) As HttpResponseMessage
            ' Rebuilds the route text only so that an error response can echo which endpoint
            ' failed.
            Dim EndPoint = "alta/getAllAltas/" & idSucursal & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            ' The Valido flag of this result alone decides between the normal response and the 401
            ' branch at the end of the method.
            Dim validar = GlobalFunctions.ValidateToken(token, True, IP)
            If validar.Valido Then
                Dim sSQLcondSuc As String
                Dim parametros As New List(Of SqlClient.SqlParameter)

                ' When branch and both dates are all "-", the range defaults to the last 30 days
                ' ending today in Mexico time. Once they are replaced, the date filter further
                ' down is applied.
                If idSucursal = "-" AndAlso fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                    fechaInicialTxt = GlobalFunctions.MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                    fechaFinalTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
                End If

                sSQLcondSuc = String.Empty
                ' "-" or "000" means every branch the user may see. The user's comma-separated
                ' Sucursales list narrows the query unless that list itself contains "000", in
                ' which case no branch condition is added.
                If idSucursal = "-" Or idSucursal = "000" Then
                    Dim idUsuario = GlobalFunctions.ValidateToken(token, True, IP).IdUsuario
                    ' Single throws if the token's IdUsuario matches no Usuario row or matches
                    ' more than one.
                    Dim sucs As String = (From u In _dbEntities.Usuario Where u.IdUsuario = idUsuario Select u.Sucursales).Single
                    If sucs IsNot Nothing AndAlso Not sucs.Split(","c).Contains("000") Then
                        ' The literal 'x-x' opens the IN list so each branch parameter can be
                        ' appended with a leading comma. For example, Sucursales "01,02" builds "
                        ' AND b.IdSucursal IN ('x-x',@suc0,@suc1) " with @suc0="01" and
                        ' @suc1="02".
                        sSQLcondSuc = " AND b.IdSucursal IN ('x-x'"
                        Dim indice As Integer = 0
                        For Each elemento As String In sucs.Split(",")
                            sSQLcondSuc &= ",@suc" & indice
                            parametros.Add(New SqlClient.SqlParameter("@suc" & indice, elemento))
                            indice += 1
                        Next
                        sSQLcondSuc &= ") "
                    End If
                Else
                    ' A specific branch id is passed as one parameter rather than concatenated
                    ' into the SQL.
                    sSQLcondSuc = " AND b.IdSucursal IN (@idSucursal) "
                    parametros.Add(New SqlClient.SqlParameter("@idSucursal", idSucursal))
                End If

                ' Both date parameters are always supplied, but the SQL below only references them
                ' when neither date text is "-".
                parametros.Add(New SqlClient.SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlClient.SqlParameter("@fechaFinal", fechaFinalTxt))

                ' Only Altas after a fixed lower date bound are returned. The date range is
                ' appended only when both dates are real. So a specific branch sent with "-" dates
                ' gets all of its history above the bound, with no 30-day default. Rows sort
                ' newest day first, then by the branch's Orden, then IdAlta descending.
                Dim sSQL As String = "SELECT b.IdAlta, b.Folio,
                                    CONVERT(date, b.fecha) as Fecha, 
	                                b.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
	                                b.IdStatus, st.nombre as StatusTxt
                                FROM Alta b
	                                JOIN Sucursal suc ON b.IdSucursal = suc.IdSucursal
									JOIN Status st ON b.IdStatus = st.IdStatus
                                WHERE b.fecha > '2021-01-01' -- Trae Altas del 2021 para adelante
                                    " & sSQLcondSuc & IIf(fechaInicialTxt <> "-" And fechaFinalTxt <> "-", " AND (convert(date, b.fecha) >= @fechaInicial AND convert(date, b.fecha) <= @fechaFinal) ", "") & "
                                ORDER BY CONVERT(date, b.fecha) DESC, suc.Orden, b.IdAlta DESC"

                ' SqlQuery maps the selected column aliases (Fecha, SucursalTxt, StatusTxt, and so
                ' on) onto AltaModel properties by name.
                Dim query1 As List(Of AltaModel) = _dbEntities.Database.SqlQuery(Of AltaModel)(sSQL, parametros.ToArray).ToList

                ' The display texts are filled in memory after the query because the formatting
                ' helpers cannot run inside SQL.
                For Each dato In query1
                    dato.FechaTxt = GlobalFunctions.DateToWebApp(dato.Fecha)
                    dato.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(dato.Fecha)
                Next

                Return Request.CreateResponse(Of List(Of AltaModel))(HttpStatusCode.OK, query1)
            Else
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If
        End Function

        <HttpGet>
        <Route("alta/getAllProductos/{idAlta}/{token}")>
        Public Function getAllProductos(<FromUri()> idAlta As String, <FromUri()> token As String) As HttpResponseMessage
            Dim EndPoint = "alta/getAllProductos/" & idAlta & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            Dim validar = GlobalFunctions.ValidateToken(token, True, IP)
            If validar.Valido Then
                ' All work, including the "-" template case, is done by getAllProductos2. This
                ' action only adds the token check.
                Dim query1 As List(Of ProductoAltaModel) = getAllProductos2(idAlta)
                Return Request.CreateResponse(Of List(Of ProductoAltaModel))(HttpStatusCode.OK, query1)
            Else
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If
        End Function

        ''' <summary>
        ''' Has two modes. With "-" it builds a blank template for a new Alta from today's stock of
        ''' the first active branch. Otherwise it returns the saved lines of that Alta.
        ''' </summary>
        Function getAllProductos2(<FromUri()> idAlta As String) As List(Of ProductoAltaModel)
            Dim result As New List(Of ProductoAltaModel)

            If idAlta = "-" Then
                ' FirstOrDefault yields Nothing when SucursalActiva has no rows, and that Nothing
                ' is passed on to getAllExistencias2.
                Dim idSucursal As String = (From s In _dbEntities.SucursalActiva Select suc = s.IdSucursal).FirstOrDefault
                ' Today's date at midnight is built from the server's Now and converted to the
                ' WebAPI date text format that getAllExistencias2 takes.
                Dim fecha = GlobalFunctions.DateTimeToWebAPI(New DateTime(Now.Year, Now.Month, Now.Day))

                ' Stock is taken from ExistenciasController's helper through a new controller
                ' instance, which has its own entity context.
                Dim query2 As List(Of ProductoExistenciaModel) = (New ExistenciasController).getAllExistencias2(idSucursal, fecha)

                For Each elemento In query2
                    Dim newProducto As New ProductoAltaModel

                    newProducto.IdProducto = elemento.IdProducto
                    newProducto.CodigoProducto = elemento.CodigoProducto
                    newProducto.ProductoTxt = elemento.ProductoTxt

                    newProducto.IdCategoria = elemento.IdCategoria
                    newProducto.CategoriaTxt = elemento.CategoriaTxt
                    newProducto.OrdenCategoria = elemento.OrdenCategoria

                    newProducto.IdTipoSegmento = elemento.IdTipoSegmento
                    newProducto.TipoSegmentoTxt = elemento.TipoSegmentoTxt
                    newProducto.OrdenTipoSegmento = elemento.OrdenTipoSegmento

                    newProducto.IdStatus = elemento.IdStatus
                    ' The template starts each product with the stock of its first day as
                    ' CantidadExistencias and a zero CantidadAlta. IdTipoAlta and TipoAltaTxt are
                    ' left unset for the client to fill in.
                    newProducto.CantidadExistencias = elemento.CantidadExistenciasDia1
                    newProducto.CantidadAlta = 0

                    result.Add(newProducto)
                Next
            Else

                ' Ordering by code length and then by code sorts numeric-looking codes naturally.
                ' For example, "100", "9", "10" come back as "9", "10", "100".
                Dim query = From p In _dbEntities.AltaProducto
                            Where p.IdAlta = idAlta
                            Order By p.CodigoProducto.Length, p.CodigoProducto
                            Select p

                ' Lines missing a TipoSegmento get OrdenTipoSegmento 9999 instead of a null order,
                ' so they rank after any product with a real segment order below that value.
                result = (From p In query
                          Select New ProductoAltaModel With
                              {
                                  .IdProducto = p.IdProducto,
                                 .CodigoProducto = p.CodigoProducto, .ProductoTxt = p.Producto.Nombre,
                                 .IdCategoria = p.Producto.IdCategoria, .CategoriaTxt = p.Producto.Categoria.Nombre, .OrdenCategoria = p.Producto.Categoria.Orden,
                                 .IdTipoSegmento = p.Producto.IdTipoSegmento, .TipoSegmentoTxt = p.Producto.TipoSegmento.Nombre, .OrdenTipoSegmento = If(p.Producto.TipoSegmento Is Nothing, 9999, p.Producto.TipoSegmento.Orden),
                                 .IdTipoAlta = p.IdTipoAlta, .TipoAltaTxt = p.TipoAlta.Nombre,
                                 .CantidadExistencias = p.CantidadExistencias, .CantidadAlta = p.CantidadAlta
                              }).ToList
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the same line projection as the saved-lines case of getAllProductos2. It also
        ''' joins the Alta header so each line carries IdAlta, Fecha, Folio and UsuarioCreacion. It
        ''' has no route attribute or token check of its own.
        ''' </summary>
        Public Function getAllAltaProductos(<FromUri()> idAlta As String) As List(Of ProductoAltaModel)
            Dim result As New List(Of ProductoAltaModel)

            Dim query = From p In _dbEntities.AltaProducto
                        Join a In _dbEntities.Alta On p.IdAlta Equals a.IdAlta
                        Where p.IdAlta = idAlta
                        Order By p.CodigoProducto.Length, p.CodigoProducto
                        Select p, a

            result = (From p In query
                      Select New ProductoAltaModel With
                          {
                              .IdProducto = p.p.IdProducto,
                             .CodigoProducto = p.p.CodigoProducto, .ProductoTxt = p.p.Producto.Nombre,
                             .IdCategoria = p.p.Producto.IdCategoria, .CategoriaTxt = p.p.Producto.Categoria.Nombre, .OrdenCategoria = p.p.Producto.Categoria.Orden,
                             .IdTipoSegmento = p.p.Producto.IdTipoSegmento, .TipoSegmentoTxt = p.p.Producto.TipoSegmento.Nombre, .OrdenTipoSegmento = If(p.p.Producto.TipoSegmento Is Nothing, 9999, p.p.Producto.TipoSegmento.Orden),
                             .IdTipoAlta = p.p.IdTipoAlta, .TipoAltaTxt = p.p.TipoAlta.Nombre,
                             .CantidadExistencias = p.p.CantidadExistencias,
                             .CantidadAlta = p.p.CantidadAlta,
                             .IdAlta = p.p.IdAlta, .Fecha = p.a.Fecha, .Folio = p.a.Folio,
                             .UsuarioCreacion = p.a.UsuarioCreacion
                          }).ToList

            Return result
        End Function

        ''' <summary>
        ''' The save order is: header (with its folio counter), then the replaced lines and
        ''' movements, then a Log row committed by the final SaveChanges. The response is the header
        ''' as re-read from the database.
        ''' </summary>
        <HttpPost>
        <Route("alta/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody()> Alta As AltaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            Dim EndPoint = "alta/guardar/" & UUID & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            Dim validar = GlobalFunctions.ValidateToken(token, True, IP)
            If validar.Valido Then
                ' A body that fails model binding is answered with 405 and a message instead of
                ' being saved.
                If ModelState.IsValid Then
                    ' saveAlta commits on its own, so the header and counter are already stored
                    ' before any product line is written.
                    Dim newAlta As Alta = saveAlta(Alta, token)

                    saveProductos(Alta, newAlta, token)

                    'AGREGO EL LOG
                    Dim newLog As New Log
                    newLog.Equipo = UUID
                    ' IP and Usuario come from the token's validation result, not from the
                    ' request's address captured above.
                    newLog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                    newLog.Fecha = GlobalFunctions.MexicoTime(Now)
                    newLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    newLog.TipoItem1 = "Alta"
                    newLog.Item1 = newAlta.IdAlta
                    newLog.TipoItem2 = "Sucursal"
                    newLog.Item2 = Alta.SucursalTxt
                    newLog.TipoItem3 = "Fecha"
                    newLog.Item3 = Alta.FechaTxt2
                    newLog.Detalle = "SE GUARDO LA ALTA DE PRODUCTOS"
                    _dbEntities.Log.Add(newLog)

                    _dbEntities.SaveChanges()
                    ' Re-reading through getAlta gives the client the joined SucursalTxt and
                    ' StatusTxt and the formatted dates, rather than the posted values.
                    Dim result As AltaModel = getAlta(newAlta.IdAlta)

                    Return Request.CreateResponse(Of AltaModel)(HttpStatusCode.OK, result)
                Else
                    Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, EndPoint, "El modelo envíado al WebAPI es inválido"))
                End If
            Else
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If
        End Function

        ''' <summary>
        ''' Inserts or updates by IdAlta. A new Alta takes its id from the branch's running counter
        ''' and gets creation stamps. An existing one gets edit stamps only. Folio, date and branch
        ''' are overwritten in both cases.
        ''' </summary>
        Private Function saveAlta(Alta As AltaSaveModel, token As String) As Alta
            Dim newAlta As Alta
            Dim query = From b In _dbEntities.Alta Where b.IdAlta = Alta.IdAlta Select b
            newAlta = query.SingleOrDefault
            If newAlta Is Nothing Then
                newAlta = New Alta
                _dbEntities.Alta.Add(newAlta)

                ' Single throws if the posted IdSucursal has no Sucursal row, and the save then
                ' stops before anything is committed.
                Dim sucursal As Sucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = Alta.IdSucursal Select s).Single
                ' The counter holds two year digits followed by a three-digit sequence. A zero
                ' counter starts at yy001, for example 30001 when the year's last two digits are
                ' 30.
                If sucursal.Alta = 0 Then
                    sucursal.Alta = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "001")
                Else
                    ' The first two digits of the counter are compared with the current two-digit
                    ' year. A counter of 30015 in year 30 becomes 30016. In year 31 it restarts at
                    ' 31001.
                    If sucursal.Alta.ToString.Substring(0, 2) = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                        'Este es el caso ideal, es el mismo año
                        sucursal.Alta += 1
                    Else
                        'Reinicio con Alta en la nueva añualidad
                        sucursal.Alta = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") & "001")
                    End If
                End If
                ' The id joins the branch's TicketCodigo, "-A" and the counter. For example,
                ' TicketCodigo "T1" with counter 30016 gives "T1-A30016".
                newAlta.IdAlta = sucursal.TicketCodigo & "-A" & sucursal.Alta

                ' New Altas always start with IdStatus "A". Later saves leave the status
                ' untouched.
                newAlta.IdStatus = "A"
                newAlta.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                newAlta.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            Else
                newAlta.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                newAlta.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If

            newAlta.Folio = Alta.Folio
            ' The posted FechaTxt is parsed by ConvertToDate. FechaCreacion and FechaEdicion, by
            ' contrast, use the current Mexico time.
            newAlta.Fecha = GlobalFunctions.ConvertToDate(Alta.FechaTxt)
            newAlta.IdSucursal = Alta.IdSucursal

            ' Sync and FechaSync are cleared on every save, as they are on each line and movement
            ' written in saveProductos.
            newAlta.Sync = Nothing
            newAlta.FechaSync = Nothing

            ' This commit stores the header and the incremented branch counter together. A later
            ' failure in saveProductos leaves both in place.
            _dbEntities.SaveChanges()

            Return newAlta
        End Function

        ''' <summary>
        ''' Replaces, rather than merges, the Alta's lines. Old AltaProducto and SucursalMovimiento
        ''' rows for this IdAlta are deleted, then one line and one stock movement are written per
        ''' posted product.
        ''' </summary>
        Private Sub saveProductos(Alta As AltaSaveModel, newAlta As Alta, token As String)
            ' For a brand-new Alta both queries simply find nothing to remove.
            If newAlta.IdAlta <> "-" Then
                '1.- Si no es nuevo, elimino los productos existentes
                Dim query = From p In _dbEntities.AltaProducto _
                            Where p.IdAlta = newAlta.IdAlta _
                            Select p
                _dbEntities.AltaProducto.RemoveRange(query.ToList)
                Dim queryMov = From m In _dbEntities.SucursalMovimiento _
                               Where m.IdAlta = newAlta.IdAlta _
                               Select m
                _dbEntities.SucursalMovimiento.RemoveRange(queryMov.ToList)
                ' The deletions are committed before new lines are added because the new lines
                ' reuse the same key pattern ("IdAlta-001", "-002", ...).
                _dbEntities.SaveChanges()
            End If

            ' The user name and the branch's IdAlmacen are read once, outside the loop, and reused
            ' for every movement.
            Dim usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            'Almacen de donde provienen las Entradas de Alta
            Dim query08 = (From s In _dbEntities.Sucursal Where s.IdSucursal = newAlta.IdSucursal Select s.IdAlmacen).First
            '2.- Agrego los productos en la tabla de AltaProducto
            Dim contador As Integer = 1
            ' An empty AllProductos leaves the Alta with no lines and no movements.
            For Each p In Alta.AllProductos
                'Guarda el Producto
                Dim newAltaProducto As New AltaProducto
                ' The line key is the Alta id plus a three-digit counter, for example
                ' "T1-A30016-001". Past 999 lines the suffix simply grows to four digits.
                newAltaProducto.IdAltaProducto = newAlta.IdAlta & "-" & contador.ToString().PadLeft(3, "0")
                newAltaProducto.IdAlta = newAlta.IdAlta
                newAltaProducto.IdProducto = p.IdProducto
                newAltaProducto.CodigoProducto = p.CodigoProducto
                newAltaProducto.CantidadExistencias = p.CantidadExistencias
                newAltaProducto.CantidadAlta = p.CantidadAlta
                newAltaProducto.IdTipoAlta = p.IdTipoAlta
                newAltaProducto.Sync = Nothing
                newAltaProducto.FechaSync = Nothing
                _dbEntities.AltaProducto.Add(newAltaProducto)

                ' Each line also records a stock movement with process "ALT" and type "E". Its
                ' origin is the branch's warehouse, it has no destination, and its quantity equals
                ' CantidadAlta.
                Dim newMovimiento As New SucursalMovimiento
                Dim hoy As DateTime = GlobalFunctions.MexicoTime(Now)
                ' The movement date is today's Mexico date with the time stripped. FechaCreacion
                ' keeps the full time.
                newMovimiento.Fecha = New Date(hoy.Year, hoy.Month, hoy.Day)
                newMovimiento.IdTipoProceso = "ALT"
                newMovimiento.IdTipoMovimiento = "E"
                newMovimiento.IdSucursal = newAlta.IdSucursal
                newMovimiento.IdAlmacenOrigen = query08
                newMovimiento.IdAlmacenDestino = Nothing
                newMovimiento.IdAlta = newAlta.IdAlta
                newMovimiento.IdProducto = p.IdProducto
                newMovimiento.CodigoProducto = p.CodigoProducto

                'Agrego la Entrada
                newMovimiento.Cantidad = p.CantidadAlta
                newMovimiento.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                newMovimiento.UsuarioCreacion = usuario
                newMovimiento.Sync = Nothing
                newMovimiento.FechaSync = Nothing
                _dbEntities.SucursalMovimiento.Add(newMovimiento)

                ' Saving inside the loop commits each line and its movement as they are built. The
                ' save after the loop then finds nothing pending.
                _dbEntities.SaveChanges()

                contador += 1
            Next
            _dbEntities.SaveChanges()
        End Sub

        ''' <summary>
        ''' Deletes an Alta with three immediate SQL statements, then logs the deletion through the
        ''' tracked context.
        ''' </summary>
        <HttpPost>
        <Route("alta/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody()> Alta As AltaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            Dim EndPoint = "alta/eliminar/" & UUID & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            Dim validar = GlobalFunctions.ValidateToken(token, True, IP)
            If validar.Valido Then
                If ModelState.IsValid Then
                    ' Movements and lines are removed before the header row they refer to.
                    ' ExecuteSqlCommand runs each one at once, outside SaveChanges.
                    Dim strSQL1 = "DELETE FROM SucursalMovimiento WHERE IdAlta = @IdAlta"
                    Dim parameters1 As New List(Of SqlClient.SqlParameter)
                    parameters1.Add(New SqlClient.SqlParameter("@IdAlta", Alta.IdAlta))
                    _dbEntities.Database.ExecuteSqlCommand(strSQL1, parameters1.ToArray)

                    Dim strSQL2 = "DELETE FROM AltaProducto WHERE IdAlta = @IdAlta"
                    Dim parameters2 As New List(Of SqlClient.SqlParameter)
                    parameters2.Add(New SqlClient.SqlParameter("@IdAlta", Alta.IdAlta))
                    _dbEntities.Database.ExecuteSqlCommand(strSQL2, parameters2.ToArray)

                    Dim strSQL3 = "DELETE FROM Alta WHERE IdAlta = @IdAlta"
                    Dim parameters3 As New List(Of SqlClient.SqlParameter)
                    parameters3.Add(New SqlClient.SqlParameter("@IdAlta", Alta.IdAlta))
                    _dbEntities.Database.ExecuteSqlCommand(strSQL3, parameters3.ToArray)

                    'AGREGO EL LOG
                    Dim newLog As New Log
                    newLog.Equipo = UUID
                    newLog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                    newLog.Fecha = GlobalFunctions.MexicoTime(Now)
                    newLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    newLog.TipoItem1 = "Alta"
                    newLog.Item1 = Alta.IdAlta
                    newLog.TipoItem2 = "Sucursal"
                    newLog.Item2 = Alta.SucursalTxt
                    newLog.TipoItem3 = "Fecha"
                    newLog.Item3 = Alta.FechaTxt2
                    newLog.Detalle = "SE ELIMINO LA Alta"
                    ' The Log row is only written by the SaveChanges below. If that fails, the
                    ' three deletions have already happened.
                    _dbEntities.Log.Add(newLog)

                    _dbEntities.SaveChanges()

                    ' True is returned even when no row matched the posted IdAlta.
                    Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
                Else
                    Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, EndPoint, "El modelo envíado al WebAPI es inválido"))
                End If
            Else
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, EndPoint, "El token es inválido"))
            End If
        End Function

        ''' <summary>
        ''' Builds the header view used after a save, with the same "IdAlmacen - Nombre" branch
        ''' label as the list query.
        ''' </summary>
        Private Function getAlta(idAlta As String) As AltaModel
            Dim result As AltaModel
            Dim query As IQueryable(Of AltaModel) = From i In _dbEntities.Alta Where i.IdAlta = idAlta _
                                                      Select New AltaModel With {.IdAlta = i.IdAlta, .Fecha = i.Fecha, .IdSucursal = i.IdSucursal, .SucursalTxt = i.Sucursal.IdAlmacen & " - " & i.Sucursal.Nombre, .IdStatus = i.IdStatus, .StatusTxt = i.Status.Nombre}
            ' SingleOrDefault gives Nothing for an unknown id. That case is answered with a model
            ' flagged Ok False and a message instead of a null.
            result = query.SingleOrDefault
            If result Is Nothing Then
                result = New AltaModel
                result.Ok = False
                result.Msg = "No existe Alta con ese IdAlta"
            Else
                ' Formatting is done after the query, as in getAllAltas, because the helpers
                ' cannot be translated to SQL.
                result.FechaTxt = GlobalFunctions.DateToWebApp(result.Fecha)
                result.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(result.Fecha)
                result.Ok = True
            End If

            Return result
        End Function

    End Class
End Namespace
