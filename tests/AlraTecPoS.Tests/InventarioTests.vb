Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports OfficeOpenXml
Imports Xunit

''' <summary>
''' Stock jobs over HTTP: additions and write-offs, counts, limits (own and from SAP), orders with
''' their file import, and transfers. Each test's branch, warehouse, category, segment and product
''' are named by its code (a second branch by the code and "D"); orders and transfers of a branch
''' run on the branch server (database alratecsuc), as they do at a store.
''' </summary>
Public Class InventarioTests
    Inherits ApiTest

    ''' <summary>
    ''' Today's date in the yyyyMMdd form that the routes and the FechaTxt fields take. It is fixed
    ''' when the instance is built, and xUnit builds one instance per test, so every call in a test
    ''' uses the same day.
    ''' </summary>
    Private ReadOnly hoy As String = Now.ToString("yyyyMMdd")
    ''' <summary>
    ''' The databases Limpiar splits on the space and cleans with the same statements. The SAP
    ''' database is cleaned apart, since tests only write OITW rows there.
    ''' </summary>
    Private Const Dbs As String = "alratecpos alratecsuc"

    ''' <summary>Puts the test's branches (PLS) and product in one database; the product's id.</summary>
    Private Function Catalogo(db As String, Optional codigoProducto As String = Nothing) As Integer
        ' Every id here is the test's code, so Limpiar's deletes by that code find them. The
        ' derived table of '' and 'D' yields two branches, the code and the code plus "D", each
        ' with itself as warehouse. Only the unsuffixed branch gets 'H6' as PedidoColumnIndex, the
        ' cell where the order-file test writes the branch code.
        Sql(db, "INSERT INTO Concesion (IdConcesion, Nombre, FechaCreacion) VALUES (@c, 'CONCESION', NOW());
                 INSERT INTO Categoria (IdCategoria, Nombre, Orden, SucursalInventario, FechaCreacion) VALUES (@c, 'PAN', 1, 1, NOW());
                 INSERT INTO TipoSegmento (IdTipoSegmento, Nombre, Orden) VALUES (@c, 'DULCE', 1);
                 INSERT INTO Sucursal (IdSucursal, IdAlmacen, Nombre, IdConcesion, IdStatus, IdTipoSucursal, Orden, PedidoColumnIndex, Ticket, TicketCodigo, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                     SELECT CONCAT(@c, s), CONCAT(@c, s), 'CENTRO', @c, 'A', 'PLS', 1, IF(s = '', 'H6', NULL), 0, CONCAT(@c, s), 0, 0, 0, 0, 0, 0, 0, NOW() FROM (SELECT '' s UNION SELECT 'D') x;")
        ' The product code defaults to the test's code. The order test passes its own key instead.
        Return Producto(db, If(codigoProducto, codigo))
    End Function

    ''' <summary>A product of the test's category and segment in one database; its id.</summary>
    Private Function Producto(db As String, codigoProducto As String) As Integer
        Return CInt(Sql(db, "INSERT INTO Producto (CodigoProducto, Nombre, IdCategoria, IdTipoSegmento, IdStatus, Caducidad, DiasCaducidad, Refrigeracion, UtilizaTagRFID, ProductosPorTagRFID, Sucursal, PedidoManual, PedidoAutomatico, MaximoSucursal, MedioSucursal, MinimoSucursal, PesoEnKilos, FechaCreacion)
                                 VALUES ('" & codigoProducto & "', 'CONCHA', @c, @c, 'A', 0, 0, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, NOW()); SELECT LAST_INSERT_ID()"))
    End Function

    ''' <summary>
    ''' Every write route takes the test's code and a fresh token as its last two path segments.
    ''' baseUrl picks the server: the tests pass ApiSucursal for branch-server work and leave it
    ''' Nothing otherwise.
    ''' </summary>
    Private Function Movimiento(ruta As String, cuerpo As JObject, Optional baseUrl As String = Nothing) As JToken
        Return PostJson($"{ruta}/{codigo}/{Token()}", cuerpo, baseUrl)
    End Function

    ''' <summary>The product's stock in one branch, from existencias/getAllExistenciasAllSucursales (no row: 0).</summary>
    Private Function Existencia(sucursal As String, Optional baseUrl As String = Nothing) As Integer
        ' Rows are filtered by branch id, so the "D" branch can be read too. The sum is 0 when no
        ' row matches and may be negative, as after a transfer out of an empty branch.
        Return GetJson($"existencias/getAllExistenciasAllSucursales/{codigo}/{Token()}", baseUrl).
            Where(Function(e) e("IdSucursal").ToString() = sucursal).Sum(Function(e) CInt(e("CantidadExistencias")))
    End Function

    ''' <summary>
    ''' An IdAlta of "-" asks for a new addition. Passing an id the server returned saves over that
    ''' addition instead. Each addition holds one line of type "PRO" for the test's branch.
    ''' </summary>
    Private Function Alta(idProducto As Integer, cantidad As Integer, Optional baseUrl As String = Nothing, Optional idAlta As String = "-") As JToken
        Return Movimiento("alta/guardar", New JObject From {{"IdAlta", idAlta}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"AllProductos",
            New JArray(New JObject From {{"IdProducto", idProducto}, {"CodigoProducto", codigo}, {"CantidadAlta", cantidad}, {"IdTipoAlta", "PRO"}})}}, baseUrl)
    End Function

    ''' <summary>
    ''' Sets limits 9/6/3, adds 5 twice under one addition, then writes off 2. It checks the day's
    ''' stock, the limits, the movement balances, the chart, and the addition and write-off
    ''' listings. Deleting the write-off must bring the stock back to 5.
    ''' </summary>
    <Fact>
    Public Sub AltaDeCincoYBajaDeDosDejanTres()
        Dim id = Catalogo("alratecpos")
        ' The limits are saved on the central server, which answers the plain string "OK".
        Assert.Equal("OK", Movimiento("existencias/guardar", New JObject From {{"IdSucursal", codigo}, {"IdProducto", id}, {"CodigoProducto", codigo}, {"CantidadMax", 9}, {"CantidadMed", 6}, {"CantidadMin", 3}}).ToString())
        ' The id the server gave the new addition. The resave below reuses it.
        Dim idAlta = Alta(id, 5)("IdAlta").ToString()
        ' Saved again, the addition replaces its entry instead of adding a second one.
        Alta(id, 5, idAlta:=idAlta)
        ' "-" again means a new write-off, here of 2 units of type "MER". The response carries the
        ' IdBaja used later to list and delete it.
        Dim baja = Movimiento("baja/guardar", New JObject From {{"IdBaja", "-"}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"AllProductos",
            New JArray(New JObject From {{"IdProducto", id}, {"CodigoProducto", codigo}, {"CantidadBaja", 2}, {"IdTipoBaja", "MER"}})}})

        ' Single holds because the test's branch has exactly one product.
        Dim fila = GetJson($"existencias/getAllExistencias/{codigo}/{hoy}/{Token()}").Single()
        ' Worked: 5 added (once, despite the resave) minus 2 written off gives 3. The limits come
        ' back as saved.
        Assert.Equal({3, 9, 6, 3}, {CInt(fila("CantidadExistenciasDia1")), CInt(fila("CantidadMax")), CInt(fila("CantidadMed")), CInt(fila("CantidadMin"))})
        ' The running balance of the movements: opening 0, +5, -2.
        Dim movimientos = GetJson($"existencias/getAllMovimientos/{codigo}/{id}/{Now.AddDays(-1):yyyyMMdd}/{hoy}/{Token()}")
        Assert.Equal({0, 5, 3}, movimientos.Select(Function(m) CInt(m("CantidadExistencias"))))
        ' The first point of the first dataset for today's range shows the same closing balance,
        ' 3.
        Assert.Equal(3, CInt(GetJson($"existencias/getAllDatosParaChart/{codigo}/{id}/{hoy}/{hoy}/{Token()}")("datasets")(0)("data")(0)("y")))
        ' Exactly one addition is listed, with the first id. This shows the resave did not create
        ' a second.
        Assert.Equal(idAlta, GetJson($"alta/getAllAltas/{codigo}/-/-/{Token()}").Single()("IdAlta").ToString())
        ' The write-off's lines are read back by the IdBaja the save returned.
        Assert.Equal(2, CInt(GetJson($"baja/getAllProductos/{baja("IdBaja")}/{Token()}").Single()("CantidadBaja")))

        ' Deleting the write-off undoes its movement: 3 + 2 = 5.
        Assert.True(CBool(Movimiento("baja/eliminar", New JObject From {{"IdBaja", baja("IdBaja")}})))
        Assert.Equal(5, Existencia(codigo))
    End Sub

    <Fact>
    Public Sub BajaConTokenAlteradoNoMueveExistencias()
        ' Starts with 4 units so an accepted write-off of 4 would show as 0.
        Dim id = Catalogo("alratecpos")
        Alta(id, 4)
        Dim t = Token()
        ' Changes the sixth character to a different one ('A' becomes 'B', anything else becomes
        ' 'A'). The token differs in exactly one place.
        Dim cambiado = t.Substring(0, 5) & If(t(5) = "A"c, "B", "A") & t.Substring(6)
        ' Post returns the raw response so its status can be checked. The altered token is escaped
        ' because it sits in the path.
        Dim r = Post($"baja/guardar/{codigo}/{Uri.EscapeDataString(cambiado)}", New JObject From {{"IdBaja", "-"}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"AllProductos",
            New JArray(New JObject From {{"IdProducto", id}, {"CodigoProducto", codigo}, {"CantidadBaja", 4}})}})
        Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
        ' The rejected write-off left the 4 units in place.
        Assert.Equal(4, Existencia(codigo))
    End Sub

    <Fact>
    Public Sub ConteoTerminadoReemplazaLoAnteriorYCancelarloLoDeshace()
        ' Counts run on the branch server, so the catalog goes into its database.
        Dim id = Catalogo("alratecsuc")
        Alta(id, 3, ApiSucursal)
        ' A count takes the movements after its start, to the second; these run a second apart.
        Threading.Thread.Sleep(1100)
        ' An IdInventario of 0 starts a new count. Its snapshot is taken from the 3 units already
        ' added.
        Dim inventario = Movimiento("inventario/iniciar", New JObject From {{"IdInventario", 0}, {"FechaTxt", hoy}, {"IdSucursal", codigo}}, ApiSucursal)
        Dim idInventario = CInt(inventario("IdInventario"))
        Assert.Equal(idInventario, CInt(GetJson($"inventario/getAllInventarios/{codigo}/-/-/{Token()}", ApiSucursal).Single()("IdInventario")))
        ' The count's product list records the stock at its start, 3, for the test's product.
        Assert.Equal(3, CInt(GetJson($"inventario/getAllProductos/{idInventario}/{Token()}", ApiSucursal).Single(Function(p) p("CodigoProducto").ToString() = codigo)("CantidadExistencias")))

        ' Builds the count body for a given counted quantity. The expected stock stays at the
        ' snapshot's 3.
        Dim conteo = Function(cantidad As Integer) New JObject From {{"IdInventario", idInventario}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"AllProductos",
            New JArray(New JObject From {{"IdProducto", id}, {"CodigoProducto", codigo}, {"IdStatus", "A"}, {"CantidadExistencias", 3}, {"CantidadInventario", cantidad}})}}
        ' Saving stores the counted 7 without finishing the count.
        Movimiento("inventario/guardar", conteo(7), ApiSucursal)
        Assert.Equal(7, CInt(GetJson($"inventario/getAllProductos/{idInventario}/{Token()}", ApiSucursal).Single()("CantidadInventario")))
        ' Finishing with 10 sets the count's status to "TER" and makes 10 the new stock.
        Assert.Equal("TER", Movimiento("inventario/terminar", conteo(10), ApiSucursal)("IdStatus").ToString())
        ' The same one-second gap, now between finishing the count and the next addition.
        Threading.Thread.Sleep(1100)
        Alta(id, 5, ApiSucursal)
        ' Worked: the count's 10 plus the later 5.
        Assert.Equal(15, Existencia(codigo, ApiSucursal))
        Dim movimientos = GetJson($"existencias/getAllMovimientos/{codigo}/{id}/{Now.AddDays(-1):yyyyMMdd}/{hoy}/{Token()}", ApiSucursal)
        ' The count restarts the running balance: 10, then +5.
        Assert.Equal(10, CInt(movimientos.Single(Function(m) m("IdTipoMovimiento").ToString() = "I")("CantidadExistencias")))
        ' The running balance ends at 10 + 5 = 15.
        Assert.Equal(15, CInt(movimientos.Last()("CantidadExistencias")))

        ' Cancelling returns the count to "PR" and drops its reset. The stock falls back to the
        ' movements alone: 3 + 5 = 8.
        Assert.Equal("PR", Movimiento("inventario/cancelar", conteo(10), ApiSucursal)("IdStatus").ToString())
        Assert.Equal(8, Existencia(codigo, ApiSucursal))
        Assert.True(CBool(Movimiento("inventario/eliminar", conteo(10), ApiSucursal)))
        ' COUNT comes back as a Long, hence 0L. No count row remains for the branch.
        Assert.Equal(0L, Sql("alratecsuc", "SELECT COUNT(*) FROM SucursalInventario WHERE IdSucursal = @c"))
    End Sub

    <Fact>
    Public Sub ReportesDeExistenciasYDeConteoDanCadaCategoriaUnaVez()
        ' A second product of the same category, coded with the test's code plus "B".
        Dim codigos = {codigo, codigo & "B"}
        ' Producto, not Catalogo, adds the second product, since the branches and category already
        ' exist.
        Dim ids = {Catalogo("alratecsuc"), Producto("alratecsuc", codigos(1))}
        For k = 0 To 1
            ' Limits are saved for both products on the branch server.
            Movimiento("existencias/guardar", New JObject From {{"IdSucursal", codigo}, {"IdProducto", ids(k)}, {"CodigoProducto", codigos(k)}, {"CantidadMax", 9}, {"CantidadMed", 6}, {"CantidadMin", 3}}, ApiSucursal)
        Next
        Dim idInventario = CInt(Movimiento("inventario/iniciar", New JObject From {{"IdInventario", 0}, {"FechaTxt", hoy}, {"IdSucursal", codigo}}, ApiSucursal)("IdInventario"))
        ' The Select index pairs 4 with the first product and 3 with the second. Finishing the
        ' count makes those their stock.
        Movimiento("inventario/terminar", New JObject From {{"IdInventario", idInventario}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"AllProductos",
            New JArray({4, 3}.Select(Function(n, k) New JObject From {{"IdProducto", ids(k)}, {"CodigoProducto", codigos(k)}, {"IdStatus", "A"}, {"CantidadExistencias", 0}, {"CantidadInventario", n}}))}}, ApiSucursal)
        ' existenciasPorSucursal is addressed by a user id. This user's Sucursales is the test's
        ' branch alone.
        Dim idUsuario = Sql("alratecsuc", "INSERT INTO Usuario (Usuario, Nombre, Password, IdStatus, Sucursales) VALUES (@c, @c, 'clave', 'A', @c); SELECT LAST_INSERT_ID()")

        ' The "Por Categoría" sheets: the category on one row, with its two products' count (4 + 3) or stock.
        For Each hoja In {(ruta:=$"reportes/inventario/{codigo}/{idInventario}", fila:=10, columna:=5), (ruta:=$"reportes/existencias/{codigo}/{hoy}", fila:=10, columna:=3),
                          (ruta:=$"reportes/existenciasPorSucursal/{idUsuario}/{hoy}", fila:=9, columna:=3)}
            ' Each route returns a workbook, opened here with EPPlus.
            Using xlsx = Libro(hoja.ruta, ApiSucursal)
                Dim ws = xlsx.Workbook.Worksheets(2)
                ' The category appears once, and the row under it is empty in column 2.
                Assert.Equal({"PAN", Nothing}, {ws.Cells(hoja.fila, 2).Value, ws.Cells(hoja.fila + 1, 2).Value})
                ' Worked: 4 + 3 = 7, both as counted and as stock after the count. CDbl is used
                ' because the cell holds a number.
                Assert.Equal(7.0, CDbl(ws.Cells(hoja.fila, hoja.columna).Value))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ExistenciasPorSucursalDanLaCategoriaQueSoloTieneLaSegundaSucursal()
        ' Only the "D" branch gets stock below. The first branch has the product but no movement.
        Dim id = Catalogo("alratecsuc")
        ' An addition movement ('A') of 5 is written straight into the table for the "D" branch,
        ' bypassing the API.
        Sql("alratecsuc", $"INSERT INTO SucursalMovimiento (Fecha, IdTipoMovimiento, IdSucursal, IdProducto, CodigoProducto, Cantidad, FechaCreacion) VALUES (NOW(), 'A', CONCAT(@c, 'D'), {id}, @c, 5, NOW())")
        ' Sucursales is a comma-separated list, here the test's branch and its "D" branch.
        Dim idUsuario = Sql("alratecsuc", "INSERT INTO Usuario (Usuario, Nombre, Password, IdStatus, Sucursales) VALUES (@c, @c, 'clave', 'A', CONCAT(@c, ',', @c, 'D')); SELECT LAST_INSERT_ID()")
        Using xlsx = Libro($"reportes/existenciasPorSucursal/{idUsuario}/{hoy}", ApiSucursal)
            Dim ws = xlsx.Workbook.Worksheets(2)
            Assert.Equal("PAN", ws.Cells(9, 2).Value)
            ' The 5 sits in column 4, one past the column the single-branch report uses. So the
            ' category row appears even though only the second branch holds stock.
            Assert.Equal(5.0, CDbl(ws.Cells(9, 4).Value))
        End Using
    End Sub

    <Fact>
    Public Sub ConcesionesSonLasDeLasSucursalesDelUsuario()
        Catalogo("alratecpos")
        Dim t = Token()
        ' The branch's warehouse ("<code>D") is not its concession ("<code>").
        Sql("alratecpos", "UPDATE Usuario SET Sucursales = CONCAT(@c, 'D') WHERE Usuario = @c")
        ' The "C" route lists concessions with ids prefixed "C:". The one expected is the
        ' concession the "D" branch belongs to.
        Assert.Contains(GetJson($"sucursal/getAllSucursales/C/{t}"), Function(s) s("IdSucursal").ToString() = "C:" & codigo)
    End Sub

    <Fact>
    Public Sub MaximosDeSapDanMedioYMinimo()
        Dim id = Catalogo("alratecsuc")
        ' OITW is keyed by item and warehouse, both the test's code here. The SAP maximum is 10
        ' with nothing on hand.
        Sql("alratecsap", "INSERT INTO OITW (ItemCode, WhsCode, OnHand, MaxStock) VALUES (@c, @c, 0, 10)")
        Assert.Equal("OK", Movimiento("existencias/syncMaximos", New JObject, ApiSucursal).ToString())
        ' Worked: from a SAP maximum of 10 the sync stores 10, 7 and 3 for the branch's active
        ' row.
        Assert.Equal("10 7 3", Sql("alratecsuc", "SELECT CONCAT_WS(' ', Maximo, Medio, Minimo) FROM SucursalProducto WHERE IdSucursal = @c AND IdStatus = 'A'"))
    End Sub

    <Fact>
    Public Sub PedidoDeSucursalSugiereElMaximoMenosLaExistenciaDeSap()
        ' A four-character product code, "Q" plus three characters of the test's code, distinct
        ' from the code itself.
        Dim clave = "Q" & codigo.Substring(1, 3)
        Dim id = Catalogo("alratecsuc", clave)
        ' The product's high-season high level is 12. The branch's high-season plan is MEDIO on
        ' every weekday, so getNivel answers the same on any day.
        Sql("alratecsuc", $"INSERT INTO SucursalProducto (Fecha, IdProducto, CodigoProducto, IdSucursal, IdStatus, Maximo, Medio, Minimo, TemporadaAltaNivelAlto) VALUES (CURDATE(), {id}, '{clave}', @c, 'A', 0, 0, 0, 12);
                            INSERT INTO SucursalPedido (IdSucursal, IdTipoTemporada, Alta_Lun, Alta_Mar, Alta_Mie, Alta_Jue, Alta_Vie, Alta_Sab, Alta_Dom) VALUES (@c, 'ALTA', 'MEDIO', 'MEDIO', 'MEDIO', 'MEDIO', 'MEDIO', 'MEDIO', 'MEDIO')")
        ' SAP reports 4 on hand for the product in the branch's warehouse.
        Sql("alratecsap", $"INSERT INTO OITW (ItemCode, WhsCode, OnHand, MaxStock) VALUES ('{clave}', @c, 4, 10)")
        Assert.Equal("ALTA", GetJson($"pedido/getTemporada/{codigo}/{Token()}", ApiSucursal).ToString())
        Assert.Equal("MEDIO", GetJson($"pedido/getNivel/{codigo}/{Token()}", ApiSucursal).ToString())
        ' The order id 0 asks for a new order's lines for season ALTA and level ALTO.
        Dim linea = GetJson($"pedido/getAllProductos/{codigo}/0/ALTA/ALTO/{Token()}", ApiSucursal).Single(Function(p) p("CodigoProducto").ToString() = clave)
        ' Worked: maximum 12 from the high-season high level, stock 4 from SAP, suggestion 12 − 4
        ' = 8.
        Assert.Equal({4, 12, 8}, {CInt(linea("CantidadExistencias")), CInt(linea("CantidadMax")), CInt(linea("CantidadPedidoSugerido"))})

        ' The fetched line itself becomes the order line, with 9 ordered instead of the suggested
        ' 8.
        linea("CantidadPedido") = 9
        Dim pedido = New JObject From {{"IdPedido", 0}, {"FechaTxt", hoy}, {"IdSucursal", codigo}, {"IdStatus", "PEN"}, {"IdTemporada", "ALTA"}, {"IdNivel", "ALTO"}, {"AllProductos", New JArray(linea)}}
        ' The new id is written back into the same body, so the cancel and delete calls address
        ' the saved order.
        pedido("IdPedido") = Movimiento("pedido/guardar", pedido, ApiSucursal)("IdPedido")
        Assert.Equal(9, CInt(GetJson($"pedido/getAllProductos/{codigo}/{pedido("IdPedido")}/ALTA/ALTO/{Token()}", ApiSucursal).Single()("CantidadPedido")))
        Assert.Equal("CAN", Movimiento("pedido/cancelar", pedido, ApiSucursal)("IdStatus").ToString())
        ' A cancelled order is no longer pending, so it cannot be cancelled again.
        Dim otraVez = Movimiento("pedido/cancelar", pedido, ApiSucursal)
        Assert.False(CBool(otraVez("Ok")))
        Assert.StartsWith("No se puede cancelar el pedido", otraVez("Msg").ToString())
        ' Deleting the cancelled order also removes its product lines, as the count below shows.
        Assert.True(CBool(Movimiento("pedido/eliminar", pedido, ApiSucursal)))
        Assert.Equal(0L, Sql("alratecsuc", "SELECT COUNT(*) FROM PedidoProducto WHERE IdSucursal = @c"))
    End Sub

    <Fact>
    Public Sub ArchivoDePedidosImportadoCreaUnPedidoPorSucursalYNoSeRepiteSinPermiso()
        Catalogo("alratecpos")
        ' A product as producto/guardar stores it, without Caducidad, DiasCaducidad or Refrigeracion.
        Movimiento("producto/guardar", New JObject From {{"IdProducto", 0}, {"CodigoProducto", codigo & "G"}, {"Nombre", codigo}, {"IdCategoria", codigo}, {"IdStatus", "A"},
            {"ProductosPorTagRFID", 1}, {"IVA", 16}, {"AllSucursalProducto1N", New JArray}, {"AllSucursalProducto3N", New JArray}})
        ' The order sheet: column H holds the branch code in row 6 and the quantity in row 7, and
        ' column B holds the product code.
        Dim libro As Byte()
        Using excel As New ExcelPackage()
            Dim hoja = excel.Workbook.Worksheets.Add("Pedidos")
            hoja.Cells("H6").Value = codigo
            hoja.Cells("B7").Value = codigo
            hoja.Cells("H7").Value = 6
            libro = excel.GetAsByteArray()
        End Using
        Dim subida = Function(ruta As String)
                         Dim archivo As New ByteArrayContent(libro)
                         ' Posts straight to the central server without a token. The file name
                         ' starts with the test's code, so Limpiar's Archivo delete finds it.
                         Return JToken.Parse(http.PostAsync(Api & ruta, New MultipartFormDataContent From {{archivo, "file", codigo & ".1.xlsx"}}).Result.Content.ReadAsStringAsync().Result)
                     End Function
        ' The upload answers with the branch codes found in the file and the stored file's
        ' IdArchivo.
        Dim subido = subida("pedido/upload")
        Assert.Equal(codigo, subido("AllPedidos").Single().ToString())
        ' A date of its own, so that no other order falls on it.
        Dim fecha = New Date(2031, 1, 1).AddDays(Convert.ToInt32(codigo.Substring(1, 3), 16))
        ' Imports the stored file for the test's date. The action letter decides what happens when
        ' an order already exists.
        Dim importar = Function(accion As String) PostJson($"pedido/importar/{fecha:yyyyMMdd}/{subido("IdArchivo")}/{accion}/{Token()}", New JObject).ToString()

        ' "N" creates one order the first time. A second "N" reports "Existe:", and "A" imports
        ' anyway, creating a second order.
        Assert.Equal("OK:1", importar("N"))
        Assert.StartsWith("Existe:", importar("N"))
        Assert.Equal("OK:1", importar("A"))
        ' The listing route takes dates as yyyy-MM-dd, unlike the import's yyyyMMdd.
        Dim pedidos = GetJson($"pedido/getAllPedidos/{codigo}/{fecha:yyyy-MM-dd}/{fecha:yyyy-MM-dd}/{Token()}")
        ' Each import numbers its order with the branch's next folio.
        Assert.Equal(2, pedidos.Select(Function(p) p("Folio").ToString()).Distinct().Count())
        ' The 6 from the sheet's quantity cell became the line's CantidadPedido.
        Assert.Equal(6, CInt(GetJson($"pedido/getAllProductos/{codigo}/{pedidos(0)("IdPedido")}/ALTA/ALTO/{Token()}").Single()("CantidadPedido")))
        ' The order and its file are read, cancelled and deleted on the central, where they were written.
        Assert.Equal(libro, http.GetByteArrayAsync($"{Api}pedido/getFile/{subido("IdArchivo")}").Result)
        ' Cancel and delete need only the order id.
        Dim importado = New JObject From {{"IdPedido", pedidos(0)("IdPedido")}}
        Assert.Equal("CAN", Movimiento("pedido/cancelar", importado)("IdStatus").ToString())
        Assert.True(CBool(Movimiento("pedido/eliminar", importado)))
        ' One of the two imported orders remains.
        Assert.Equal(1L, Sql("alratecpos", "SELECT COUNT(*) FROM Pedido WHERE IdSucursal = @c"))

        ' A file sent through archivo/upload is served back by the same pedido/getFile route.
        Dim otro = subida("archivo/upload")
        Assert.Equal(libro, http.GetByteArrayAsync($"{Api}pedido/getFile/{otro("IdArchivo")}").Result)
    End Sub

    ''' <summary>The transfer as the branch web app sends it: kind, ids and the products' quantities.</summary>
    Private Function Traspaso(tipo As String, id As String, idProducto As Integer, enviado As Integer, recibido As Integer, Optional tags As JArray = Nothing) As JObject
        ' The kind becomes a true flag. Only the id field that kind reads gets the id, and the
        ' others are "0". TraspasoPT carries the order id in IdPedido, and TraspasoPTSinPedido
        ' uses IdTraspasoPT. Origin is the test's branch, destination its "D" branch. With no tags
        ' an empty array is sent.
        Return New JObject From {{tipo, True}, {"IdPedido", If(tipo = "TraspasoPT", id, "0")}, {"IdTraspasoPT", If(tipo = "TraspasoPTSinPedido", id, "0")}, {"IdTraspasoCV", If(tipo = "TraspasoCV", id, "0")},
            {"IdTraspasoSucursal", If(tipo = "TraspasoSuc", id, Nothing)}, {"IdSucursal", codigo}, {"IdSucursalOrigen", codigo}, {"IdSucursalDestino", codigo & "D"},
            {"AllProductos", New JArray(New JObject From {{"IdProducto", idProducto}, {"CodigoProducto", codigo}, {"CantidadTraspaso", enviado}, {"CantidadRecibida", recibido}, {"AllTags", If(tags, New JArray)}})}}
    End Function

    <Fact>
    Public Sub TraspasoEntreSucursalesSacaDelOrigenYEntraLoRecibido()
        Dim id = Catalogo("alratecsuc")
        ' A branch transfer saved with no folio is new. It sends 4 and has received nothing yet.
        Dim enviado = Movimiento("traspaso/guardar", Traspaso("TraspasoSuc", Nothing, id, 4, 0), ApiSucursal)
        Dim folio = enviado("IdTraspasoSucursal").ToString()
        ' The origin had no stock, so sending 4 leaves it at −4.
        Assert.Equal(-4, Existencia(codigo, ApiSucursal))
        Assert.Equal(4, CInt(GetJson($"traspaso/getAllProductos/Suc/{folio}/{Token()}", ApiSucursal).Single()("CantidadTraspaso")))

        Movimiento("traspaso/recibir", Traspaso("TraspasoSuc", folio, id, 4, 3), ApiSucursal)
        ' The destination gains what was received, 3, not the 4 sent.
        Assert.Equal(3, Existencia(codigo & "D", ApiSucursal))
        ' Two events are recorded, one for sending and one for receiving.
        Assert.Equal(2, GetJson($"traspaso/getAllEventos/{folio}/{Token()}", ApiSucursal).Count())

        Movimiento("traspaso/cancelarTraspasoSuc", Traspaso("TraspasoSuc", folio, id, 4, 3), ApiSucursal)
        ' With every filter "-", the branch's single transfer is listed, now "CAN".
        Assert.Equal("CAN", GetJson($"traspaso/getAllTraspasos/{codigo}/-/-/-/-/-/{Token()}", ApiSucursal).Single()("IdStatus").ToString())
        ' Cancelling takes the received 3 back out of the destination.
        Assert.Equal(0, Existencia(codigo & "D", ApiSucursal))
        Assert.True(CBool(Movimiento("traspaso/eliminar", Traspaso("TraspasoSuc", folio, id, 4, 3), ApiSucursal)))
    End Sub

    <Fact>
    Public Sub TraspasosDeAlmacenEntranLoRecibidoYCancelarLosDevuelve()
        ' Transfers from the warehouse run on the branch server's database.
        Dim id = Catalogo("alratecsuc")
        ' The transfers as the sync brings them from the warehouse: an order shipped in two tags of
        ' 5 and 3, a finished-product transfer of 6 and a buy-sell one of 2.
        Dim idPedido = Sql("alratecsuc", $"INSERT INTO Almacen (IdAlmacen, Nombre, FacturacionEmpresarial, FacturacionUber, FacturacionDidi, FacturacionRappi) VALUES (@c, 'PLANTA', 0, 0, 0, 0);
            INSERT INTO TraspasoPT (FechaTraspaso, IdAlmacenOrigen, IdAlmacenDestino, IdSucursal, IdStatus, FechaCreacion) VALUES (NOW(), @c, @c, @c, 'ENV', NOW());
            INSERT INTO TraspasoPTProducto (IdTraspasoPT, IdProducto, CodigoProducto, CantidadTraspaso) VALUES (LAST_INSERT_ID(), {id}, @c, 6);
            INSERT INTO TraspasoCV (FechaTraspaso, IdAlmacenOrigen, IdAlmacenDestino, IdSucursal, IdStatus, FechaCreacion) VALUES (NOW(), @c, @c, @c, 'ENV', NOW());
            INSERT INTO TraspasoCVProducto (IdTraspasoCV, IdProducto, CodigoProducto, CantidadTraspaso) VALUES (LAST_INSERT_ID(), {id}, @c, 2);
            INSERT INTO Pedido (Folio, Fecha, IdSucursal, IdStatus, EnArmado, Armado, EnTraspaso_Ant_Tunel, EnTraspaso_Ant_Aduana, Enviado, FechaCreacion, FechaEnvio) VALUES (@c, CURDATE(), @c, 'ENV', 0, 0, 0, 0, 1, NOW(), NOW());
            INSERT INTO PedidoProducto (IdPedido, Fecha, IdSucursal, IdProducto, CodigoProducto, Cantidad, EnArmado, Armado, CantidadArmado, EnTraspaso, Enviado, CantidadTraspaso, IdStatus, FechaCreacion) VALUES (LAST_INSERT_ID(), CURDATE(), @c, {id}, @c, 8, 0, 0, 0, 0, 1, 0, 'ENV', NOW());
            INSERT INTO Tag (Fecha, Hora, IdTipoProceso, IdStatus, IdPedido, Tag, IdProducto, CodigoProducto, Cantidad, SAPGoodsReceipt, SAPGoodsReceiptDefecto, SAPStockTransfer, SAPStockTransferDefecto, SAPStockTransferDevolucion, SAPStockTransferMovimiento, SAPGoodsIssue, FechaCreacion, FechaTraspaso, IdAlmacenOrigen, IdAlmacenDestino)
                SELECT NOW(), NOW(), 'TRA', 'ENV', IdPedido, CONCAT('3034', SUBSTRING(@c, 2, 5), '0', LPAD(n, 14, '0')), {id}, @c, n, 0, 0, 1, 0, 0, 0, 0, NOW(), NOW(), @c, @c FROM Pedido, (SELECT 5 n UNION SELECT 3) x WHERE Folio = @c;
            SELECT IdPedido FROM Pedido WHERE Folio = @c")
        ' The seeded PT and CV transfers are listed under the branch, each flagged by its kind.
        Dim lista = GetJson($"traspaso/getAllTraspasos/{codigo}/-/-/-/-/-/{Token()}", ApiSucursal)
        Dim idPT = lista.Single(Function(t) CBool(t("TraspasoPTSinPedido")))("IdTraspasoPT").ToString()
        Dim idCV = lista.Single(Function(t) CBool(t("TraspasoCV")))("IdTraspasoCV").ToString()
        ' One line for the ordered product, carrying both tags and the 8 shipped.
        Dim linea = GetJson($"traspaso/getAllProductos/PT/{idPedido}/{Token()}", ApiSucursal).Single()
        ' Worked: 8 ordered, 5 + 3 shipped in the two tags.
        Assert.Equal({8, 8, 2}, {CInt(linea("CantidadPedido")), CInt(linea("CantidadTraspaso")), linea("AllTags").Count()})

        Dim tags = CType(linea("AllTags"), JArray)
        ' Marks the second tag as received with 5. The body below reports 5 received of the 8.
        tags(1)("CantidadRecibida") = 5
        Dim pedido = Traspaso("TraspasoPT", CStr(idPedido), id, 8, 5, tags)
        ' The order transfer is saved first and then received, using the same body.
        Movimiento("traspaso/guardar", pedido, ApiSucursal)
        Movimiento("traspaso/recibir", pedido, ApiSucursal)
        ' Exactly one of the order's two tags is marked as received at the branch.
        Assert.Equal(1L, Sql("alratecsuc", "SELECT SUM(RecepcionEnSucursal) FROM Tag WHERE CodigoProducto = @c"))
        Movimiento("traspaso/recibir", Traspaso("TraspasoPTSinPedido", idPT, id, 6, 6), ApiSucursal)
        Movimiento("traspaso/recibir", Traspaso("TraspasoCV", idCV, id, 2, 2), ApiSucursal)
        ' Worked: 5 from the order, 6 from the PT transfer and 2 from the CV one.
        Assert.Equal(13, Existencia(codigo, ApiSucursal))

        Movimiento("traspaso/cancelar", Traspaso("TraspasoPTSinPedido", idPT, id, 6, 6), ApiSucursal)
        ' Cancelling the PT transfer removes its 6 (13 − 6 = 7) and resets its line's received
        ' quantity to 0.
        Assert.Equal(7, Existencia(codigo, ApiSucursal))
        Assert.Equal(0, CInt(GetJson($"traspaso/getAllProductos/PTSinPedido/{idPT}/{Token()}", ApiSucursal).Single()("CantidadRecibida")))
    End Sub

    <Fact>
    Public Sub TraspasoSinTipoSeRechaza()
        ' The body carries an id but no kind flag.
        Dim r = Post($"traspaso/recibir/{codigo}/{Token()}", New JObject From {{"IdTraspasoPT", 1}}, ApiSucursal)
        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode)
        Assert.Contains("Existe un error en el traspaso", r.Content.ReadAsStringAsync().Result)
        ' Deleting a CV transfer with id 1 answers false rather than true.
        Assert.False(CBool(Movimiento("traspaso/eliminar", New JObject From {{"TraspasoCV", True}, {"IdTraspasoCV", 1}}, ApiSucursal)))
    End Sub

    ''' <summary>
    ''' Clears what the tests wrote, children before parents. Prefix matches catch the "D" branch
    ''' and its movements. The category delete also removes the "B", "G" and Q-coded products.
    ''' </summary>
    Protected Overrides Sub Limpiar()
        ' Both databases get every statement, even when a test wrote to only one.
        For Each db In Dbs.Split(" "c)
            Sql(db, "DELETE FROM SucursalMovimiento WHERE IdSucursal LIKE CONCAT(@c, '%');
                     DELETE FROM AltaProducto WHERE IdAlta IN (SELECT IdAlta FROM Alta WHERE IdSucursal = @c); DELETE FROM Alta WHERE IdSucursal = @c;
                     DELETE FROM BajaProducto WHERE IdBaja IN (SELECT IdBaja FROM Baja WHERE IdSucursal = @c); DELETE FROM Baja WHERE IdSucursal = @c;
                     DELETE FROM SucursalInventarioProducto WHERE IdSucursalInventario IN (SELECT IdSucursalInventario FROM SucursalInventario WHERE IdSucursal = @c);
                     DELETE FROM SucursalInventario WHERE IdSucursal = @c; DELETE FROM SucursalProducto WHERE IdSucursal = @c; DELETE FROM SucursalPedido WHERE IdSucursal = @c;
                     DELETE FROM PedidoProducto WHERE IdSucursal = @c; DELETE FROM Pedido WHERE IdSucursal = @c; DELETE FROM Tag WHERE IdAlmacenOrigen = @c;
                     DELETE FROM Archivo WHERE NombreArchivo LIKE CONCAT(@c, '%');
                     DELETE FROM TraspasoPTProducto WHERE IdTraspasoPT IN (SELECT IdTraspasoPT FROM TraspasoPT WHERE IdSucursal = @c); DELETE FROM TraspasoPT WHERE IdSucursal = @c;
                     DELETE FROM TraspasoCVProducto WHERE IdTraspasoCV IN (SELECT IdTraspasoCV FROM TraspasoCV WHERE IdSucursal = @c); DELETE FROM TraspasoCV WHERE IdSucursal = @c;
                     DELETE FROM TraspasoSucursalProducto WHERE IdTraspasoSucursal IN (SELECT IdTraspasoSucursal FROM TraspasoSucursal WHERE IdSucursalOrigen = @c);
                     DELETE FROM TraspasoSucursal WHERE IdSucursalOrigen = @c; DELETE FROM Log WHERE Usuario = @c OR Equipo = @c; DELETE FROM Usuario WHERE Usuario = @c;
                     DELETE FROM Producto WHERE IdCategoria = @c; DELETE FROM Sucursal WHERE IdSucursal LIKE CONCAT(@c, '%'); DELETE FROM Almacen WHERE IdAlmacen = @c;
                     DELETE FROM TipoSegmento WHERE IdTipoSegmento = @c; DELETE FROM Categoria WHERE IdCategoria = @c; DELETE FROM Concesion WHERE IdConcesion = @c")
        Next
        ' The SAP rows are found by warehouse code, which is the test's code.
        Sql("alratecsap", "DELETE FROM OITW WHERE WhsCode = @c")
    End Sub
End Class
