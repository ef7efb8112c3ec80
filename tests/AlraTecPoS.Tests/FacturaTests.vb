Imports System.Globalization
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports OfficeOpenXml
Imports Xunit

''' <summary>
''' Invoices stamped by the PAC stand-in, re-invoicing, loyalty points and online sales, the
''' reports and charts of the sales, suggested stock and support, over HTTP on the central Web
''' API. Each test has its own branch, customer, product and sales named by its code, and the
''' invoice settings of a new installation (issuer, series, counters) while it runs.
''' </summary>
Public Class FacturaTests
    Inherits ApiTest

    ' The invoice settings the routes read; those a test finds missing it adds, and removes after.
    Private Const Configuracion As String = "
        INSERT INTO Configuracion (IdConfiguracion, Nombre, Valor, Orden, PoS, Global, Sucursales, Almacen, Produccion, UsuarioCreacion, FechaCreacion)
        SELECT k, n, v, 0, 1, 1, 0, 0, 0, @c, NOW() FROM (
            SELECT 'RazonSocial' k, 'RazonSocial' n, 'Panaderia de Prueba' v UNION ALL SELECT 'RFC', 'RFC', 'EKU9003173C9'
            UNION ALL SELECT 'RegimenFiscal', 'RegimenFiscal', '601' UNION ALL SELECT 'Usuario', 'Usuario', 'pac'
            UNION ALL SELECT 'Pwd', 'Pwd', 'clave' UNION ALL SELECT 'FacturaSerie', 'SerieFactura', 'PLS'
            UNION ALL SELECT 'FacturaTipoComprobante', 'TipoComprobante', 'I' UNION ALL SELECT 'FacturaMetodoDePago', 'MetodoPago', 'PUE'
            UNION ALL SELECT 'FacturaMoneda', 'IdMoneda', 'MXN' UNION ALL SELECT 'FacturaEmisor_PLS_RazonSocial', 'RazonSocial', 'Panaderia de Prueba'
            UNION ALL SELECT 'FacturaEmisor_PLS_RFC', 'RFC', 'EKU9003173C9' UNION ALL SELECT 'FacturaEmisor_PLS_RegimenFiscal', 'RegimenFiscal', '601'
            UNION ALL SELECT 'FacturaEmisor_PLS_Usuario', 'Usuario', 'pac' UNION ALL SELECT 'FacturaEmisor_PLS_Pwd', 'Pwd', 'clave'
            UNION ALL SELECT 'FacturaFolioGlobal', 'Folio global', '0' UNION ALL SELECT 'FacturaGlobalCliente', 'Cliente global', 'PUBLICO'
            UNION ALL SELECT 'FacturaGlobalRazonSocial', 'Razon social global', 'PUBLICO EN GENERAL' UNION ALL SELECT 'FacturaGlobalRFC', 'RFC global', 'XAXX010101000'
            UNION ALL SELECT 'FacturaGlobalUsoCFDI', 'Uso CFDI global', 'S01' UNION ALL SELECT 'FacturaGlobalClaveProducto', 'Clave de producto global', '01010101'
            UNION ALL SELECT 'FacturaGlobalClaveUnidad', 'Clave de unidad global', 'ACT' UNION ALL SELECT 'FacturaGlobalDescripcion', 'Descripcion global', 'Venta'
            UNION ALL SELECT 'FacturaPlataformasFolio', 'Folio de plataformas', '0' UNION ALL SELECT 'FacturaPlataformasRFC', 'RFC de plataformas', 'UEM1705313Z2'
            UNION ALL SELECT 'FacturaPlataformasRazonSocial', 'Razon social de plataformas', 'UBER EATS') t
        WHERE k NOT IN (SELECT IdConfiguracion FROM Configuracion);
        INSERT INTO Configuracion (IdConfiguracion, Nombre, Valor, Orden, PoS, Global, Sucursales, Almacen, Produccion, UsuarioCreacion, FechaCreacion)
        SELECT CONCAT('FacturaEmisor_', @c, '_', k), k, v, 0, 0, 0, 1, 0, 0, @c, NOW() FROM (
            SELECT 'RazonSocial' k, 'Panaderia de Prueba' v UNION ALL SELECT 'RFC', 'EKU9003173C9' UNION ALL SELECT 'RegimenFiscal', '601') t;
        INSERT INTO SucursalConfiguracion (IdConfiguracion, IdSucursal, Valor) VALUES ('FacturaEmisor', @c, @c);"

    ' A branch at a known address, a customer who takes invoices, a cash payment type and a product
    ' with its SAT codes.
    Private Const Tienda As String = "
        INSERT INTO Pais (IdPais, Nombre) VALUES (@c, 'MEXICO');
        INSERT INTO Estado (IdEstado, Nombre) VALUES (@c, 'COAHUILA');
        INSERT INTO Municipio (IdMunicipio, Nombre) VALUES (@c, 'SALTILLO');
        INSERT INTO Colonia (IdColonia, CodigoPostal, Nombre) VALUES (@c, '25000', 'Centro');
        INSERT INTO SATUnidad (IdClaveUnidad, Nombre, IdStatus) VALUES (@c, 'Pieza', 'A');
        INSERT INTO TipoPago (IdTipoPago, Nombre, MostrarTerminacionTicket, IdFormaPago) VALUES (@c, 'Efectivo', 0, '01');
        INSERT INTO Categoria (IdCategoria, Nombre, Orden, SucursalInventario, FechaCreacion) VALUES (@c, CONCAT('Pan ', @c), 1, 0, NOW());
        INSERT INTO Sucursal (IdSucursal, Nombre, IdAlmacen, IdStatus, IdTipoSucursal, Ticket, TicketCodigo, FechaCreacion, TraspasoSucursal, Baja,
                              Factura, Cliente, Alta, Pedido, StockSugerido, Calle, NumeroExterior, IdColonia, CodigoPostal, IdMunicipio, IdEstado, IdPais)
            VALUES (@c, 'Sucursal Prueba', CONCAT(@c, 'A'), 'A', 'PLS', 0, @c, NOW(), 0, 0, 0, 0, 0, 0, 0, 'Victoria', '100', @c, '25000', @c, @c, @c);
        INSERT INTO Cliente (IdCliente, RazonSocial, RFC, Direccion, Colonia, CodigoPostal, IdMunicipio, IdEstado, IdPais, Email, IdStatus, FechaCreacion, IdRegimenFiscal)
            VALUES (@c, 'Cliente Prueba', 'XAXX010101000', 'Juarez', 'Centro', '25000', @c, @c, @c, CONCAT(@c, '@correo.example'), 'A', NOW(), '616');
        INSERT INTO Producto (CodigoProducto, Nombre, IdCategoria, IdStatus, IdClaveProdServicio, IdClaveUnidad, UtilizaTagRFID, ProductosPorTagRFID, Sucursal,
                              PedidoManual, PedidoAutomatico, MaximoSucursal, MedioSucursal, MinimoSucursal, PesoEnKilos, FechaCreacion)
            VALUES (@c, 'Concha', @c, 'A', '50181900', @c, 0, 0, 1, 0, 0, 0, 0, 0, 0.25, NOW());"

    ''' <summary>
    ''' A fixed day for the tests that filter by date. Sales are placed on it, a few hours after it,
    ''' or a day later, so each one lands inside or outside the requested range.
    ''' </summary>
    Private Shared ReadOnly Dia As New Date(2030, 6, 14, 10, 0, 0)

    ''' <summary>The token, escaped for a route segment.</summary>
    Private Function Tk() As String
        ' Escaping stops characters in the token, such as slashes or plus signs, from splitting or
        ' altering the route.
        Return Uri.EscapeDataString(Token())
    End Function

    ''' <summary>
    ''' A paid sale of two of the test's product worth subtotal before 16% IVA, on fecha (now when Nothing);
    ''' its IdVenta. The ticket is the test's code, a dash and n.
    ''' </summary>
    Private Function Venta(n As String, subtotal As Double, Optional fecha As Date? = Nothing, Optional uber As Boolean = False, Optional status As String = "A") As Integer
        ' The date is written as a SQL literal; Nothing takes the current moment.
        Dim f = If(fecha, Date.Now).ToString("yyyy-MM-dd HH:mm:ss")
        ' Invariant culture keeps a dot as the decimal separator in the SQL. For a subtotal of
        ' 100: IVA is 16, total 116, and the unit price is 58, because the sale is of two units
        ' and 2 × 58 = 116.
        Dim iva = (subtotal * 0.16).ToString(CultureInfo.InvariantCulture), s = subtotal.ToString(CultureInfo.InvariantCulture)
        Dim total = (subtotal * 1.16).ToString(CultureInfo.InvariantCulture), precio = (subtotal * 0.58).ToString(CultureInfo.InvariantCulture)
        ' The line is tied to the new sale through LAST_INSERT_ID. The payment finds the sale by
        ' its ticket and pays its whole Total with the test's payment type. The sale is marked
        ' collected and not invoiced, and any status other than A sets its online flag.
        Sql("alratecpos", $"
            INSERT INTO Venta (Fecha, IdSucursal, Ticket, IdStatus, Partidas, Cantidad, DescuentoMonto, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje,
                               SubtotalAntesDeImpuestos, Total, Facturado, Cobrado, Uber, Rappi, Didi, Vale, Ventaweb, FechaCreacion)
                VALUES ('{f}', @c, CONCAT(@c, '-{n}'), '{status}', 1, 2, 0, 0, 0, {iva}, 16, {s}, {total}, 0, 1, {If(uber, 1, 0)}, 0, 0, 0, {If(status = "A", 0, 1)}, NOW());
            INSERT INTO VentaProducto (IdVenta, NumeroPartida, IdProducto, CodigoProducto, Cantidad, IdListaPrecio, PrecioLista, PrecioPublico, DescuentoMontoUnitario,
                                       DescuentoMontoTotal, DescuentoPorcentaje, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Subtotal)
                SELECT LAST_INSERT_ID(), 1, IdProducto, @c, 2, 0, {precio}, {precio}, 0, 0, 0, 0, 0, {iva}, 16, {s}, {total} FROM Producto WHERE CodigoProducto = @c;
            INSERT INTO VentaPago (IdVenta, IdTipoPago, Monto) SELECT IdVenta, @c, Total FROM Venta WHERE Ticket = CONCAT(@c, '-{n}');")
        ' The sale is found again by its ticket, so each n must be unique within one test.
        Return CInt(Sql("alratecpos", $"SELECT IdVenta FROM Venta WHERE Ticket = CONCAT(@c, '-{n}')"))
    End Function

    ''' <summary>Invoices one sale to the test's customer at the central server; the answer.</summary>
    Private Function Facturar(idVenta As Integer) As JToken
        ' A CFDI's files are named by its folio and the second it is stamped in, and the tests reuse
        ' folios; the mail of an earlier test's invoice may still hold its files.
        Threading.Thread.Sleep(1000)
        ' Invoices one sale for the test's customer and branch. The ticket sent with it is read
        ' back from the database.
        Return PostJson($"factura/guardar/{codigo}/{Tk()}", New JObject From {
            {"IdCliente", codigo}, {"IdSucursal", codigo}, {"IdUsoCFDI", "G03"},
            {"AllVentas", New JArray(New JObject From {{"IdVenta", idVenta}, {"Ticket", CStr(Sql("alratecpos", $"SELECT Ticket FROM Venta WHERE IdVenta = {idVenta}"))}})}})
    End Function

    ''' <summary>The repository's folder, two above this file's.</summary>
    Private Shared Function Raiz(<CallerFilePath> Optional archivo As String = "") As String
        ' CallerFilePath is filled in at compile time, so the result is the repository folder on
        ' the machine that built the tests.
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(archivo), "..", ".."))
    End Function

    ''' <summary>A stamped CFDI, as the Web API serves it from ~/cfdi.</summary>
    Private Function Xml(xmlFile As String) As XDocument
        ' Fetches the stamped XML over HTTP from the API's cfdi folder, blocking until it arrives.
        Return XDocument.Parse(http.GetStringAsync($"{Api}cfdi/{xmlFile}.xml").Result)
    End Function

    Protected Overrides Sub Limpiar()
        ' Accounting documents go first, with lines (INV1, DLN1) deleted before their headers.
        ' They match a reference that starts with the code or equals one of this branch's invoice
        ' ids. Those ids are read from Factura, so this must run before the next block deletes
        ' those rows.
        Sql("alratecsap", "
            DELETE FROM INV1 WHERE DocEntry IN (SELECT DocEntry FROM OINV WHERE NumAtCard LIKE CONCAT(@c, '%') OR NumAtCard IN (SELECT IdFactura FROM alratecpos.Factura WHERE IdSucursal = @c));
            DELETE FROM DLN1 WHERE DocEntry IN (SELECT DocEntry FROM ODLN WHERE NumAtCard LIKE CONCAT(@c, '%'));
            DELETE FROM OINV WHERE NumAtCard LIKE CONCAT(@c, '%') OR NumAtCard IN (SELECT IdFactura FROM alratecpos.Factura WHERE IdSucursal = @c);
            DELETE FROM ORCT WHERE NumAtCard LIKE CONCAT(@c, '%') OR NumAtCard IN (SELECT IdFactura FROM alratecpos.Factura WHERE IdSucursal = @c);
            DELETE FROM ODLN WHERE NumAtCard LIKE CONCAT(@c, '%');")
        ' Children are deleted before parents: invoice links before invoices, sale lines and
        ' payments before sales, suggested-stock details before their header, and the branch
        ' before the geography and catalogue rows it points to. Configuracion rows go only when
        ' the code created them, so settings the installation already had are kept.
        Sql("alratecpos", "
            DELETE FROM FacturaVenta WHERE IdFactura IN (SELECT IdFactura FROM Factura WHERE IdSucursal = @c);
            DELETE FROM FacturaConProblema WHERE IdSucursal = @c;
            DELETE FROM Factura WHERE IdSucursal = @c;
            DELETE FROM VentaProducto WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c);
            DELETE FROM VentaPago WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c);
            DELETE FROM SucursalMovimiento WHERE IdSucursal = @c;
            DELETE FROM Venta WHERE IdSucursal = @c;
            DELETE FROM VentaPuntos WHERE IdSucursal = @c;
            DELETE FROM LogSync WHERE IdSucursal = @c;
            DELETE FROM UsuarioWeb WHERE Folio = @c;
            DELETE FROM StockSugeridoProductoFecha WHERE IdStockSugerido IN (SELECT IdStockSugerido FROM StockSugerido WHERE IdSucursal = @c);
            DELETE FROM StockSugeridoProducto WHERE IdStockSugerido IN (SELECT IdStockSugerido FROM StockSugerido WHERE IdSucursal = @c);
            DELETE FROM StockSugerido WHERE IdSucursal = @c;
            DELETE FROM SucursalProducto WHERE IdSucursal = @c;
            DELETE FROM SucursalConfiguracion WHERE IdSucursal = @c;
            DELETE FROM Configuracion WHERE UsuarioCreacion = @c;
            DELETE FROM TipoPlataforma WHERE IdTipoPlataforma = @c;
            DELETE FROM Producto WHERE CodigoProducto = @c;
            DELETE FROM Cliente WHERE IdCliente = @c;
            DELETE FROM Sucursal WHERE IdSucursal = @c;
            DELETE FROM Categoria WHERE IdCategoria = @c;
            DELETE FROM TipoPago WHERE IdTipoPago = @c;
            DELETE FROM SATUnidad WHERE IdClaveUnidad = @c;
            DELETE FROM Colonia WHERE IdColonia = @c;
            DELETE FROM Municipio WHERE IdMunicipio = @c;
            DELETE FROM Estado WHERE IdEstado = @c;
            DELETE FROM Pais WHERE IdPais = @c;
            DELETE FROM Aviso WHERE IdAviso = @c;
            DELETE FROM Dispositivo WHERE UUID = @c;
            DELETE FROM `Error` WHERE Usuario = @c;
            DELETE FROM Log WHERE Usuario = @c OR Equipo = @c OR Item2 LIKE CONCAT('%', @c, '%');")
    End Sub

    <Fact>
    Public Sub FacturaDeUnaVentaSeTimbraYGuardaSuUUID()
        ' The store rows go in first, then the settings. The settings add only the global keys the
        ' database lacks, plus issuer keys for this branch, all with the code as their creator.
        Sql("alratecpos", Tienda & Configuracion)
        ' Two invoices in a row, so that their folios can be compared.
        Dim primera = Facturar(Venta("1", 100))
        Dim segunda = Facturar(Venta("2", 50))

        ' Stamped by the PAC: the UUID of the answer is on the invoice row and in the CFDI.
        Assert.True(segunda("Ok").Value(Of Boolean), segunda("Msg").ToString())
        Dim uuid = segunda("UUID").ToString()
        ' The invoice row must be active and belong to this branch.
        Assert.Equal(uuid, Sql("alratecpos", $"SELECT UUID FROM Factura WHERE IdFactura = '{segunda("IdFactura")}' AND IdSucursal = @c AND IdStatus = 'A'"))
        Dim cfdi = Xml(segunda("XMLFile").ToString())
        Assert.Equal(uuid, cfdi.Descendants.Single(Function(e) e.Name.LocalName = "TimbreFiscalDigital").@UUID)
        ' The second sale's subtotal of 50 plus 16% gives 58.00.
        Assert.Equal("58.00", cfdi.Root.@Total)
        ' The invoices of a year take the folios one after the other.
        Assert.Equal(CLng(primera("IdFactura").ToString().Substring(7)) + 1, CLng(segunda("IdFactura").ToString().Substring(7)))
        ' The sale must carry FAC and be flagged as invoiced.
        Assert.Equal("FAC", Sql("alratecpos", "SELECT IdStatusFactura FROM Venta WHERE Ticket = CONCAT(@c, '-2') AND Facturado"))

        ' It is listed, and mailed to the customer with its CFDI; the sale cannot be invoiced again.
        Assert.Contains(JArray.Parse(http.GetStringAsync($"{Api}factura/getAllFacturas/CLI/{codigo}/-/-/all/-/-/all/{Tk()}").Result), Function(f) f("UUID").ToString() = uuid)
        ' The mail is picked from the .eml files under .run/mail by the customer's address and the
        ' subject with the folio. Single also fails if that mail was sent twice.
        Dim correo = Directory.GetFiles(Path.Combine(Raiz(), ".run", "mail"), "*.eml").Select(Function(f) File.ReadAllText(f)).
            Single(Function(m) m.Contains($"<{codigo}@correo.example>") AndAlso m.Contains($"Subject: Factura {segunda("Folio")}"))
        Assert.Contains($"filename={segunda("XMLFile")}.xml", correo)
        ' Asking for the second ticket again must be refused with this exact message.
        Dim otraVez = GetJson($"factura/getVenta/{codigo}-2/true/{Tk()}")
        Assert.False(otraVez("Ok").Value(Of Boolean))
        Assert.Equal("Esta venta ya fue facturada.", otraVez("Msg").ToString())
    End Sub

    <Fact>
    Public Sub FacturaGlobalCubreLasVentasSinFacturarDelDia()
        ' This branch setting makes the branch invoice in version 4.0.
        Sql("alratecpos", Tienda & Configuracion & "INSERT INTO SucursalConfiguracion (IdConfiguracion, IdSucursal, Valor) VALUES ('FacturaVersionSucursal', @c, '4.0');")
        Venta("1", 100, Dia)
        Venta("2", 50, Dia.AddHours(3))
        Venta("3", 25, Dia.AddDays(1))
        Venta("4", 200, Dia, uber:=True)
        ' Sale 5 is invoiced on its own first, so it is no longer unbilled when the list is asked
        ' for.
        Facturar(Venta("5", 10, Dia))

        ' The day's paid, unbilled sales of the counter (not the one of the next day, the delivery
        ' platform's, nor the invoiced one).
        Dim ventas = JArray.Parse(http.GetStringAsync($"{Api}factura/getAllVentasSinFacturar/{codigo}/{Dia:yyyyMMdd}/-/all/4.0/{Dia.Year}/01/-/{Tk()}").Result)
        Assert.Equal({codigo & "-1", codigo & "-2"}, ventas.Select(Function(v) v("Ticket").ToString()))

        ' The amounts sent match the two sales: 100 + 50 = 150, 16% of that is 24, for a total of
        ' 174. The sales are passed back with only their id and ticket.
        Dim facturaGlobal = PostJson($"factura/guardarGlobal/{codigo}/{Tk()}", New JObject From {
            {"IdSucursal", codigo}, {"IdUsoCFDI", "S01"}, {"Periodicidad", "01"}, {"Meses", Dia.ToString("MM")}, {"Año", Dia.Year.ToString()},
            {"FechaInicialTxt", Dia.ToString("yyyyMMdd")}, {"FechaFinalTxt", Dia.ToString("yyyyMMdd")}, {"IdTipoPago", codigo}, {"IdTipoPagoFiltro", "all"},
            {"ReceptorRegimenFiscal", "616"}, {"SubTotal", 150}, {"Descuento", 0}, {"Total", 174}, {"IVATasa", 16}, {"IVAImporte", 24},
            {"IEPSTasa", 0}, {"IEPSImporte", 0}, {"AllVentas", New JArray(ventas.Select(Function(v) New JObject From {{"IdVenta", v("IdVenta")}, {"Ticket", v("Ticket")}}))}})

        Assert.True(facturaGlobal("Ok").Value(Of Boolean), facturaGlobal("Msg").ToString())
        Dim cfdi = Xml(facturaGlobal("XMLFile").ToString()).Root
        Dim cfd = cfdi.Name.Namespace
        Assert.Equal("4.0", cfdi.@Version)
        ' A 4.0 global invoice carries InformacionGlobal with the periodicity that was sent. The
        ' receiver's fiscal domicile must be 25000, the postal code used in the store rows.
        Assert.Equal("01", cfdi.Element(cfd + "InformacionGlobal").@Periodicidad)
        Assert.Equal("25000", cfdi.Element(cfd + "Receptor").@DomicilioFiscalReceptor)
        ' Each sale becomes one concept, identified by its ticket, in the order of the list.
        Assert.Equal({codigo & "-1", codigo & "-2"}, cfdi.Element(cfd + "Conceptos").Elements.Select(Function(c) c.@NoIdentificacion))
        Assert.Equal("174.00", cfdi.@Total)
        ' Both sales must be linked to the invoice and marked FAC.
        Assert.Equal(2L, Sql("alratecpos", $"SELECT COUNT(*) FROM FacturaVenta fv JOIN Venta v ON v.IdVenta = fv.IdVenta AND v.IdStatusFactura = 'FAC' WHERE fv.IdFactura = '{facturaGlobal("IdFactura")}'"))
    End Sub

    <Fact>
    Public Sub CancelarUnaFacturaLiberaSuVenta()
        Sql("alratecpos", Tienda & Configuracion)
        Dim factura = Facturar(Venta("1", 100))
        Dim uuid = factura("UUID").ToString()
        ' An invoice can be cancelled ten minutes after it was made.
        Sql("alratecpos", $"UPDATE Factura SET FechaCreacion = DATE_SUB(FechaCreacion, INTERVAL 11 MINUTE) WHERE UUID = '{uuid}'")

        ' The route answers with a bare Boolean.
        Assert.True(GetJson($"factura/cancelarTimbradoPorUUID/{uuid}/{Tk()}").Value(Of Boolean))
        ' The invoice keeps the acknowledgement and turns CAN. Its sale is released as not
        ' invoiced and carries CAN.
        Assert.Equal("CAN", Sql("alratecpos", $"SELECT IdStatus FROM Factura WHERE UUID = '{uuid}' AND AcuseCancelacion IS NOT NULL"))
        Assert.Equal("CAN", Sql("alratecpos", "SELECT IdStatusFactura FROM Venta WHERE Ticket = CONCAT(@c, '-1') AND NOT Facturado"))
        ' Cancelling it again is refused by the PAC.
        Assert.Contains("ya estaba cancelado", GetJson($"factura/cancelarTimbradoPorUUID/{uuid}/{Tk()}").ToString())
    End Sub

    <Fact>
    Public Sub RefacturarTimbraDeNuevoLaFacturaRelacionadaConLaAnterior()
        Sql("alratecpos", Tienda & Configuracion)
        Dim factura = Facturar(Venta("1", 100))
        Dim anterior = factura("UUID").ToString()
        ' The invoices with a problem are listed by day; this test's day is its own.
        Dim dia = New Date(2040, 1, 1).AddDays(Convert.ToInt32(codigo.Substring(1, 3), 16))
        ' The invoice is registered as a problem invoice on that day at noon, copying its id,
        ' type, folio, branch and UUID.
        Sql("alratecpos", $"INSERT INTO FacturaConProblema (IdFactura, IdTipoFactura, Fecha, Folio, IdSucursal, UUID)
                            SELECT IdFactura, IdTipoFactura, '{dia:yyyy-MM-dd} 12:00', Folio, IdSucursal, UUID FROM Factura WHERE UUID = '{anterior}'")

        ' Cancels the day's problem invoices at the PAC.
        Assert.True(GetJson($"Refacturar/cancelar/sat/{dia:yyyyMMdd}/{Tk()}").Value(Of Boolean))
        ' The new CFDI's files take the folio of the first one's, which the mail still holds.
        Threading.Thread.Sleep(1000)
        ' Saving stamps them again, passing Dia as the new date, which is checked below against
        ' Fecha.
        Assert.True(GetJson($"Refacturar/save/sat/{dia:yyyyMMdd}/{Dia:yyyyMMdd}/{Tk()}").Value(Of Boolean))

        ' When no new UUID was saved, the query returns ERROR followed by the stored stamping
        ' error, so the regex assertion shows the reason.
        Dim nueva = CStr(Sql("alratecpos", $"SELECT IFNULL(UUID_Nuevo, CONCAT('ERROR ', IFNULL(ErrorTimbrado, ''))) FROM FacturaConProblema WHERE UUID = '{anterior}' AND AcuseCancelacion IS NOT NULL"))
        Assert.Matches("^[0-9A-F-]{36}$", nueva)
        Assert.NotEqual(anterior, nueva)
        Dim cfdi = Xml(CStr(Sql("alratecpos", $"SELECT XMLFile FROM Factura WHERE UUID = '{nueva}'"))).Root
        ' The new CFDI must relate to the cancelled one through its UUID.
        Assert.Equal(anterior, cfdi.Descendants.Single(Function(e) e.Name.LocalName = "CfdiRelacionado").@UUID)
        Assert.StartsWith(Dia.ToString("yyyy-MM-dd"), cfdi.@Fecha)
        ' Cancelling the day again sends the old UUID, which the PAC refuses, and not the new one.
        Assert.Contains("ya estaba cancelado", GetJson($"Refacturar/cancelar/sat/{dia:yyyyMMdd}/{Tk()}").ToString())
    End Sub

    <Fact>
    Public Sub RefacturarPorUUIDGuardaElAcuseAvisaDelErrorYTimbraUnaVez()
        Sql("alratecpos", Tienda & Configuracion)
        Dim anterior = Facturar(Venta("1", 100))("UUID").ToString()
        Sql("alratecpos", $"INSERT INTO FacturaConProblema (IdFactura, IdTipoFactura, Fecha, Folio, IdSucursal, UUID)
                            SELECT IdFactura, IdTipoFactura, NOW(), Folio, IdSucursal, UUID FROM Factura WHERE UUID = '{anterior}'")
        ' Both are lambdas, so each call repeats the request or the query.
        Dim guardar = Function() GetJson($"Refacturar/save/sat/UUID/{anterior}/{Dia:yyyyMMdd}/{Tk()}")
        Dim nueva = Function() Sql("alratecpos", $"SELECT UUID_Nuevo FROM FacturaConProblema WHERE UUID = '{anterior}' AND AcuseCancelacion IS NOT NULL")

        ' Cancellation by UUID comes first, as in the day-based flow.
        Assert.True(GetJson($"Refacturar/cancelar/sat/UUID/{anterior}/{Tk()}").Value(Of Boolean))
        ' Without the branch's postal code the PAC refuses the new CFDI, and the answer says so.
        Sql("alratecpos", "UPDATE Sucursal SET CodigoPostal = '' WHERE IdSucursal = @c")
        Threading.Thread.Sleep(1000)
        ' The answer is read as text and must name LugarExpedicion.
        Assert.Contains("LugarExpedicion", guardar().ToString())
        Sql("alratecpos", "UPDATE Sucursal SET CodigoPostal = '25000' WHERE IdSucursal = @c")
        Threading.Thread.Sleep(1000)
        ' With the postal code restored, the save succeeds and records a new UUID.
        Assert.True(guardar().Value(Of Boolean))
        Dim uuid = nueva()
        Assert.Matches("^[0-9A-F-]{36}$", CStr(uuid))
        ' Saving again stamps nothing more.
        Threading.Thread.Sleep(1000)
        ' A third save still answers true, but the stored UUID must not change.
        Assert.True(guardar().Value(Of Boolean))
        Assert.Equal(uuid, nueva())
    End Sub

    <Fact>
    Public Sub FacturaDeUnClienteCuyaColoniaEsDeOtroCodigoPostalSeTimbra()
        ' The customer is tied to the code's colonia, whose postal code is 25000, but is given
        ' 25010 as its own postal code.
        Sql("alratecpos", Tienda & Configuracion & "UPDATE Cliente SET IdColonia = @c, CodigoPostal = '25010' WHERE IdCliente = @c;")
        Dim factura = Facturar(Venta("1", 100))
        Assert.True(factura("Ok").Value(Of Boolean), factura.ToString())
    End Sub

    <Fact>
    Public Sub FacturaDePlataformaSumaLaComisionALasVentas()
        ' A platform is added under the code, with commissions of 10 and 5.
        Sql("alratecpos", Tienda & Configuracion & "INSERT INTO TipoPlataforma (IdTipoPlataforma, Nombre, Orden, ComisionPT, ComisionCV) VALUES (@c, 'Uber Eats', 1, 10, 5);")
        ' Only the first sale is a platform sale; the second is a counter sale.
        Venta("1", 100, Dia, uber:=True)
        Venta("2", 50, Dia)

        ' The product's code is longer than four characters: it takes the 5% commission.
        Dim porSucursal = JArray.Parse(http.GetStringAsync($"{Api}factura/getAllVentasSinFacturarPlataformas/{codigo}/{codigo}/{Dia:yyyyMMdd}/{Dia:yyyyMMdd}/10/5/0/{Tk()}").Result)
        Assert.Equal(121.8, porSucursal.Single()("TotalFacPlataforma").Value(Of Double), 6)
        ' The per-branch rows are sent back just as the previous route returned them.
        Dim r = PostJson($"factura/guardarPlataformas/{codigo}/{Tk()}", New JObject From {
            {"IdPlataforma", codigo}, {"IdUsoCFDI", "G03"}, {"FechaInicialTxt", Dia.ToString("yyyyMMdd")}, {"FechaFinalTxt", Dia.ToString("yyyyMMdd")},
            {"ComisionPT", 10}, {"ComisionCV", 5}, {"AllVentasPorSucursal", porSucursal}})

        Assert.True(r("Ok").Value(Of Boolean))
        ' The answer's Msg carries the new invoice id, which is used to find the invoice in the
        ' listing.
        Dim factura = JArray.Parse(http.GetStringAsync($"{Api}factura/getAllFacturasPlataforma/{codigo}/{r("Msg")}/-/-/{Tk()}").Result).Single()
        Assert.Equal(121.8, factura("Total").Value(Of Double), 6)
        ' The invoice keeps 116 before commissions and 121.8 after them, and the sale records the
        ' total with commissions.
        Assert.Equal(116.0, CDbl(Sql("alratecpos", $"SELECT TotalSinComisiones FROM Factura WHERE IdFactura = '{r("Msg")}' AND IdTipoFactura = 'PLAT'")), 6)
        Assert.Equal(codigo & "-1", factura("AllVentas").Single()("Ticket").ToString())
        Assert.Equal(121.8, CDbl(Sql("alratecpos", "SELECT TotalConComisiones FROM Venta WHERE Ticket = CONCAT(@c, '-1') AND Facturado")), 6)
    End Sub

    <Fact>
    Public Sub PuntosDeFidelidadDanElSaldoDelCliente()
        Sql("alratecpos", Tienda)
        ' The user's numeric id is the code, without its first character, read as hex.
        Dim usuario = PostJson($"fidelidad/guardarUsuarioWeb/servidor/{codigo}/{Tk()}", New JObject From {
            {"IdUsuario", Convert.ToInt32(codigo.Substring(1), 16)}, {"Folio", codigo}, {"Nombre", "ana lopez"}, {"Email", codigo & "@Correo.example"}, {"Password", "x"}, {"IdStatus", "A"},
            {"Telefono", "(844) 123-4567"}, {"FechaNacimientoTxt", "19900310"}, {"PuntosTotales", 0}})
        ' The name comes back upper-cased.
        Assert.Equal("ANA LOPEZ", usuario("Nombre").ToString())

        ' A branch sends the points it gave and redeemed.
        Dim puntos = New JArray(
            New JObject From {{"Folio", codigo & "-P1"}, {"FechaTxt", Dia.ToString("yyyyMMddHHmmss")}, {"FechaCreacionTxt", Dia.ToString("yyyyMMddHHmmss")},
                              {"Ticket", codigo & "-1"}, {"IdSucursal", codigo}, {"FolioUsuarioWeb", codigo}, {"PuntosAcumulados", 30}, {"PuntosCanjeados", 0}},
            New JObject From {{"Folio", codigo & "-P2"}, {"FechaTxt", Dia.AddHours(1).ToString("yyyyMMddHHmmss")}, {"FechaCreacionTxt", Dia.ToString("yyyyMMddHHmmss")},
                              {"Ticket", codigo & "-2"}, {"IdSucursal", codigo}, {"FolioUsuarioWeb", codigo}, {"PuntosAcumulados", 0}, {"PuntosCanjeados", 12}})
        ' The branch sync route answers with the plain text OK.
        Assert.Equal("OK", PostJson($"sync/updateVentaPuntos/{codigo}/{Tk()}", puntos).ToString())

        ' The running balance is 30 earned, then 12 redeemed, leaving 18, which must also be the
        ' user's total.
        Assert.Equal({30, 18}, JArray.Parse(http.GetStringAsync($"{Api}fidelidad/getAllVentaPuntos/{codigo}/{Tk()}").Result).Select(Function(p) p("Saldo").Value(Of Integer)))
        Assert.Equal(18, GetJson($"fidelidad/getUsuarioWeb/{codigo}/{Tk()}")("PuntosTotales").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub UsuarioWebSinFechaDeNacimientoSeGuardaSinLosPuntosQueManda()
        ' No birth date is sent, but 500 points are.
        Dim usuario = PostJson($"fidelidad/guardarUsuarioWeb/servidor/{codigo}/{Tk()}", New JObject From {
            {"IdUsuario", Convert.ToInt32(codigo.Substring(1), 16)}, {"Folio", codigo}, {"Nombre", "ana lopez"}, {"Email", codigo & "@Correo.example"}, {"Password", "x"}, {"IdStatus", "A"},
            {"Telefono", "(844) 123-4567"}, {"PuntosTotales", 500}})
        ' The points come from the sales alone.
        Assert.Equal(0, usuario("PuntosTotales").Value(Of Integer))
        Assert.Equal(0, GetJson($"fidelidad/getUsuarioWeb/{codigo}/{Tk()}")("PuntosTotales").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub VentaEnLineaSeSurteDeLaSucursal()
        Sql("alratecpos", Tienda)
        ' Status PEN makes the helper flag the sale as an online one.
        Dim idVenta = Venta("W1", 100, status:="PEN")
        ' An order from the online shop, not yet at a till.
        Assert.Equal(codigo & "-W1", GetJson($"ventaEnLinea/getVenta/{codigo}-W1/{Tk()}")("Ticket").ToString())

        ' The product's id is read back to build the line that will be filled.
        Dim idProducto = CInt(Sql("alratecpos", "SELECT IdProducto FROM Producto WHERE CodigoProducto = @c"))
        Dim surtida = PostJson($"ventaEnLinea/surtir/{codigo}/{Tk()}", New JObject From {
            {"IdVenta", idVenta}, {"AllPartidas", New JArray(New JObject From {{"IdProducto", idProducto}, {"CodigoProducto", codigo}, {"Cantidad", 2}})}})

        ' Filling sets status ENV and records VEN movements for the two units taken, which must
        ' sum to −2.
        Assert.Equal("ENV", surtida("IdStatus").ToString())
        Assert.Equal(-2.0, CDbl(Sql("alratecpos", "SELECT SUM(Cantidad) FROM SucursalMovimiento WHERE IdSucursal = @c AND IdTipoProceso = 'VEN'")))
        ' A cancellation afterwards returns status CAN.
        Assert.Equal("CAN", PostJson($"ventaEnLinea/cancelar/{codigo}/{Tk()}", New JObject From {{"IdVenta", idVenta}})("IdStatus").ToString())
    End Sub

    <Fact>
    Public Sub VentasPorFechasSumaLasPartidasConSuFacturaYPago()
        Sql("alratecpos", Tienda & Configuracion)
        ' Only the first sale is invoiced; its invoice id is expected in column 4.
        Dim facturada = Facturar(Venta("1", 100, Dia))("IdFactura").ToString()
        Venta("2", 50, Dia.AddHours(2))
        Venta("3", 25, Dia.AddHours(3), status:="CAN")

        ' The workbook is disposed at the end of the Using block.
        Using xlsx = Libro($"reportes/ventas/001/{codigo}/{Dia:yyyyMMdd}/{Dia:yyyyMMdd}")
            Dim ws = xlsx.Workbook.Worksheets(1)
            ' One row per line from row 9 (not the cancelled sale's); totals two rows below.
            Assert.Equal({codigo & "-1", codigo & "-2"}, {9, 10}.Select(Function(r) CStr(ws.Cells(r, 3).Value)))
            ' The invoiced line shows its invoice id. The other line has none and shows its
            ' payment type's name instead.
            Assert.Equal(facturada, ws.Cells(9, 4).Value)
            Assert.Null(ws.Cells(10, 4).Value)
            Assert.Equal("Efectivo", ws.Cells(10, 5).Value)
            ' The totals row, in columns 8, 13, 15 and 16: 2 + 2 units, a subtotal of 100 + 50,
            ' IVA of 16 + 8, and a total of 116 + 58.
            Assert.Equal({4.0, 150, 24, 174}, {8, 13, 15, 16}.Select(Function(c) CDbl(ws.Cells(13, c).Value)))
        End Using
    End Sub

    <Fact>
    Public Sub GraficaDeVentaSumaLasPartidasPorDia()
        Sql("alratecpos", Tienda)
        Venta("1", 100, Dia)
        Venta("2", 50, Dia.AddHours(2))
        Venta("3", 25, Dia.AddDays(1))
        Venta("4", 10, Dia, status:="CAN")

        ' The data of the single dataset for money sold, over two days.
        Dim serie = GetJson($"chart/getAllDatosParaChart/VentaDinero/{codigo}/-/0/{Dia:yyyy-MM-dd}/{Dia.AddDays(1):yyyy-MM-dd}/0/1/{Tk()}")("datasets").Single()("data")
        Assert.Equal({Dia.ToString("yyyy-MM-dd"), Dia.AddDays(1).ToString("yyyy-MM-dd")}, serie.Select(Function(p) p("x").ToString()))
        ' The first day is 116 + 58 = 174 and the second is 25 × 1.16 = 29; the cancelled sale
        ' adds nothing.
        Assert.Equal({174.0, 29}, serie.Select(Function(p) p("y").Value(Of Double)))
    End Sub

    <Fact>
    Public Sub StockSugeridoSubeElNivelDeUnProductoQueSeAgota()
        ' The branch holds the product with levels 6, 4 and 2, and the product is moved to
        ' category PAST.
        Sql("alratecpos", Tienda & "INSERT INTO SucursalProducto (Fecha, IdProducto, CodigoProducto, IdSucursal, IdStatus, Maximo, Medio, Minimo, FechaCreacion)
                                    SELECT NOW(), IdProducto, @c, @c, 'A', 6, 4, 2, NOW() FROM Producto WHERE CodigoProducto = @c;
                                    UPDATE Producto SET IdCategoria = 'PAST' WHERE CodigoProducto = @c;")
        ' 45 days of sales to evaluate, with nothing in stock on any of them.
        For d = 1 To 46
            ' One sale of two units a day at ten in the morning, from yesterday back to 46 days
            ' ago.
            Venta("D" & d, 10, Date.Today.AddDays(-d).AddHours(10))
        Next

        Dim r = GetJson($"stockSugerido/calcular/{codigo}/{Tk()}").ToString()
        ' The answer is OK: followed by the new folio: the code, SS, the two-digit year and 001.
        Assert.Equal($"OK:{codigo}-SS{Date.Today:yy}001", r)
        ' The computed product row is read back as one string of three fields.
        Assert.Equal("100/7/+1", Sql("alratecpos", "SELECT CONCAT(PorcentajeRojo, '/', SugerenciaNivelVerde, '/', SugerenciaAjuste) FROM StockSugeridoProducto WHERE CodigoProducto = @c"))
    End Sub

    <Fact>
    Public Sub SoporteRegistraErroresYDispositivosYListaAvisos()
        ' A notice created under the code must appear in the list.
        Sql("alratecpos", "INSERT INTO Aviso (IdAviso, Texto, IdStatus) VALUES (@c, 'Cierre de caja a las 22:00', 'A')")
        Assert.Contains(JArray.Parse(http.GetStringAsync($"{Api}aviso/getAllAvisos/{Tk()}").Result), Function(a) a("Id").ToString() = codigo)

        ' The error carries the user and the device; their branch and app version must land in the
        ' Error row.
        Dim err = PostJson("error/save", New JObject From {{"URL", "caja/getProducto"}, {"Mensaje", "Sin red"},
            {"Usuario", New JObject From {{"Usuario", codigo}, {"IdSucursal", "001"}}}, {"DeviceInfo", New JObject From {{"AppVersion", "1.1.6"}, {"DeviceUUID", codigo}}}})
        Assert.Equal("001/1.1.6", Sql("alratecpos", $"SELECT CONCAT(IdSucursal, '/', AppVersion) FROM `Error` WHERE IdError = {err("IdError")} AND Usuario = @c"))

        ' A new device gets the next number, and keeps it.
        Dim numero = GetJson($"soporte/device/{codigo}")("Texto").ToString()
        ' Asking twice for the same UUID must return the same number, and that number must also be
        ' stored in Dispositivo.
        Assert.Equal(numero, GetJson($"soporte/device/{codigo}")("Texto").ToString())
        Assert.Equal(numero, Sql("alratecpos", "SELECT NumeroDispositivo FROM Dispositivo WHERE UUID = @c").ToString())

        ' The user agent sent ends with an Edg token, and the server must name the browser from
        ' it. The header stays on the shared client after this line.
        http.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Windows NT 10.0) AppleWebKit/537.36 Chrome/120.0 Safari/537.36 Edg/120.0")
        Assert.Equal("Edge", GetJson("soporte/getAllServerInfo")("BrowserName").ToString())
        ' The token from the base class must still be reported valid.
        Assert.True(GetJson($"soporte/validateToken/{Tk()}")("Valido").Value(Of Boolean))
    End Sub

End Class
