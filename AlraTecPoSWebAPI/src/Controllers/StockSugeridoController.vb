Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports System.IO

Namespace Controllers
    ''' <summary>
    ''' Suggests whether each active product's top stock level (NivelVerde) at a branch should go up
    ''' or down, based on how its daily stock fell into four bands over recent sale days, and saves
    ''' the result with its own folio. calcular picks the products and their current levels, splits
    ''' each level into thirds with CalcularTercios, collects daily stock through
    ''' ExistenciasController, classifies every day, and hands the filled model to Guardar. Guardar
    ''' advances the branch's per-year counter, saves one header row, then one row per product and
    ''' one per product-day. importarStock reads per-branch levels from a spreadsheet in ~/tmp,
    ''' saves them through SucursalController and touches the "Sucursales" sync record. Every method
    ''' shares the single _dbEntities context.
    ''' </summary>
    Public Class StockSugeridoController
        Inherits ApiController

        ''' <summary>
        ''' One context serves the whole request: Guardar and importarStock reload Sucursal rows
        ''' through it, so changes made earlier in the same request are seen and saved by later
        ''' SaveChanges calls.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        <Route("stockSugerido/calcular/{idSucursal}/{token}")>
        <HttpGet>
        Public Function calcular(<FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage
            ' Used only as the path reported in the error body when the token is rejected.
            Dim url As String = "stockSugerido/calcular/" & idSucursal & "/" & token

            ' ****************************************************************************
            '   REVISO TOKEN
            ' ****************************************************************************
            Dim userHostAddress As String = HttpContext.Current.Request.UserHostAddress
            ' A rejected token ends the call with 401 before any database access.
            If Not GlobalFunctions.ValidateToken(token, True, userHostAddress).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' ****************************************************************************

            Dim model As New AllStockSugeridoModel

            ' Fixed parameters: 45 evaluated days, a 50% share of days to trigger a change, and an
            ' adjustment of one unit. Guardar stores them with the header row.
            model.DiasAEvaluar = 45
            model.PorcentajeEnRojoParaSugerirCambio = 50
            model.PorcentajeEnVerdeParaSugerirCambio = 50
            model.CantidadProductosAjuste = 1

            ' Single throws if the branch id is unknown or matches more than one row.
            Dim sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Single()

            ' Branches of type "CON" get HTTP 200 with Ok = False and this message, and nothing is
            ' computed or saved.
            If sucursal.IdTipoSucursal = "CON" Then
                model.Ok = False
                model.Msg = "Solo aplica para concesiones"
                Return Request.CreateResponse(HttpStatusCode.OK, model)
            End If

            ' Ordering by code length before the code itself makes shorter codes come first, so
            ' "9" sorts before "10" instead of after it.
            Dim allProductos = _dbEntities.Producto _
                .Where(Function(p) p.Sucursal = True And p.IdStatus = "A" And p.IdCategoria = "PAST") _
                .OrderBy(Function(p) p.CodigoProducto.Length) _
                .ThenBy(Function(p) p.CodigoProducto) _
                .Select(Function(p) New StockSugeridoModel With {.IdProducto = p.IdProducto, .CodigoProducto = p.CodigoProducto, .ProductoTxt = p.Nombre}).Distinct().ToList()

            Dim allCodigosProducto = allProductos.Select(Function(a) a.CodigoProducto).Distinct().ToList()
            ' The query is not run here; it runs when allCurVal calls ToList, with the code list
            ' sent as a Contains filter.
            Dim allExistenciasActuales = _dbEntities.SucursalProducto _
                .Where(Function(p) allCodigosProducto.Contains(p.CodigoProducto) And p.IdStatus = "A" And p.IdSucursal = idSucursal)

            Dim allCurVal = allExistenciasActuales.Select(Function(p) New StockSugeridoModel() With {
                    .IdProducto = p.IdProducto,
                    .CodigoProducto = p.CodigoProducto,
                    .NivelVerde = p.Maximo,
                    .FechaNivel = p.FechaCreacion
                }).Distinct().ToList()

            ' A product can have several branch rows; the Maximo of the row with the latest
            ' FechaCreacion wins. With no row, DefaultIfEmpty yields Nothing, and the product is
            ' dropped just below.
            For Each existencia In allProductos
                Dim curVal = (From o In allCurVal
                              Where o.CodigoProducto = existencia.CodigoProducto
                              Order By o.FechaNivel Descending
                              Select o.NivelVerde).DefaultIfEmpty().FirstOrDefault()
                existencia.NivelVerde = curVal
            Next

            ' Keeping only levels above 2 guarantees NivelRojo is at least 1 in CalcularTercios,
            ' and that NivelVerde.Value is never read on Nothing.
            allProductos = allProductos.Where(Function(a) a.NivelVerde IsNot Nothing AndAlso a.NivelVerde > 2).Select(Function(a) a).ToList

            allProductos = CalcularTercios(allProductos)

            ' Returns each distinct calendar day with a sale, strictly before today, minus every
            ' day inside any stockSugeridoCalendario range, newest first. Index 0 is therefore the
            ' most recent usable day.
            Dim sqlFechas As String = "SELECT convert(date, v.fecha) as fecha
                                FROM venta v
                                WHERE convert(date, v.fecha) NOT IN (
	                                SELECT convert(date, v2.fecha)
	                                FROM venta v2
		                                JOIN stockSugeridoCalendario cal ON convert(date, v2.fecha) >= cal.fechaInicial AND convert(date, v2.fecha) <= cal.fechaFinal
	                                GROUP BY convert(date, v2.fecha) 
                                ) 
                                    AND convert(date, v.fecha) < convert(date, GETDATE())
                                GROUP BY convert(date, v.fecha) 
                                ORDER BY convert(date, v.fecha) DESC"
            Dim allFechas As List(Of StockSugeridoFechaModel) = Me._dbEntities.Database.SqlQuery(Of StockSugeridoFechaModel)(sqlFechas).ToList()

            ' Valido fechas
            If allFechas.Count < model.DiasAEvaluar Then
                ' With fewer than 45 usable days the call answers 200 with Ok = False, and no
                ' suggestion is saved.
                model.Ok = False
                model.Msg = "Se requieren " & model.DiasAEvaluar & " días para hacer la sugerencia. Solo hay " & allFechas.Count & " días disponibles"
                Return Request.CreateResponse(HttpStatusCode.OK, model)
            End If

            Dim eController As New ExistenciasController()
            ' Obtengo tabla completa de existencias
            Dim allExistencias As New List(Of ProductoExistenciaModel)
            ' Loads stock only for the 45 most recent days, once for the whole branch. Each
            ' product then looks its days up in this list instead of querying again.
            For Each fechaObj In allFechas.GetRange(0, model.DiasAEvaluar)
                allExistencias.AddRange(eController.getExistenciasDia(idSucursal, 0, "", fechaObj.Fecha))
            Next

            ' Recorro todos los productos
            For Each producto In allProductos
                Dim existencias = New List(Of StockSugeridoFechaModel)

                ' Each product gets its own copy of the day list. Because of the earlier check it
                ' always holds at least 45 days.
                existencias.AddRange(allFechas.ToList())

                ' Si no hay suficientes datos para obtener una sugerencia
                If existencias.Count < model.DiasAEvaluar Then
                    producto.Sugerencia = False
                    producto.SugerenciaNivelVerde = producto.NivelVerde
                    producto.SugerenciaAjuste = "0"
                    producto.SugerenciaError = "No hay suficientes datos: " & existencias.Count & " días"
                    GoTo FinalizaProducto
                End If

                ' Only the same 45 most recent days that were preloaded are evaluated.
                existencias = existencias.GetRange(0, model.DiasAEvaluar)

                ' Recorro todas las existencias y calculo producto.PorcentajeRojo y producto.PorcentajeVerde
                For Each existenciaObj In existencias
                    ' SingleOrDefault throws if the stock list has two rows for the same day and
                    ' product code.
                    Dim existenciaDia = allExistencias.Where(Function(e) e.Fecha = existenciaObj.Fecha And e.CodigoProducto = producto.CodigoProducto).SingleOrDefault()

                    ' Refetches a day only when no product at all has stock for it. A product
                    ' simply missing from a day that has data keeps Nothing, which counts as zero
                    ' stock.
                    If existenciaDia Is Nothing AndAlso Not allExistencias.Any(Function(e) e.Fecha = existenciaObj.Fecha) Then
                        allExistencias.AddRange(eController.getExistenciasDia(idSucursal, 0, "", existenciaObj.Fecha))
                        existenciaDia = allExistencias.Where(Function(e) e.Fecha = existenciaObj.Fecha And e.CodigoProducto = producto.CodigoProducto).SingleOrDefault()
                    End If

                    Dim CantidadExistencias As Integer = 0
                    If existenciaDia IsNot Nothing Then
                        CantidadExistencias = existenciaDia.CantidadExistencias
                    End If

                    ' Negative stock is clamped to zero, so it lands in the red band like an empty
                    ' shelf.
                    If CantidadExistencias < 0 Then
                        CantidadExistencias = 0
                    End If

                    ' Bands are inclusive at the top: red is 0..NivelRojo, yellow up to
                    ' NivelAmarillo, green up to NivelVerde, blue is above it. With NivelVerde 10
                    ' (red 3, yellow 7): 3 is red, 7 yellow, 10 green, 11 blue.
                    If CantidadExistencias <= producto.NivelRojo Then
                        producto.CantidadRojo += 1
                        producto.AllFechas.Add(New StockSugeridoFechaModel With {.Fecha = existenciaObj.Fecha, .FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(existenciaObj.Fecha), .Existencias = CantidadExistencias, .Rojo = True, .Amarillo = False, .Verde = False, .Azul = False})
                    ElseIf CantidadExistencias > producto.NivelRojo And CantidadExistencias <= producto.NivelAmarillo Then
                        producto.CantidadAmarillo += 1
                        producto.AllFechas.Add(New StockSugeridoFechaModel With {.Fecha = existenciaObj.Fecha, .FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(existenciaObj.Fecha), .Existencias = CantidadExistencias, .Rojo = False, .Amarillo = True, .Verde = False, .Azul = False})
                    ElseIf CantidadExistencias <= producto.NivelVerde And CantidadExistencias > producto.NivelAmarillo Then
                        producto.CantidadVerde += 1
                        producto.AllFechas.Add(New StockSugeridoFechaModel With {.Fecha = existenciaObj.Fecha, .FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(existenciaObj.Fecha), .Existencias = CantidadExistencias, .Rojo = False, .Amarillo = False, .Verde = True, .Azul = False})
                    ElseIf CantidadExistencias > producto.NivelVerde Then
                        producto.CantidadAzul += 1
                        producto.AllFechas.Add(New StockSugeridoFechaModel With {.Fecha = existenciaObj.Fecha, .FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(existenciaObj.Fecha), .Existencias = CantidadExistencias, .Rojo = False, .Amarillo = False, .Verde = False, .Azul = True})
                    End If
                Next


                ' "/" is floating-point division here, so 23 red days out of 45 gives 51.1%,
                ' rounded to one decimal.
                producto.PorcentajeRojo = Math.Round(producto.CantidadRojo / model.DiasAEvaluar * 100, 1)
                producto.PorcentajeAmarillo = Math.Round(producto.CantidadAmarillo / model.DiasAEvaluar * 100, 1)
                producto.PorcentajeVerde = Math.Round(producto.CantidadVerde / model.DiasAEvaluar * 100, 1)
                producto.PorcentajeAzul = Math.Round(producto.CantidadAzul / model.DiasAEvaluar * 100, 1)

                ' Red on at least half the days suggests raising NivelVerde by one, e.g. 10
                ' becomes 11 with adjustment "+1".
                If producto.PorcentajeRojo >= model.PorcentajeEnRojoParaSugerirCambio Then
                    producto.Sugerencia = True
                    producto.SugerenciaAjuste = "+" & model.CantidadProductosAjuste
                    producto.SugerenciaNivelVerde = producto.NivelVerde + model.CantidadProductosAjuste
                End If

                ' Green plus blue on at least half the days suggests lowering by one. This test
                ' uses the same 50% threshold and runs second, so it would override an increase.
                ' With 45 days both cannot hold, since each needs 23 or more days.
                If producto.PorcentajeVerde + producto.PorcentajeAzul >= model.PorcentajeEnRojoParaSugerirCambio Then
                    producto.Sugerencia = True
                    producto.SugerenciaAjuste = "-" & model.CantidadProductosAjuste
                    producto.SugerenciaNivelVerde = producto.NivelVerde - model.CantidadProductosAjuste
                End If

                ' Products with no trigger keep their current level and report adjustment "0".
                If Not producto.Sugerencia Then
                    producto.SugerenciaAjuste = "0"
                    producto.SugerenciaNivelVerde = producto.NivelVerde
                End If

FinalizaProducto:
            Next

            model.Ok = True
            model.Msg = "OK"
            model.AllProductos = allProductos
            ' Saving happens only after every product is classified. The returned folio is the one
            ' built from the branch counter.
            model.IdProductoSugerido = Guardar(idSucursal, model)

            ' The response body is only the text "OK:" plus the folio, not the computed model.
            Return Request.CreateResponse(HttpStatusCode.OK, "OK:" & model.IdProductoSugerido)
        End Function

        Private Function CalcularTercios(allProductos As List(Of StockSugeridoModel)) As List(Of StockSugeridoModel)
            For Each producto In allProductos
                ' Relies on NivelVerde having a value, which the filter above guarantees.
                Dim residuo As Integer = producto.NivelVerde Mod 3

                ' Red is a third of the level, rounded down. Yellow is two thirds plus the
                ' remainder, leaving at most one unit of green above yellow. NivelVerde 10:
                ' remainder 1, third 3, so red 3 and yellow 7; NivelVerde 9 gives red 3 and yellow
                ' 6.
                producto.NivelAmarillo = Math.Floor(producto.NivelVerde.Value / 3) * 2 + residuo
                producto.NivelRojo = Math.Floor(producto.NivelVerde.Value / 3)
            Next

            Return allProductos
        End Function

        Private Function Guardar(idSucursal As String, item As AllStockSugeridoModel) As String
            Dim head As New StockSugerido
            Dim sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Single()

            ' The counter holds the two-digit year followed by a sequence. Zero or a different
            ' leading year restarts it at yy001; otherwise it adds one (yy001, then yy002).
            If sucursal.StockSugerido1 = 0 Then
                sucursal.StockSugerido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") + "001")
            Else
                ' Compares the first two digits of the stored number with the current year in
                ' Mexico time, as returned by GlobalFunctions.MexicoTime.
                Dim eStockSugeridoDate As String = sucursal.StockSugerido1.ToString().Substring(0, 2)

                If eStockSugeridoDate = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                    sucursal.StockSugerido1 += 1
                Else
                    sucursal.StockSugerido1 = CInt(GlobalFunctions.MexicoTime(Now).ToString("yy") + "001")
                End If
            End If

            ' Saves the new counter before the header is built, so the folio number is stored even
            ' if a later insert fails.
            _dbEntities.SaveChanges()

            ' The folio is the branch's TicketCodigo, "-SS" and the counter. It is the key shared
            ' by the header, product and day rows.
            head.IdStockSugerido = sucursal.TicketCodigo & "-SS" & sucursal.StockSugerido1
            head.IdSucursal = idSucursal
            head.Fecha = Today
            head.DiasAEvaluar = item.DiasAEvaluar
            head.PorcentajeEnRojoParaSugerirCambio = item.PorcentajeEnRojoParaSugerirCambio
            head.PorcentajeEnVerdeParaSugerirCambio = item.PorcentajeEnVerdeParaSugerirCambio
            head.CantidadProductosAjuste = item.CantidadProductosAjuste
            head.FechaCreacion = Now
            head.UsuarioCreacion = "soporte"

            _dbEntities.StockSugerido.Add(head)
            _dbEntities.SaveChanges()

            Dim i As Integer = 1

            For Each itemProducto In item.AllProductos
                Dim producto As New StockSugeridoProducto

                ' Product row ids add a 1-based, zero-padded sequence to the folio, e.g. folio
                ' "-001", "-002", in calcular's product order.
                producto.IdStockSugeridoProducto = head.IdStockSugerido & "-" & i.ToString().PadLeft(3, "0"c)
                producto.IdStockSugerido = head.IdStockSugerido
                producto.IdProducto = itemProducto.IdProducto
                producto.CodigoProducto = itemProducto.CodigoProducto
                producto.NivelRojo = itemProducto.NivelRojo
                producto.NivelAmarillo = itemProducto.NivelAmarillo
                producto.NivelVerde = itemProducto.NivelVerde
                producto.PorcentajeRojo = itemProducto.PorcentajeRojo
                producto.PorcentajeAmarillo = itemProducto.PorcentajeAmarillo
                producto.PorcentajeVerde = itemProducto.PorcentajeVerde
                producto.PorcentajeAzul = itemProducto.PorcentajeAzul
                producto.CantidadRojo = itemProducto.CantidadRojo
                producto.CantidadAmarillo = itemProducto.CantidadAmarillo
                producto.CantidadVerde = itemProducto.CantidadVerde
                producto.CantidadAzul = itemProducto.CantidadAzul
                producto.Sugerencia = itemProducto.Sugerencia
                producto.SugerenciaNivelVerde = itemProducto.SugerenciaNivelVerde
                producto.SugerenciaAjuste = itemProducto.SugerenciaAjuste
                producto.SugerenciaError = itemProducto.SugerenciaError

                _dbEntities.StockSugeridoProducto.Add(producto)
                ' SaveChanges runs after each added row, so a failure part-way leaves the header
                ' and the earlier rows already stored.
                _dbEntities.SaveChanges()

                i += 1
                Dim j As Integer = 1

                For Each itemFecha In itemProducto.AllFechas
                    Dim fecha As New StockSugeridoProductoFecha

                    ' Day row ids extend the product id the same way. A product without enough
                    ' data has an empty AllFechas and gets no day rows.
                    fecha.IdStockSugeridoProductoFecha = producto.IdStockSugeridoProducto & "-" & j.ToString().PadLeft(3, "0"c)
                    fecha.IdStockSugeridoProducto = producto.IdStockSugeridoProducto
                    fecha.IdStockSugerido = head.IdStockSugerido
                    fecha.IdProducto = itemProducto.IdProducto
                    fecha.CodigoProducto = itemProducto.CodigoProducto
                    fecha.Fecha = itemFecha.Fecha
                    fecha.Existencia = itemFecha.Existencias
                    fecha.Rojo = itemFecha.Rojo
                    fecha.Amarillo = itemFecha.Amarillo
                    fecha.Verde = itemFecha.Verde
                    fecha.Azul = itemFecha.Azul

                    _dbEntities.StockSugeridoProductoFecha.Add(fecha)
                    _dbEntities.SaveChanges()

                    j += 1
                Next
            Next

            Return head.IdStockSugerido
        End Function

        <Route("stockSugerido/importarStock/{token}")>
        <HttpGet>
        Public Function importarStock(<FromUri> token As String) As Boolean
            Dim userHostAddress As String = HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, userHostAddress).Valido Then
                Return False
            End If

            ' Reads a fixed workbook name from the site's ~/tmp folder; ExcelPackage is the
            ' library's workbook reader.
            Dim excelFile As String = HttpContext.Current.Server.MapPath("~/tmp/" & "PLS.PoS.NivelesPedido.v1.0.datos.xlsx")
            Dim allSucursales As New List(Of SucursalModel)
            Using package As New ExcelPackage(New FileInfo(excelFile))
            ' Branch ids in sheet order, starting at the second worksheet. Each id appears twice,
            ' so the matching sheets' products are appended to the same branch entry.
            Dim hojas As String() = New String() {
                "001",
                "002",
                "003",
                "004",
                "005",
                "006",
                "007",
                "008",
                "017",
                "018",
                "019",
                "001",
                "002",
                "003",
                "004",
                "005",
                "006",
                "007",
                "008",
                "017",
                "018",
                "019"
            }

            ' Worksheet i maps to hojas(i - 2): sheet 2 is the first "001" and sheet 13 is the
            ' second one.
            For i = 2 To hojas.Length + 1
                Dim worksheet As ExcelWorksheet = package.Workbook.Worksheets(i)
                Dim idSucursal As String = hojas(i - 2)
                Dim curVal = allSucursales.Where(Function(s) s.IdSucursal = idSucursal).SingleOrDefault()

                If curVal Is Nothing Then
                    curVal = New SucursalModel()
                    curVal.IdSucursal = idSucursal
                    curVal.AllProductos = New List(Of ProductoExistenciaModel)
                    curVal.AllConfiguraciones = New List(Of ConfiguracionModel)

                    allSucursales.Add(curVal)
                End If

                ' Rows 9 to 300 are scanned; a row counts only when column B holds a product code.
                For j = 9 To 300
                    If GlobalFunctions.ValorNoNuloOrEmpty(worksheet.Cells(j, 2).Value) Then
                        Dim codigoProducto As String = worksheet.Cells(j, 2).Value.ToString().Trim()
                        ' A code not found in Producto selects 0, so the check below skips it.
                        ' SingleOrDefault throws if the code matches more than one product.
                        Dim idProducto As Integer? = _dbEntities.Producto.Where(Function(p) p.CodigoProducto = codigoProducto).Select(Function(p) p.IdProducto).SingleOrDefault()
                        Dim Minimo As Integer
                        Dim Medio As Integer
                        Dim Maximo As Integer

                        If idProducto > 0 Then

                            ' Four-character codes take minimum, middle and maximum from columns
                            ' D, E and F, and copy them into both seasonal level sets.
                            If codigoProducto.Length = 4 Then
                                Minimo = CType(worksheet.Cells(j, 4).Value, Integer)
                                Medio = CType(worksheet.Cells(j, 5).Value, Integer)
                                Maximo = CType(worksheet.Cells(j, 6).Value, Integer)

                                curVal.AllProductos.Add(New ProductoExistenciaModel With {.IdProducto = idProducto, .CodigoProducto = codigoProducto, .CantidadMax = Maximo, .CantidadMed = Medio, .CantidadMin = Minimo, .TemporadaAltaNivelAlto = Maximo, .TemporadaAltaNivelMedio = Medio, .TemporadaAltaNivelBajo = Minimo, .TemporadaBajaNivelAlto = Maximo, .TemporadaBajaNivelMedio = Medio, .TemporadaBajaNivelBajo = Minimo})
                            Else
                                ' Any other code length takes only column D and uses it as the
                                ' high level, with middle and low set to zero.
                                Minimo = CType(worksheet.Cells(j, 4).Value, Integer)

                                curVal.AllProductos.Add(New ProductoExistenciaModel With {.IdProducto = idProducto, .CodigoProducto = codigoProducto, .CantidadMax = Minimo, .CantidadMed = 0, .CantidadMin = 0, .TemporadaAltaNivelAlto = Minimo, .TemporadaAltaNivelMedio = 0, .TemporadaAltaNivelBajo = 0, .TemporadaBajaNivelAlto = Minimo, .TemporadaBajaNivelMedio = 0, .TemporadaBajaNivelBajo = 0})
                            End If

                        End If
                    End If
                Next
            Next
            End Using

            Dim sController As New SucursalController()

            ' Each branch is saved through SucursalController, then its edit date and user are
            ' stamped and saved through this controller's own context.
            For Each sucursal In allSucursales
                sController.saveSucursalProductos(sucursal, "")

                Dim sucursal2 = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = sucursal.IdSucursal).Single()
                sucursal2.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                sucursal2.UsuarioEdicion = "admin"

                _dbEntities.SaveChanges()
            Next

            'Sync
            Dim sync = _dbEntities.Sync.Where(Function(a) a.IdSync = "Sucursales").Single()
            ' Updating the "Sucursales" sync row's edit date marks branch data as changed; Single
            ' throws if that row is missing.
            sync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            sync.UsuarioEdicion = "admin"

            _dbEntities.SaveChanges()

            Return True
        End Function
    End Class
End Namespace
