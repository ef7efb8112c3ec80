Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Sync between a branch and the central server over HTTP (sync/*): the pulls a branch makes and
''' the pushes it sends with the ids it assigned, on the central instance (ALRATEC_API). The test's
''' code names the branch and every row it sends.
''' </summary>
Public Class SyncTests
    Inherits ApiTest

    ''' <summary>
    ''' Timestamp in yyyyMMddHHmmss form, sent both in the routes and in the *Txt fields of the
    ''' payloads. The Venta and Cliente assertions below expect it back as the matching datetime
    ''' text, so this value and those expected strings must change together.
    ''' </summary>
    Private Const Fecha As String = "20240102090000"

    ''' <summary>
    ''' Inserts one central branch whose key is the test's code followed by sufijo. fechaCreacion
    ''' goes into the SQL as raw text, so callers pass an SQL expression such as NOW() or a quoted
    ''' literal. Limpiar deletes every branch whose key starts with the code, which covers the
    ''' suffixed ones too.
    ''' </summary>
    Private Sub CrearSucursal(Optional sufijo As String = "", Optional fechaCreacion As String = "NOW()")
        Sql("alratecpos", $"INSERT INTO Sucursal (IdSucursal, Nombre, IdStatus, IdTipoSucursal, Ticket, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                            VALUES (CONCAT(@c, '{sufijo}'), 'SUCURSAL SYNC', 'A', 'FRA', 0, 0, 0, 0, 0, 0, 0, 0, {fechaCreacion})")
    End Sub

    ''' <summary>
    ''' Reads the catalogs, then the branch list with a cut-off that lies after the second branch's
    ''' creation date. That cut-off is what lets the test show the date filter at work.
    ''' </summary>
    <Fact>
    Public Sub BranchPullsCatalogsAndTheBranchesChangedSinceItsLastSync()
        ' A shift may have no order (TipoTurno.Orden is nullable); the branch's model takes 0.
        Sql("alratecpos", "INSERT INTO TipoTurno (IdTipoTurno, Nombre, Orden) VALUES (@c, 'TURNO SYNC', NULL)")
        CrearSucursal()
        ' Branch "code V" is created before the cut-off sent below, so it must be left out while
        ' the one created with NOW() comes back.
        CrearSucursal("V", "'2020-05-01'")
        Sql("alratecpos", "INSERT INTO SucursalCaja (IdSucursal, Nombre, IdStatus) VALUES (@c, 'CAJA SYNC', 'A')")

        ' The route's path segments are branch code, last-sync timestamp and token, in that order.
        Dim catalogos = GetJson($"sync/getAllCatalogos/{codigo}/{Fecha}/{Token()}")
        Dim turno = catalogos("AllTipoTurno").Single(Function(t) t("IdTipoTurno").ToString() = codigo)
        Assert.Equal("TURNO SYNC", turno("Nombre").ToString())
        Assert.Equal(0, CInt(turno("Orden")))

        ' Only the branches created or edited since the date sent come back, with their tills.
        Dim sucursales = GetJson($"sync/getAllSucursales/{codigo}/20210101000000/{Token()}")
        ' Only the ids are collected, so the two checks below depend on the date filter alone and
        ' not on what else each branch row carries.
        Dim ids = sucursales("AllSucursal").Select(Function(s) s("IdSucursal").ToString()).ToList()
        Assert.Contains(codigo, ids)
        Assert.DoesNotContain(codigo & "V", ids)
        ' Single() requires the response to hold exactly one till, the one inserted for the
        ' returned branch.
        Assert.Equal("CAJA SYNC", sucursales("AllSucursalCaja").Single()("Nombre").ToString())
    End Sub

    <Fact>
    Public Sub SalesAndTheirInvoiceArriveOnceWithTheIdsTheBranchGaveThem()
        CrearSucursal()
        Dim ventas = JObject.Parse($"{{
            'AllCajaApertura': [{{'IdCajaApertura': 901, 'FechaTxt': '{Fecha}', 'IdTipoTurno': 'MAT', 'Cajero': 'cajero', 'Monto': 500, 'IdSucursal': '{codigo}', 'IdSucursalCaja': 1, 'IdStatus': 'A', 'FechaCreacionTxt': '{Fecha}'}}],
            'AllVenta': [{{'IdVenta': 7001, 'FechaTxt': '{Fecha}', 'IdTipoVenta': 'MOS', 'IdSucursal': '{codigo}', 'IdCajaApertura': 901, 'IdSucursalCaja': 1, 'Cajero': 'cajero',
                'Ticket': '{codigo}-1', 'IdStatus': 'A', 'Partidas': 1, 'Cantidad': 2, 'SubtotalAntesDeImpuestos': 50, 'Total': 58, 'Cobrado': true, 'FechaCreacionTxt': '{Fecha}'}}],
            'AllVentaPago': [{{'IdVentaPago': 8001, 'IdVenta': 7001, 'IdTipoPago': 'EFE', 'Monto': 58, 'EfectivoRecibido': 100, 'Cambio': 42}}],
            'AllVentaProducto': [{{'IdVentaProducto': 9001, 'IdVenta': 7001, 'NumeroPartida': 1, 'IdProducto': 1, 'CodigoProducto': 'P1', 'Cantidad': 2, 'PrecioPublico': 29, 'Subtotal': 58}}]}}")

        ' Each of the two sends of the same payload must answer 202 with the JSON string "OK". The
        ' checks after the loop show that the repeat added no rows.
        For vez = 1 To 2
            Dim r = Post($"sync/updateVentas/{codigo}/{Token()}", ventas)
            Assert.Equal(HttpStatusCode.Accepted, r.StatusCode)
            Assert.Equal("""OK""", r.Content.ReadAsStringAsync().Result)
        Next

        ' The central numbers the rows itself and keeps the branch's ids in IdSync; the second
        ' send updates them instead of adding more.
        Assert.Equal("1/7001/58/2024-01-02 09:00:00/1", Sql("alratecpos", "SELECT CONCAT(COUNT(*), '/', MAX(IdSync), '/', MAX(Total), '/', MAX(Fecha), '/', MAX(Sync)) FROM Venta WHERE IdSucursal = @c"))
        ' One product line joined with one payment gives a count of 1. That count would grow if
        ' either were stored twice. IdSync 9001 and 8001 are the branch ids, and quantity 2 and
        ' amount 58 come from the payload.
        Assert.Equal("1/9001/2/8001/58", Sql("alratecpos", "SELECT CONCAT(COUNT(*), '/', MAX(p.IdSync), '/', MAX(p.Cantidad), '/', MAX(g.IdSync), '/', MAX(g.Monto))
                                                           FROM Venta v JOIN VentaProducto p ON p.IdVenta = v.IdVenta JOIN VentaPago g ON g.IdVenta = v.IdVenta WHERE v.IdSucursal = @c"))
        ' The opening is reached through the central sale's IdCajaApertura. Getting IdSync 901
        ' back shows that the sale was linked to the central copy of the branch's opening.
        Assert.Equal(901, CInt(Sql("alratecpos", "SELECT c.IdSync FROM Venta v JOIN CajaApertura c ON c.IdCajaApertura = v.IdCajaApertura WHERE v.IdSucursal = @c")))

        ' The sale's invoice, sent afterwards, is linked to the central's copy of the sale.
        Dim factura = JObject.Parse($"{{'AllFacturas': [{{'IdFactura': '{codigo}', 'FechaTxt': '{Fecha}', 'IdTipoFactura': 'CLI', 'IdSucursal': '{codigo}', 'IdStatus': 'A', 'Version': 4,
            'SubTotal': 50, 'Total': 58, 'FechaCreacionTxt': '{Fecha}'}}], 'AllVentas': [{{'IdFacturaVenta': '{codigo}', 'IdFactura': '{codigo}', 'IdVenta': 7001, 'Ticket': '{codigo}-1'}}]}}")
        ' The invoice line names the branch's sale 7001 and its ticket. The next check follows
        ' FacturaVenta to the central Venta and expects that branch id in IdSync.
        Assert.Equal("""OK""", Post($"sync/updateFacturas/{codigo}/{Token()}", factura).Content.ReadAsStringAsync().Result)
        Assert.Equal(7001, CInt(Sql("alratecpos", "SELECT v.IdSync FROM FacturaVenta f JOIN Venta v ON v.IdVenta = f.IdVenta WHERE f.IdFactura = @c")))
    End Sub

    <Fact>
    Public Sub InvoiceWaitingForItsSaleDoesNotHoldBackTheOthers()
        CrearSucursal()
        ' Seeds a central sale that is already synced, with IdSync 7001 and ticket code-1. The
        ' second invoice in the batch can link to it, while the first names sale 7002, which does
        ' not exist.
        Sql("alratecpos", "INSERT INTO Venta (IdSync, Fecha, IdSucursal, Ticket, IdStatus, Partidas, Cantidad, DescuentoMonto, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Total, Facturado, Cobrado, Uber, Rappi, Didi, Vale, FechaCreacion)
                               VALUES (7001, NOW(), @c, CONCAT(@c, '-1'), 'A', 1, 2, 0, 0, 0, 8, 16, 50, 58, 1, 1, 0, 0, 0, 0, NOW())")
        ' The first invoice names ticket -2, which the branch has not sent yet.
        Dim facturas = JObject.Parse($"{{'AllFacturas': [
            {{'IdFactura': '{codigo}P', 'FechaTxt': '{Fecha}', 'IdTipoFactura': 'CLI', 'IdSucursal': '{codigo}', 'IdStatus': 'A', 'Version': 4, 'FechaCreacionTxt': '{Fecha}'}},
            {{'IdFactura': '{codigo}', 'FechaTxt': '{Fecha}', 'IdTipoFactura': 'CLI', 'IdSucursal': '{codigo}', 'IdStatus': 'A', 'Version': 4, 'FechaCreacionTxt': '{Fecha}'}}],
            'AllVentas': [{{'IdFacturaVenta': '{codigo}P', 'IdFactura': '{codigo}P', 'IdVenta': 7002, 'Ticket': '{codigo}-2'}},
                          {{'IdFacturaVenta': '{codigo}', 'IdFactura': '{codigo}', 'IdVenta': 7001, 'Ticket': '{codigo}-1'}}]}}")

        ' The batch answers something other than "OK" because one invoice cannot be linked. The
        ' checks below show that the other invoice was still saved, so one failure does not undo
        ' the rest.
        Assert.NotEqual("""OK""", Post($"sync/updateFacturas/{codigo}/{Token()}", facturas).Content.ReadAsStringAsync().Result)
        ' The second invoice is stored and linked; the first waits for its sale.
        Assert.Equal(7001, CInt(Sql("alratecpos", "SELECT v.IdSync FROM FacturaVenta f JOIN Venta v ON v.IdVenta = f.IdVenta WHERE f.IdFactura = @c")))
        ' COUNT comes back as a 64-bit value, hence 0L. Zero means the invoice whose sale is
        ' missing was not stored at all.
        Assert.Equal(0L, Sql("alratecpos", "SELECT COUNT(*) FROM Factura WHERE IdFactura = CONCAT(@c, 'P')"))
    End Sub

    <Fact>
    Public Sub TransferSentByOneBranchIsPulledOnceByTheOther()
        CrearSucursal()
        ' The origin is the test's branch and the destination is the code plus D. The pull below
        ' asks for that destination code.
        Dim traspaso = JObject.Parse($"{{
            'AllTraspasoSucursal': [{{'IdTraspasoSucursal': '{codigo}', 'Folio': 'TS-1', 'FechaTraspasoTxt': '{Fecha}', 'IdSucursalOrigen': '{codigo}', 'IdSucursalDestino': '{codigo}D',
                'IdStatus': 'ENV', 'FechaCreacionTxt': '{Fecha}', 'UsuarioCreacion': 'origen'}}],
            'AllTraspasoSucursalProducto': [{{'IdTraspasoSucursalProducto': '{codigo}-1', 'IdTraspasoSucursal': '{codigo}', 'IdProducto': 1, 'CodigoProducto': 'P1', 'CantidadTraspaso': 6}}]}}")
        ' The push has to succeed before the destination's pull can see the transfer.
        Assert.Equal("""OK""", Post($"sync/updateTraspasosSucursal/{codigo}/{Token()}", traspaso).Content.ReadAsStringAsync().Result)

        ' The destination gets the transfer not yet synced (Sync still empty) with its lines.
        Dim recibido = GetJson($"sync/getAllTraspasosSucursal/{codigo}D/{Fecha}/{Token()}")
        Dim t = recibido("AllTraspasoSucursal").Single(Function(x) x("IdTraspasoSucursal").ToString() = codigo)
        Assert.Equal("TS-1", t("Folio").ToString())
        Assert.Equal(codigo, t("IdSucursalOrigen").ToString())
        Dim linea = recibido("AllTraspasoSucursalProducto").Single(Function(x) x("IdTraspasoSucursal").ToString() = codigo)
        Assert.Equal(codigo & "-1", linea("IdTraspasoSucursalProducto").ToString())
        Assert.Equal(6, CInt(linea("CantidadTraspaso")))

        ' Pulled once, the sent transfer is marked synced and is not sent to the branch again.
        recibido = GetJson($"sync/getAllTraspasosSucursal/{codigo}D/{Fecha}/{Token()}")
        ' The second pull uses the same timestamp as the first. Its omission of the transfer
        ' therefore comes from the synced mark set by the first pull, not from the date.
        Assert.DoesNotContain(codigo, recibido("AllTraspasoSucursal").Select(Function(x) x("IdTraspasoSucursal").ToString()))
    End Sub

    <Fact>
    Public Sub NewCustomerIsStoredAndHandedToSap()
        CrearSucursal()
        ' The creation date goes as text in FechaCreacionTxt. The assertion below expects it
        ' stored as a datetime, with Sync set to 1.
        Dim clientes = JObject.Parse($"{{'AllCliente': [{{'IdCliente': '{codigo}', 'RazonSocial': 'CLIENTE SYNC', 'RFC': 'XAXX010101000', 'Email': 'cliente@tienda.example',
            'IdStatus': 'A', 'FechaCreacionTxt': '{Fecha}', 'UsuarioCreacion': 'sucursal'}}]}}")

        Assert.Equal("""OK""", Post($"sync/updateClientes/{codigo}/{Token()}", clientes).Content.ReadAsStringAsync().Result)

        ' The SAP stand-in writes the business partner's code back into the customer row.
        Assert.Equal($"CLIENTE SYNC/XAXX010101000/2024-01-02 09:00:00/1/C{codigo}",
                     Sql("alratecpos", "SELECT CONCAT(RazonSocial, '/', RFC, '/', FechaCreacion, '/', Sync, '/', IdClienteSAP) FROM Cliente WHERE IdCliente = @c"))
        ' The log row is found by the prefix "Sucursal: " plus the code plus a space, the same
        ' pattern Limpiar deletes by.
        Assert.Equal("SYNC: CLIENTES", Sql("alratecpos", "SELECT Detalle FROM Log WHERE Item1 LIKE CONCAT('Sucursal: ', @c, ' %')"))
    End Sub

    <Fact>
    Public Sub TokenOfAnotherDayOrAnotherAddressIsRefused()
        ' Tokens are stamped with UTC minus six hours. Going back one day yields a token of
        ' another day while keeping the loopback address.
        Dim mexico = DateTime.UtcNow.AddHours(-6)
        ' The clear text is timestamp, 1, code and address joined by hyphens. The two tokens
        ' differ only in the day or only in the address, so each request exercises one check.
        Dim ayer = Cifrar($"{mexico.AddDays(-1):yyyyMMddHHmmss}-1-{codigo}-127.0.0.1")
        Dim otraIP = Cifrar($"{mexico:yyyyMMddHHmmss}-1-{codigo}-10.1.2.3")

        ' GetAsync is called directly so the response's status can be read.
        Dim r = http.GetAsync($"{Api}sync/getAllCatalogos/{codigo}/{Fecha}/{ayer}").Result
        Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
        ' The body carries a single minimal customer. The count of 0 checked below shows the
        ' refused token stopped the route before any row was written.
        r = Post($"sync/updateClientes/{codigo}/{otraIP}", New JObject From {{"AllCliente", New JArray(New JObject From {{"IdCliente", codigo}, {"FechaCreacionTxt", Fecha}})}})
        Assert.Equal(HttpStatusCode.Unauthorized, r.StatusCode)
        Assert.Equal("El token es inválido", JObject.Parse(r.Content.ReadAsStringAsync().Result)("Mensaje").ToString())
        Assert.Equal(0L, Sql("alratecpos", "SELECT COUNT(*) FROM Cliente WHERE IdCliente = @c"))
    End Sub

    ''' <summary>A token as the Web API makes it (CreateToken), from its clear text.</summary>
    Private Shared Function Cifrar(texto As String) As String
        ' Encrypts the clear text, then replaces /, \ and * with {, - and , before URL-escaping
        ' the result. Changing these swaps would make every token built here differ from what the
        ' Web API accepts.
        Return Uri.EscapeDataString(SKIA.FuncionesComunes.v14.Crypto.Encrypt(texto).Replace("/", "{").Replace("\", "-").Replace("*", ","))
    End Function

    ''' <summary>
    ''' Deletes linked rows before the rows they point to: invoice links before invoices, and sale
    ''' lines and payments before sales. The LIKE patterns also catch the suffixed keys, such as
    ''' invoice code P and branches code V and code D.
    ''' </summary>
    Protected Overrides Sub Limpiar()
        Sql("alratecpos", "DELETE FROM FacturaVenta WHERE IdFactura LIKE CONCAT(@c, '%'); DELETE FROM Factura WHERE IdFactura LIKE CONCAT(@c, '%');
                           DELETE FROM VentaProducto WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c);
                           DELETE FROM VentaPago WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE IdSucursal = @c);
                           DELETE FROM Venta WHERE IdSucursal = @c; DELETE FROM CajaApertura WHERE IdSucursal = @c;
                           DELETE FROM TraspasoSucursalProducto WHERE IdTraspasoSucursal = @c; DELETE FROM TraspasoSucursal WHERE IdTraspasoSucursal = @c;
                           DELETE FROM Cliente WHERE IdCliente = @c; DELETE FROM TipoTurno WHERE IdTipoTurno = @c; DELETE FROM SucursalCaja WHERE IdSucursal = @c;
                           DELETE FROM LogSync WHERE IdSucursal LIKE CONCAT(@c, '%'); DELETE FROM Log WHERE Item1 LIKE CONCAT('Sucursal: ', @c, ' %');
                           DELETE FROM Sucursal WHERE IdSucursal LIKE CONCAT(@c, '%')")
        ' Removes the business partner written to the alratecsap database, whose CardCode is C
        ' plus the code as the customer test asserts.
        Sql("alratecsap", "DELETE FROM OCRD WHERE CardCode = CONCAT('C', @c)")
    End Sub
End Class
