Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    Public Class BajaController
        Inherits ApiController

        ''' <summary>
        ''' Single data context created per controller instance and shared by every action and
        ''' helper below, so entities loaded in saveBaja are the same tracked objects that
        ''' saveProductos and the later SaveChanges calls see.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities

        Public Sub New()
            _dbEntities = New AlraTecPoSEntities
        End Sub

        ''' <summary>
        ''' Lists the bajas of one branch or of the user's allowed branches, optionally limited to
        ''' an inclusive date range, newest day first, then by branch order and IdBaja descending.
        ''' </summary>
        <Route("baja/getAllBajas/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{token}")>
        <HttpGet>
        Public Function getAllBajas(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> token As String) As HttpResponseMessage
            ' Request path rebuilt from the route values only so it can be reported inside the
            ' ErrorModel on failure.
            Dim path As String = "baja/getAllBajas/" & idSucursal & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not ValidateToken(token, ip:=ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            ' Only when all three route values are "-" does the range default to the last 30 days
            ' up to today in Mexico time; a "-" branch with explicit dates keeps those dates.
            If idSucursal = "-" AndAlso fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            Dim parametros As New List(Of SqlParameter)
            Dim filtroSucursal As String = String.Empty
            ' Both "-" and "000" mean "all branches the user may see"; the user's Sucursales
            ' column is a comma-separated list of branch ids, and a null list or one containing
            ' "000" leaves filtroSucursal empty so no branch restriction is applied.
            If idSucursal = "-" Or idSucursal = "000" Then
                Dim idUsuario As Integer = ValidateToken(token, ip:=ip).IdUsuario
                ' Single throws unless exactly one Usuario row matches the id taken from the
                ' token.
                Dim sucursales As String = _dbEntities.Usuario.Where(Function(u) u.IdUsuario = idUsuario).Select(Function(u) u.Sucursales).Single
                If Not sucursales Is Nothing Then
                    If Not sucursales.Split(","c).Contains("000") Then
                        ' The leading 'x-x' item lets every branch be appended with a leading
                        ' comma; for "001,002" the filter becomes " AND b.IdSucursal IN
                        ' ('x-x',@suc0,@suc1) " with two matching parameters.
                        filtroSucursal = " AND b.IdSucursal IN ('x-x'"
                        Dim arrSucursales As String() = sucursales.Split(",")
                        For Each suc As String In arrSucursales
                            ' The parameter index is taken from parametros.Count before the Add,
                            ' so the name written into the SQL and the name given to the
                            ' SqlParameter are always the same.
                            filtroSucursal += $",@suc{parametros.Count}"
                            parametros.Add(New SqlParameter($"@suc{parametros.Count}", suc))
                        Next
                        filtroSucursal += ") "
                    End If
                End If
            Else
                ' A specific branch id is still passed as a parameter, never concatenated into the
                ' SQL.
                filtroSucursal = " AND b.IdSucursal IN (@idSucursal) "
                parametros.Add(New SqlParameter("@idSucursal", idSucursal))
            End If

            ' Both date parameters are always added, even when the IIf below leaves them out of
            ' the SQL because one of the dates is "-".
            parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
            parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))

            Dim sql As String = "SELECT b.IdBaja, b.Folio,
                                    CONVERT(date, b.fecha) as Fecha, 
	                                b.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
	                                b.IdStatus, st.nombre as StatusTxt
                                FROM baja b
	                                JOIN Sucursal suc ON b.IdSucursal = suc.IdSucursal
									JOIN Status st ON b.IdStatus = st.IdStatus
                                WHERE b.fecha > '2021-01-01' -- Trae bajas del 2021 para adelante
                                    " & filtroSucursal & IIf(fechaInicialTxt <> "-" And fechaFinalTxt <> "-", " AND (convert(date, b.fecha) >= @fechaInicial AND convert(date, b.fecha) <= @fechaFinal) ", "") & "
                                ORDER BY CONVERT(date, b.fecha) DESC, suc.Orden, b.IdBaja DESC"

            ' Raw SQL is mapped by column name onto BajaModel, so the aliases Fecha, SucursalTxt
            ' and StatusTxt must match its property names.
            Dim lista As List(Of BajaModel) = _dbEntities.Database.SqlQuery(Of BajaModel)(sql, parametros.ToArray).ToList
            For Each baja As BajaModel In lista
                ' Display texts are filled in memory after the query because the formatting
                ' helpers cannot run inside SQL.
                baja.FechaTxt = DateToWebApp(baja.Fecha)
                baja.FechaTxt2 = FechaMayusculasMinusculas(baja.Fecha)
            Next
            Return Request.CreateResponse(Of List(Of BajaModel))(HttpStatusCode.OK, lista)
        End Function

        ''' <summary>
        ''' Token-checked wrapper that returns the product lines of one baja, or a fresh template
        ''' when idBaja is "-".
        ''' </summary>
        <Route("baja/getAllProductos/{idBaja}/{token}")>
        <HttpGet>
        Public Function getAllProductos(<FromUri> idBaja As String, <FromUri> token As String) As HttpResponseMessage
            Dim path As String = "baja/getAllProductos/" & idBaja & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not ValidateToken(token, ip:=ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            Dim lstProductos As List(Of ProductoBajaModel) = getAllProductos2(idBaja)
            Return Request.CreateResponse(Of List(Of ProductoBajaModel))(HttpStatusCode.OK, lstProductos)
        End Function

        ''' <summary>
        ''' "-" builds an empty baja from the current stock of the active branch: every existing
        ''' product with its first-day quantity as CantidadExistencias and CantidadBaja set to 0.
        ''' Any other id reads the saved BajaProducto rows.
        ''' </summary>
        Public Function getAllProductos2(<FromUri> idBaja As String) As List(Of ProductoBajaModel)
            Dim lstProds As New List(Of ProductoBajaModel)
            If idBaja = "-" Then
                ' Takes the first SucursalActiva row; no order is applied, so with several rows
                ' the branch chosen is whichever the database returns first.
                Dim idSucursal As String = _dbEntities.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault
                Dim sFecha As String = DateTimeToWebAPI(New Date(Now.Year, Now.Month, Now.Day))
                ' A separate ExistenciasController is created only to reuse its stock query; it
                ' uses its own data context, not _dbEntities.
                Dim exisControll As New ExistenciasController
                Dim lst As List(Of ProductoExistenciaModel) = exisControll.getAllExistencias2(idSucursal, sFecha)
                For Each existencia As ProductoExistenciaModel In lst
                    Dim r As New ProductoBajaModel
                    r.IdProducto = existencia.IdProducto
                    r.CodigoProducto = existencia.CodigoProducto
                    r.ProductoTxt = existencia.ProductoTxt
                    r.IdCategoria = existencia.IdCategoria
                    r.CategoriaTxt = existencia.CategoriaTxt
                    r.OrdenCategoria = existencia.OrdenCategoria
                    r.IdTipoSegmento = existencia.IdTipoSegmento
                    r.TipoSegmentoTxt = existencia.TipoSegmentoTxt
                    r.OrdenTipoSegmento = existencia.OrdenTipoSegmento
                    r.IdStatus = existencia.IdStatus
                    r.CantidadExistencias = existencia.CantidadExistenciasDia1
                    r.CantidadBaja = 0
                    lstProds.Add(r)
                Next
            Else
                ' Sorting by code length before code gives numeric-looking codes a natural order,
                ' e.g. "9" before "10" before "100", where plain text order would put "10" and
                ' "100" before "9".
                lstProds = (From p In _dbEntities.BajaProducto
                            Where p.IdBaja = idBaja
                            Order By p.CodigoProducto.Length, p.CodigoProducto
                            Select New ProductoBajaModel With {
                                .IdProducto = p.IdProducto,
                                .CodigoProducto = p.CodigoProducto,
                                .ProductoTxt = p.Producto.Nombre,
                                .IdCategoria = p.Producto.IdCategoria,
                                .CategoriaTxt = p.Producto.Categoria.Nombre,
                                .OrdenCategoria = CInt(p.Producto.Categoria.Orden),
                                .IdTipoSegmento = p.Producto.IdTipoSegmento,
                                .TipoSegmentoTxt = p.Producto.TipoSegmento.Nombre,
                                .OrdenTipoSegmento = If(p.Producto.TipoSegmento Is Nothing, 9999, p.Producto.TipoSegmento.Orden),
                                .IdTipoBaja = p.IdTipoBaja,
                                .TipoBajaTxt = p.TipoBaja.Nombre,
                                .CantidadExistencias = p.CantidadExistencias,
                                .CantidadBaja = p.CantidadBaja
                            }).ToList
            End If
            Return lstProds
        End Function

        ''' <summary>
        ''' Same product projection as the saved-baja branch of getAllProductos2, but joined to Baja
        ''' so every row also carries the header's IdBaja, Fecha, Folio and UsuarioCreacion; an
        ''' unknown id yields an empty list.
        ''' </summary>
        Public Function getAllBajaProductos(<FromUri> idBaja As String) As List(Of ProductoBajaModel)
            Dim lstProds As New List(Of ProductoBajaModel)
            lstProds = (From p In _dbEntities.BajaProducto
                        Join a In _dbEntities.Baja On p.IdBaja Equals a.IdBaja
                        Where p.IdBaja = idBaja
                        Order By p.CodigoProducto.Length, p.CodigoProducto
                        Select New ProductoBajaModel With {
                            .IdProducto = p.IdProducto,
                            .CodigoProducto = p.CodigoProducto,
                            .ProductoTxt = p.Producto.Nombre,
                            .IdCategoria = p.Producto.IdCategoria,
                            .CategoriaTxt = p.Producto.Categoria.Nombre,
                            .OrdenCategoria = CInt(p.Producto.Categoria.Orden),
                            .IdTipoSegmento = p.Producto.IdTipoSegmento,
                            .TipoSegmentoTxt = p.Producto.TipoSegmento.Nombre,
                            .OrdenTipoSegmento = If(p.Producto.TipoSegmento Is Nothing, 9999, p.Producto.TipoSegmento.Orden),
                            .IdTipoBaja = p.IdTipoBaja,
                            .TipoBajaTxt = p.TipoBaja.Nombre,
                            .CantidadExistencias = p.CantidadExistencias,
                            .CantidadBaja = p.CantidadBaja,
                            .IdBaja = p.IdBaja,
                            .Fecha = a.Fecha,
                            .Folio = a.Folio,
                            .UsuarioCreacion = a.UsuarioCreacion
                        }).ToList
            Return lstProds
        End Function

        ''' <summary>
        ''' Creates or updates a baja and replaces all of its product lines and stock movements,
        ''' logs the action, and returns the stored header re-read through getBaja.
        ''' </summary>
        <Route("baja/guardar/{UUID}/{token}")>
        <HttpPost>
        Public Function guardar(<FromBody> ByVal baja As BajaSaveModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim path As String = "baja/guardar/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not ValidateToken(token, ip:=ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            ' An invalid body is answered with 405 MethodNotAllowed, not 400.
            If Not ModelState.IsValid() Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))
            End If

            ' saveBaja commits the header (and, for a new baja, the branch counter) first, so
            ' saveProductos can key every line and movement on the generated IdBaja.
            Dim newBaja As Baja = saveBaja(baja, token)
            saveProductos(baja, newBaja, token)

            Dim log As New Log
            log.Equipo = UUID
            ' IP and user for the log come from the token data, not from the request address read
            ' above.
            log.IP = ValidateToken(token, False).IP
            log.Fecha = MexicoTime(Now)
            log.Usuario = ValidateToken(token, False).Usuario
            log.TipoItem1 = "Baja"
            log.Item1 = newBaja.IdBaja
            log.TipoItem2 = "Sucursal"
            log.Item2 = baja.SucursalTxt
            log.TipoItem3 = "Fecha"
            log.Item3 = baja.FechaTxt2
            log.Detalle = "SE GUARDO LA BAJA DE PRODUCTOS"
            _dbEntities.Log.Add(log)

            ' This save only persists the log row; the baja and its products were already
            ' committed by the helpers.
            _dbEntities.SaveChanges()

            Dim bajaModel As BajaModel = getBaja(newBaja.IdBaja)
            Return Request.CreateResponse(Of BajaModel)(HttpStatusCode.OK, bajaModel)
        End Function

        ''' <summary>
        ''' Looks the baja up by the incoming IdBaja; no match means a new baja with a generated id,
        ''' otherwise only the edit stamp changes. Folio, date, branch and cleared sync fields are
        ''' set in both cases.
        ''' </summary>
        Private Function saveBaja(baja As BajaSaveModel, token As String) As Baja
            Dim newBaja = (From b In _dbEntities.Baja
                           Where b.IdBaja = baja.IdBaja
                           Select b).SingleOrDefault

            If newBaja Is Nothing Then
                newBaja = New Baja
                _dbEntities.Baja.Add(newBaja)

                ' Single throws if the body's IdSucursal does not match exactly one branch.
                Dim sucursal As Sucursal = (From s In _dbEntities.Sucursal
                                            Where s.IdSucursal = baja.IdSucursal
                                            Select s).Single

                ' Sucursal.Baja is a per-branch counter whose first two digits are the two-digit
                ' year and whose last three count bajas in that year: while yy is 31, counter
                ' 31005 becomes 31006; a zero counter or one from another year restarts at yy
                ' followed by 001.
                If sucursal.Baja = 0 Then
                    sucursal.Baja = MexicoTime(Now).ToString("yy") & "001"
                Else
                    If sucursal.Baja.ToString.Substring(0, 2) = MexicoTime(Now).ToString("yy") Then
                        sucursal.Baja += 1
                    Else
                        sucursal.Baja = MexicoTime(Now).ToString("yy") & "001"
                    End If
                End If

                ' The id combines the branch's TicketCodigo with the counter, e.g. TicketCodigo
                ' "X" and counter 31006 give "X-B31006".
                newBaja.IdBaja = sucursal.TicketCodigo & "-B" & sucursal.Baja
                newBaja.IdStatus = "A"
                newBaja.FechaCreacion = MexicoTime(Now)
                newBaja.UsuarioCreacion = ValidateToken(token, False).Usuario
            Else
                newBaja.FechaEdicion = MexicoTime(Now)
                newBaja.UsuarioEdicion = ValidateToken(token, False).Usuario
            End If

            newBaja.Folio = baja.Folio
            newBaja.Fecha = ConvertToDate(baja.FechaTxt)
            newBaja.IdSucursal = baja.IdSucursal

            ' Clearing Sync and FechaSync on every save marks the record as changed for whatever
            ' process reads those fields.
            newBaja.Sync = Nothing
            newBaja.FechaSync = Nothing

            ' Saves here so the new id and the incremented branch counter are stored before any
            ' product row references them.
            _dbEntities.SaveChanges()
            Return newBaja
        End Function

        ''' <summary>
        ''' Replaces the baja's lines: deletes every existing BajaProducto and SucursalMovimiento
        ''' tied to the id, then adds one line and one outgoing stock movement per product in the
        ''' body.
        ''' </summary>
        Private Sub saveProductos(baja As BajaSaveModel, newBaja As Baja, token As String)
            ' For a brand-new baja the delete queries simply find nothing; the old rows are
            ' removed and saved before the new ones are added, so the regenerated line ids (-001,
            ' -002, …) cannot collide with the old ones.
            If Not newBaja.IdBaja = "-" Then
                'Eliminar
                Dim prods As List(Of BajaProducto) = (From p In _dbEntities.BajaProducto
                                                      Where p.IdBaja = newBaja.IdBaja
                                                      Select p).ToList
                _dbEntities.BajaProducto.RemoveRange(prods)
                Dim movs As List(Of SucursalMovimiento) = (From m In _dbEntities.SucursalMovimiento
                                                           Where m.IdBaja = newBaja.IdBaja
                                                           Select m).ToList
                _dbEntities.SucursalMovimiento.RemoveRange(movs)
                _dbEntities.SaveChanges()
            End If

            Dim usuario As String = ValidateToken(token, False).Usuario

            ' First throws if the baja's branch has no Sucursal row; the branch's warehouse is
            ' recorded as the movement's origin.
            Dim idAlmacenOrigen As String = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = newBaja.IdSucursal).Select(Function(s) s.IdAlmacen).First

            Dim cont As Integer = 1
            For Each producto In baja.AllProductos
                Dim bajaProducto As New BajaProducto
                ' Line ids are the baja id plus a three-digit sequence in body order, e.g.
                ' "X-B31006-001", "X-B31006-002"; past 999 the number simply grows to four digits.
                bajaProducto.IdBajaProducto = newBaja.IdBaja & "-" & cont.ToString.PadLeft(3, "0")
                bajaProducto.IdBaja = newBaja.IdBaja
                bajaProducto.IdProducto = producto.IdProducto
                bajaProducto.CodigoProducto = producto.CodigoProducto
                bajaProducto.CantidadExistencias = producto.CantidadExistencias
                bajaProducto.CantidadBaja = producto.CantidadBaja
                bajaProducto.IdTipoBaja = producto.IdTipoBaja
                bajaProducto.Sync = Nothing
                bajaProducto.FechaSync = Nothing
                _dbEntities.BajaProducto.Add(bajaProducto)

                ' The movement is dated today in Mexico time with the time part dropped, not on
                ' the baja's own Fecha.
                Dim hoy As Date = MexicoTime(Now)
                Dim movimiento As New SucursalMovimiento With {
                    .Fecha = New Date(hoy.Year, hoy.Month, hoy.Day),
                    .IdTipoProceso = "SAL",
                    .IdTipoMovimiento = "S",
                    .IdSucursal = newBaja.IdSucursal,
                    .IdAlmacenOrigen = idAlmacenOrigen,
                    .IdAlmacenDestino = Nothing,
                    .IdBaja = newBaja.IdBaja,
                    .IdProducto = producto.IdProducto,
                    .CodigoProducto = producto.CodigoProducto,
                    .Cantidad = -1 * producto.CantidadBaja,
                    .FechaCreacion = MexicoTime(Now),
                    .UsuarioCreacion = usuario,
                    .Sync = Nothing,
                    .FechaSync = Nothing
                }
                _dbEntities.SucursalMovimiento.Add(movimiento)

                ' Each product's line and movement are committed as the loop goes, so a failure
                ' partway leaves the earlier products already saved.
                _dbEntities.SaveChanges()
                cont += 1
            Next

            _dbEntities.SaveChanges()
        End Sub

        ''' <summary>
        ''' Deletes a baja with its product lines and stock movements by IdBaja, then logs the
        ''' deletion; only IdBaja, SucursalTxt and FechaTxt2 from the body are used.
        ''' </summary>
        <Route("baja/eliminar/{UUID}/{token}")>
        <HttpPost>
        Public Function eliminar(<FromBody> baja As BajaSaveModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim path As String = "baja/eliminar/" & UUID & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            If Not ValidateToken(token, ip:=ip).Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            If Not ModelState.IsValid() Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))
            End If

            ' Movements and product lines are deleted before the header so no row referencing the
            ' baja remains when the Baja row goes; these commands run immediately against the
            ' database, outside the context's change tracking.
            Dim sqlMovimientos As String = "DELETE FROM SucursalMovimiento WHERE IdBaja = @IdBaja"
            Dim paramsMovmiento As New List(Of SqlParameter)
            paramsMovmiento.Add(New SqlParameter("@IdBaja", baja.IdBaja))
            _dbEntities.Database.ExecuteSqlCommand(sqlMovimientos, paramsMovmiento.ToArray)

            Dim sqlProductos As String = "DELETE FROM BajaProducto WHERE IdBaja = @IdBaja"
            Dim params2 As New List(Of SqlParameter)
            params2.Add(New SqlParameter("@IdBaja", baja.IdBaja))
            _dbEntities.Database.ExecuteSqlCommand(sqlProductos, params2.ToArray)

            Dim sql As String = "DELETE FROM Baja WHERE IdBaja = @IdBaja"
            Dim params3 As New List(Of SqlParameter)
            params3.Add(New SqlParameter("@IdBaja", baja.IdBaja))
            ' An unknown IdBaja deletes nothing and still reaches the log and the OK response.
            _dbEntities.Database.ExecuteSqlCommand(sql, params3.ToArray)

            Dim log As New Log
            log.Equipo = UUID
            log.IP = ValidateToken(token, False).IP
            log.Fecha = MexicoTime(Now)
            log.Usuario = ValidateToken(token, False).Usuario
            log.TipoItem1 = "Baja"
            log.Item1 = baja.IdBaja
            log.TipoItem2 = "Sucursal"
            log.Item2 = baja.SucursalTxt
            log.TipoItem3 = "Fecha"
            log.Item3 = baja.FechaTxt2
            log.Detalle = "SE ELIMINO LA BAJA"
            _dbEntities.Log.Add(log)

            ' Only the log row is pending here; the deletes above were already executed.
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
        End Function

        ''' <summary>
        ''' Reads one baja header projected to BajaModel; instead of returning Nothing for an
        ''' unknown id it returns an empty model with Ok False and an explanatory Msg, so callers
        ''' check Ok.
        ''' </summary>
        Private Function getBaja(idBaja As String) As BajaModel
            Dim baja = (From i In _dbEntities.Baja
                        Where i.IdBaja = idBaja
                        Select New BajaModel With {
                            .IdBaja = i.IdBaja,
                            .Fecha = i.Fecha,
                            .IdSucursal = i.IdSucursal,
                            .SucursalTxt = i.Sucursal.IdAlmacen & " - " & i.Sucursal.Nombre,
                            .IdStatus = i.IdStatus,
                            .StatusTxt = i.Status.Nombre
                        }).SingleOrDefault

            If baja Is Nothing Then
                baja = New BajaModel
                baja.Ok = False
                baja.Msg = "No existe baja con ese IdBaja"
            Else
                ' Display texts are formatted in memory after the query because the helpers cannot
                ' be translated to SQL.
                baja.FechaTxt = DateToWebApp(baja.Fecha)
                baja.FechaTxt2 = FechaMayusculasMinusculas(baja.Fecha)
                baja.Ok = True
            End If

            Return baja
        End Function

    End Class

End Namespace
