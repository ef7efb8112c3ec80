Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The till over HTTP: opening, product lookup with price list and promotions, sale, cash cut and
''' tickets. Each test has a branch of its own (@c) with a till, a shift, two products taxed 16%
''' (list prices 25 and 10, so public prices 29 and 12) and a 10% promotion on the first one.
''' </summary>
Public Class CajaVentaTests
    Inherits ApiTest

    ' Where the Web API's PrintTicket stand-in writes the jobs (appSetting PrintTicketOutputPath).
    Private Const Impresoras As String = "/tmp/alratec-printers"
    ''' <summary>
    ''' The current moment in the America/Mexico_City zone, taken once per test instance; its date
    ''' goes into the lookup, sale and day-cut routes and the sale's FechaTxt, so they all refer to
    ''' the same local day.
    ''' </summary>
    Private ReadOnly hoy As Date = TimeZoneInfo.ConvertTime(Date.Now, TimeZoneInfo.FindSystemTimeZoneById("America/Mexico_City"))

    Public Sub New()
        Sql("alratecpos", "INSERT INTO Sucursal (IdSucursal, Nombre, IdAlmacen, IdStatus, Ticket, TicketCodigo, FechaCreacion, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido)
                VALUES (@c, @c, @c, 'A', 0, @c, NOW(), 0, 0, 0, 0, 0, 0, 0);
            INSERT INTO SucursalCaja (IdSucursal, Nombre, IdStatus) VALUES (@c, 'Caja 1', 'A');
            INSERT INTO TipoTurno (IdTipoTurno, Nombre) VALUES (@c, 'Matutino');
            INSERT INTO Categoria (IdCategoria, Nombre, Orden, SucursalInventario, FechaCreacion) VALUES (@c, @c, 1, 1, NOW());
            INSERT INTO Producto (CodigoProducto, Nombre, IdCategoria, IdStatus, IVA, IEPS, UtilizaTagRFID, ProductosPorTagRFID, Sucursal, PedidoManual, PedidoAutomatico, MaximoSucursal, MedioSucursal, MinimoSucursal, PesoEnKilos, FechaCreacion)
                VALUES (CONCAT(@c, 'A'), 'Concha', @c, 'A', 16, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, NOW()), (CONCAT(@c, 'B'), 'Bolillo', @c, 'A', 16, 0, 0, 0, 1, 0, 0, 0, 0, 0, 0, NOW());
            INSERT INTO SucursalProducto (Fecha, IdProducto, CodigoProducto, IdSucursal, IdStatus, Maximo, Medio, Minimo) SELECT NOW(), IdProducto, CodigoProducto, @c, 'A', 0, 0, 0 FROM Producto WHERE IdCategoria = @c;
            INSERT INTO ListaPrecio (Nombre, IdStatus, FechaInicial, FechaFinal, FechaCreacion, Uber, Rappi, Didi) VALUES (@c, 'A', NOW() - INTERVAL 2 DAY, NOW() + INTERVAL 2 DAY, NOW(), 0, 0, 0);
            INSERT INTO ListaPrecioSucursal (IdListaPrecio, IdSucursal) SELECT IdListaPrecio, @c FROM ListaPrecio WHERE Nombre = @c;
            INSERT INTO ListaPrecioProducto (IdListaPrecio, IdProducto, CodigoProducto, PrecioLista)
                SELECT l.IdListaPrecio, p.IdProducto, p.CodigoProducto, IF(p.CodigoProducto = CONCAT(@c, 'A'), 25, 10) FROM ListaPrecio l, Producto p WHERE l.Nombre = @c AND p.IdCategoria = @c;
            INSERT INTO SucursalConfiguracion (IdConfiguracion, IdSucursal, Valor) VALUES ('VentaSoloExistencias', @c, 'False'), ('Ticket', @c, 'True'), ('TicketImpresora', @c, @c);")
        ' The fixture's own promotion: an empty name leaves its Nombre as the bare code, type PORC
        ' at 10% on product A. Limpiar removes it with the other promotions through the `Nombre
        ' LIKE code%` match.
        Promocion("", "PORC", 10, Nothing, "A")
    End Sub

    ''' <summary>A promotion of the branch (vouchers for companies, the rest for the public), every day, on the product with this suffix.</summary>
    Private Sub Promocion(nombre As String, tipo As String, porcentaje As Double?, monto As Double?, producto As String)
        ' Values are spliced into the SQL text; a missing porcentaje or monto becomes SQL NULL.
        ' LAST_INSERT_ID ties PromocionSucursal to the Promocion row inserted just before, so
        ' these statements must stay in this order in one batch. PromocionProducto finds the
        ' promotion again by its name, so each nombre used in one test must differ.
        Sql("alratecpos", $"INSERT INTO Promocion (Nombre, Texto, IdStatus, IdTipoPublico, IdTipoPromocion, IdTipoCatProdSegDescuento, Porcentaje, Monto, FechaInicial, FechaFinal,
                Domingo, Lunes, Martes, Miercoles, Jueves, Viernes, Sabado, Automatica, FechaCreacion, Web, PoS, AplicaProductoMenorPrecio)
                VALUES (CONCAT(@c, '{nombre}'), '{tipo}', 'A', IF('{tipo}' = 'VALE', 'EMP', 'PUB'), '{tipo}', 'PROD', {If(porcentaje Is Nothing, "NULL", CStr(porcentaje))}, {If(monto Is Nothing, "NULL", CStr(monto))}, NOW() - INTERVAL 2 DAY, NOW() + INTERVAL 2 DAY, 1, 1, 1, 1, 1, 1, 1, 1, NOW(), 0, 1, 0);
            INSERT INTO PromocionSucursal (IdPromocion, IdSucursal) VALUES (LAST_INSERT_ID(), @c);
            INSERT INTO PromocionProducto (IdPromocion, IdTipoCompraDescuento, IdProducto, CodigoProducto)
                SELECT m.IdPromocion, 'DESC', p.IdProducto, p.CodigoProducto FROM Promocion m, Producto p WHERE m.Nombre = CONCAT(@c, '{nombre}') AND p.CodigoProducto = CONCAT(@c, '{producto}')")
    End Sub

    Private ReadOnly Property T As String
        Get
            ' The token becomes a path segment, so it is percent-escaped first.
            Return Uri.EscapeDataString(Token())
        End Get
    End Property

    ''' <summary>Opens the branch's till (as listed by cajaCorte/getAllCajas) for the signed-in cashier.</summary>
    Private Function AbrirCaja() As Integer
        ' Single fails the test unless the branch lists exactly one till; the fixture inserts one.
        Dim caja = GetJson($"cajaCorte/getAllCajas/{codigo}/{T}").Single()
        ' The cashier, shift type and branch are all the code. The opening amount of 500 is the
        ' SaldoInicial the cut test sends. The reply is the IdCajaApertura that Venta and Vender
        ' need.
        Return PostJson($"cajaApertura/guardar/dev/{T}", New JObject From {
            {"IdTipoTurno", codigo}, {"Cajero", codigo}, {"Monto", 500}, {"IdSucursal", codigo}, {"IdSucursalCaja", caja("IdSucursalCaja")}}).Value(Of Integer)()
    End Function

    ''' <summary>caja/getProducto for the product with this suffix; otros lists the sale's other codes (code:quantity).</summary>
    Private Function Producto(sufijo As String, otros As String, Optional uber As Boolean = False, Optional cumple As Boolean = False,
                              Optional idCupon As Integer = 0, Optional idVale As Integer = 0, Optional valeRestante As Double = 0) As JObject
        ' Segment order matters: date as yyyyMMdd, branch, full product code, the other codes ("-"
        ' when there are none), then the flags and ids. Booleans are interpolated as True/False.
        ' For example, Producto("A", "xB:1") asks for product xA in a sale that also holds one xB.
        Return GetJson($"caja/getProducto/{hoy:yyyyMMdd}/{codigo}/{codigo}{sufijo}/{otros}/{uber}/false/false/{cumple}/{idCupon}/{idVale}/{valeRestante}/{T}")
    End Function

    ''' <summary>The sale body the till sends: each product as looked up, its discount and subtotal worked out, paid in cash.</summary>
    Private Function Venta(idCajaApertura As Integer, ParamArray productos As JObject()) As JObject
        ' Each line's discount is the percentage of PrecioPublico × Cantidad plus the unit amount,
        ' rounded to cents. With the fixture, A gives 29 × 10% = 2.90 and a subtotal of 26.10, and
        ' B gives 0 and 12, so the total is 38.10. The JObjects passed in are changed in place.
        Dim partidas As New JArray
        For Each p In productos
            Dim precio = p.Value(Of Double)("PrecioPublico") * p.Value(Of Double)("Cantidad")
            Dim descuento = Math.Round(precio * p.Value(Of Double)("DescuentoPorcentaje") / 100 + p.Value(Of Double)("DescuentoMontoUnitario"), 2)
            ' Line numbers start at 1 and follow the order of the arguments.
            p("NumeroPartida") = partidas.Count + 1
            p("DescuentoMontoTotal") = descuento
            p("Subtotal") = precio - descuento
            partidas.Add(p)
        Next
        ' The cash paid is exactly the sum of the lines. EfectivoRecibido is fixed at 100, so the
        ' change for the two-product sale is 100 − 38.10 = 61.90.
        Dim total = partidas.Sum(Function(p) p.Value(Of Double)("Subtotal"))
        Return New JObject From {
            {"IdTipoVenta", "VEN"}, {"FechaTxt", hoy.ToString("yyyyMMdd HHmmss")}, {"IdCajaApertura", idCajaApertura},
            {"IdSucursalCaja", CInt(Sql("alratecpos", "SELECT IdSucursalCaja FROM SucursalCaja WHERE IdSucursal = @c"))},
            {"Usuario", New JObject From {{"Usuario", codigo}, {"IdSucursal", codigo}}}, {"DeviceInfo", New JObject},
            {"AllPartidas", partidas}, {"Pago", New JObject From {{"Efectivo", total}, {"EfectivoRecibido", 100}, {"Cambio", 100 - total}, {"AllTarjetas", New JArray}}}}
    End Function

    Private Function Vender(idCajaApertura As Integer, ParamArray productos As JObject()) As JToken
        ' Posts the body built by Venta and fails the test with the whole reply when Ok is false.
        ' The reply carries the Ticket and IdVenta that the tests use later.
        Dim r = PostJson($"venta/guardar/dev/{T}", Venta(idCajaApertura, productos))
        Assert.True(r.Value(Of Boolean)("Ok"), r.ToString())
        Return r
    End Function

    ''' <summary>The text of the job the printer got last after the jobs in antes.</summary>
    Private Function Impreso(antes As String()) As String
        ' The new job is the file set minus the snapshot in antes. Single requires each print
        ' route to write exactly one file. The bytes are decoded with code page 28591 so the
        ' regexes run on the ticket text.
        Dim nuevo = Directory.GetFiles(Path.Combine(Impresoras, codigo)).Except(antes).Single()
        Return Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(nuevo))
    End Function

    Private Function Impresos() As String()
        ' Creating the folder first keeps GetFiles from throwing before the first print job. Call
        ' this before printing to take the snapshot that Impreso compares against.
        Directory.CreateDirectory(Path.Combine(Impresoras, codigo))
        Return Directory.GetFiles(Path.Combine(Impresoras, codigo))
    End Function

    <Fact>
    Public Sub VentaDeDosProductosConPromocionDaElTotalDeLasReglas()
        Dim apertura = AbrirCaja()
        ' Each lookup names the other product as code:1, just as the till does for a two-line
        ' sale.
        Dim a = Producto("A", $"{codigo}B:1")
        Dim b = Producto("B", $"{codigo}A:1")
        ' 25 + 16% IVA = 29 and 10 + 16% = 11.6, rounded to 12; the promotion takes 10% off the first.
        Assert.Equal({29.0, 10.0, 12.0, 0.0}, {a("PrecioPublico"), a("DescuentoPorcentaje"), b("PrecioPublico"), b("DescuentoPorcentaje")}.Select(Function(v) v.Value(Of Double)()).ToArray())
        ' Both lookups pass through Venta unchanged, so the promotion on A carries into the saved
        ' sale.
        Dim venta = Vender(apertura, a, b)

        Dim leida = GetJson($"venta/getVenta/{venta("Ticket")}/{T}")
        Assert.True(leida.Value(Of Boolean)("Ok"))
        ' 29 × 0.9 + 12 = 26.10 + 12 = 38.10.
        Assert.Equal(29 * 0.9 + 12, leida.Value(Of Double)("Total"), 6)
        ' The total without its 16% tax: 38.10 / 1.16 ≈ 32.84.
        Assert.Equal(38.1 / 1.16, leida.Value(Of Double)("SubtotalAntesDeImpuestos"), 5)
        ' Only A is discounted: 10% of 29 = 2.90.
        Assert.Equal(2.9, leida.Value(Of Double)("DescuentoMonto"), 6)
        Assert.Equal(a.Value(Of Integer)("IdPromocion"), leida("AllPartidas")(0).Value(Of Integer)("IdPromocion"))
        ' A single cash payment for the whole total.
        Assert.Equal(38.1, leida("AllPagos").Single().Value(Of Double)("Monto"), 6)
        ' The ticket printed on the way left no error behind.
        Assert.Null(Sql("alratecpos", "SELECT Mensaje FROM `Error` WHERE Usuario = @c"))
        ' The "-", 0 and all segments leave the listing unfiltered except by branch, so this
        ' branch's only sale comes back.
        Assert.Equal(venta("Ticket").ToString(), GetJson($"venta/getAllVentas/{codigo}/-/-/-/0/-/-/-/0/all/{T}").Single()("Ticket").ToString())
    End Sub

    <Fact>
    Public Sub CorteDelDiaDeDosVentasDaSuSuma()
        Dim apertura = AbrirCaja()
        Vender(apertura, Producto("A", "-"))
        Vender(apertura, Producto("B", "-"))
        ' SaldoFinal = 500 opening + 38.10 of sales. Unlike Vender, this checks only the HTTP
        ' status.
        Dim corte = Post($"cajaCorte/guardar/{T}", New JObject From {{"IdCajaApertura", apertura}, {"SaldoInicial", 500}, {"Venta", 38.1}, {"SaldoFinal", 538.1}})
        Assert.True(corte.IsSuccessStatusCode)

        ' This route takes a date range as yyyy-MM-dd, while the one below takes a single yyyyMMdd
        ' day.
        Dim dia = GetJson($"cajaCorte/getAllCajaCorteDiario/{codigo}/{hoy:yyyy-MM-dd}/{hoy:yyyy-MM-dd}/{T}").Single()
        ' The discounted A (26.10) plus B (12).
        Assert.Equal(26.1 + 12, dia.Value(Of Double)("Venta"), 6)
        Assert.Equal(38.1, GetJson($"cajaCorte/getAllDatosCajaCorteDiario/{codigo}/{hoy:yyyyMMdd}/{T}").Value(Of Double)("Venta"), 6)
        ' The cut takes both sales and closes the shift.
        Assert.Equal(2L, Sql("alratecpos", "SELECT COUNT(*) FROM Venta WHERE IdSucursal = @c AND IdCajaCorte = (SELECT IdCajaCorte FROM CajaCorte WHERE IdSucursal = @c)"))
        ' The opening is closed with status TER.
        Assert.Equal("TER", Sql("alratecpos", "SELECT IdStatus FROM CajaApertura WHERE IdSucursal = @c"))
    End Sub

    <Fact>
    Public Sub TicketsLlevanLasLineasDeLaVentaYElTotalDelDia()
        Dim venta = Vender(AbrirCaja(), Producto("A", "-"), Producto("B", "-"))
        ' The snapshot must be taken before the print route runs, so that Impreso sees only the
        ' new job.
        Dim antes = Impresos()
        Assert.Equal("OK", GetJson($"printer/ticket/{venta("IdVenta")}/{T}").ToString())
        Dim ticket = Impreso(antes)
        ' \D* lets any non-digit text, such as a currency sign or padding, sit before each amount.
        ' The discount line must come right after A's line and before B's.
        Assert.Matches($"{codigo}A Concha +\D*29\.00\n[^\n]*DESCUENTO: +-\D*2\.90\n[^\n]*{codigo}B Bolillo +\D*12\.00\n", ticket)
        Assert.Matches("TOTAL: \D*38\.10", ticket)
        Assert.Contains(venta("Ticket").ToString(), ticket)

        antes = Impresos()
        Assert.Equal("OK", GetJson($"printer/ticketCorteDiario/{codigo}/{hoy:yyyyMMdd}/{T}").ToString())
        ' The day-cut ticket repeats the day's sales total.
        Assert.Matches("Total Final: +\D*38\.10", Impreso(antes))
    End Sub

    <Fact>
    Public Sub SinCajaAbiertaNoSeVende()
        ' No opening was made, so even the product lookup is refused.
        Dim p = Producto("A", "-")
        Assert.False(p.Value(Of Boolean)("Ok"))
        Assert.Equal("No existe apertura de caja", p("Msg").ToString())
    End Sub

    <Fact>
    Public Sub VentaQueNoCuadraNoSeGuarda()
        Dim apertura = AbrirCaja()
        ' A promoted line counts one piece; a cash payment must equal the lines.
        Dim dos = Producto("A", "-")
        ' A promoted line with two pieces: Venta then works out 58 − 5.80 = 52.20, and the server
        ' rejects it.
        dos("Cantidad") = 2
        Dim r = PostJson($"venta/guardar/dev/{T}", Venta(apertura, dos))
        Assert.False(r.Value(Of Boolean)("Ok"))
        Assert.Contains("productos con descuento", r("Msg").ToString())
        Dim corto = Venta(apertura, Producto("B", "-"))
        ' B's line is 12, but only 10 is paid in cash.
        corto("Pago")("Efectivo") = 10
        r = PostJson($"venta/guardar/dev/{T}", corto)
        Assert.False(r.Value(Of Boolean)("Ok"))
        Assert.Contains("formas de pago", r("Msg").ToString())
        ' Neither rejected body left a sale behind.
        Assert.Equal(0L, Sql("alratecpos", "SELECT COUNT(*) FROM Venta WHERE IdSucursal = @c"))
    End Sub

    <Fact>
    Public Sub VentaCanceladaDosVecesDevuelveSusProductosUnaVez()
        Dim venta = Vender(AbrirCaja(), Producto("A", "-"), Producto("B", "-"))
        ' Both cancel calls succeed at the HTTP level.
        For i = 1 To 2
            Assert.True(Post($"venta/cancelar/dev/{T}", New JObject From {{"IdVenta", venta("IdVenta")}}).IsSuccessStatusCode)
        Next
        Dim movimientos = Function(tipo As String) Sql("alratecpos", $"SELECT COUNT(*) FROM SucursalMovimiento WHERE IdVenta = {venta("IdVenta")} AND IdTipoMovimiento = '{tipo}'")
        ' Two lines sold give two movements of type S, and the two cancels together still leave
        ' just two of type C, one per line.
        Assert.Equal(2L, movimientos("S"))
        Assert.Equal(2L, movimientos("C"))
    End Sub

    <Fact>
    Public Sub PlataformaCuponValeYCumpleanosDanSuPrecio()
        AbrirCaja()
        ' A second list, flagged Uber, that prices only A, at 50.
        Sql("alratecpos", "INSERT INTO ListaPrecio (Nombre, IdStatus, FechaInicial, FechaFinal, FechaCreacion, Uber, Rappi, Didi) VALUES (CONCAT(@c, 'U'), 'A', NOW() - INTERVAL 2 DAY, NOW() + INTERVAL 2 DAY, NOW(), 1, 0, 0);
            INSERT INTO ListaPrecioSucursal (IdListaPrecio, IdSucursal) VALUES (LAST_INSERT_ID(), @c);
            INSERT INTO ListaPrecioProducto (IdListaPrecio, IdProducto, CodigoProducto, PrecioLista)
                SELECT l.IdListaPrecio, p.IdProducto, p.CodigoProducto, 50 FROM ListaPrecio l, Producto p WHERE l.Nombre = CONCAT(@c, 'U') AND p.CodigoProducto = CONCAT(@c, 'A')")
        ' Three more promotions, all on B: a coupon at 50%, a VALE worth 100 (public EMP, by the
        ' rule in Promocion), and a CUMPL worth 5. Their distinct names keep the id lookup below
        ' unambiguous.
        Promocion("CUPON", "CUPON", 50, Nothing, "B")
        Promocion("VALE", "VALE", Nothing, 100, "B")
        Promocion("CUMPL", "CUMPL", Nothing, 5, "B")
        Dim id = Function(nombre As String) CInt(Sql("alratecpos", $"SELECT IdPromocion FROM Promocion WHERE Nombre = CONCAT(@c, '{nombre}')"))

        ' Uber takes its own list (50 + 16%) and no promotion.
        Dim uber = Producto("A", "-", uber:=True)
        ' 50 × 1.16 = 58, and the 10% promotion on A is not applied.
        Assert.Equal({58.0, 0.0}, {uber("PrecioPublico"), uber("DescuentoPorcentaje")}.Select(Function(v) v.Value(Of Double)()).ToArray())
        Dim cupon = Producto("B", "-", idCupon:=id("CUPON"))
        Assert.Equal({id("CUPON"), 50}, {cupon("IdPromocion"), cupon("DescuentoPorcentaje")}.Select(Function(v) v.Value(Of Integer)()).ToArray())
        ' A voucher by amount covers the price and keeps what is left.
        Dim vale = Producto("B", "-", idVale:=id("VALE"), valeRestante:=100)
        ' The voucher pays B's whole 12 per unit, leaving 100 − 12 = 88.
        Assert.Equal({12.0, 88.0}, {vale("DescuentoMontoUnitario"), vale("ValeRestante")}.Select(Function(v) v.Value(Of Double)()).ToArray())
        Dim cumple = Producto("B", "-", cumple:=True)
        ' With the birthday flag, the CUMPL promotion gives 5 off per unit.
        Assert.Equal({id("CUMPL"), 5}, {cumple("IdPromocion"), cumple("DescuentoMontoUnitario")}.Select(Function(v) v.Value(Of Integer)()).ToArray())
    End Sub

    Protected Overrides Sub Limpiar()
        ' Child rows go before their parents: sale lines and payments before Venta, and promotion
        ' and price-list children before their heads. Promotions and lists are matched by the code
        ' prefix, so the extra CUPON, VALE, CUMPL and U rows go too.
        Sql("alratecpos", "DELETE FROM VentaProducto WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c);
            DELETE FROM VentaPago WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c); DELETE FROM Venta WHERE IdSucursal = @c;
            DELETE FROM SucursalMovimiento WHERE IdSucursal = @c; DELETE FROM CajaCorte WHERE IdSucursal = @c; DELETE FROM CajaApertura WHERE IdSucursal = @c;
            DELETE FROM PromocionProducto WHERE IdPromocion IN (SELECT IdPromocion FROM Promocion WHERE Nombre LIKE CONCAT(@c, '%'));
            DELETE FROM PromocionSucursal WHERE IdSucursal = @c; DELETE FROM Promocion WHERE Nombre LIKE CONCAT(@c, '%');
            DELETE FROM ListaPrecioProducto WHERE IdListaPrecio IN (SELECT IdListaPrecio FROM ListaPrecio WHERE Nombre LIKE CONCAT(@c, '%'));
            DELETE FROM ListaPrecioSucursal WHERE IdSucursal = @c; DELETE FROM ListaPrecio WHERE Nombre LIKE CONCAT(@c, '%');
            DELETE FROM SucursalProducto WHERE IdSucursal = @c; DELETE FROM Producto WHERE IdCategoria = @c; DELETE FROM Categoria WHERE IdCategoria = @c;
            DELETE FROM SucursalConfiguracion WHERE IdSucursal = @c; DELETE FROM SucursalCaja WHERE IdSucursal = @c; DELETE FROM TipoTurno WHERE IdTipoTurno = @c;
            DELETE FROM `Error` WHERE Usuario = @c; DELETE FROM Log WHERE Usuario = @c; DELETE FROM Sucursal WHERE IdSucursal = @c")
        ' Removes the printer jobs so later runs start from an empty folder.
        If Directory.Exists(Path.Combine(Impresoras, codigo)) Then Directory.Delete(Path.Combine(Impresoras, codigo), True)
    End Sub
End Class
