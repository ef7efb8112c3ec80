Imports System.Net.Http
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' The SAP hand-off over HTTP: the central Web API (127.0.0.1:8080, SAPEnabled) and the SAP
''' stand-in (stubs/SapServer, 8091) that scripts/start.sh starts. Each test puts its rows, under a
''' fresh code used as branch, warehouse, item, ticket and invoice id, in the PoS database
''' (alratecpos) and the SAP one (alratecsap), and removes them afterwards.
''' </summary>
Public Class SapTests
    Inherits ApiTest

    <Fact>
    Public Sub WarehouseStockComesFromSap()
        ' The code serves as both ItemCode and WhsCode; the fractional 12.7 on hand checks how the
        ' route turns stock into a whole number.
        Sql("alratecsap", "INSERT INTO OITM (ItemCode, ItemName) VALUES (@c, 'PAN DE PRUEBA');
                           INSERT INTO OITW (ItemCode, WhsCode, OnHand, MaxStock) VALUES (@c, @c, 12.7, 30)")

        ' Single requires exactly one row for the code, the one just inserted.
        Dim fila = JArray.Parse(http.GetStringAsync($"{Api}sync/getAllExistenciasSAP/{codigo}/{Token()}").Result).Single()

        Assert.Equal(codigo, fila("CodigoProducto").ToString())
        Assert.Equal("PAN DE PRUEBA", fila("Nombre").ToString())
        ' SQL Server's cast to int drops the fraction.
        Assert.Equal(12, CInt(fila("Cantidad")))
        ' MaxStock comes back under the name Max.
        Assert.Equal(30, CInt(fila("Max")))
    End Sub

    <Fact>
    Public Sub CustomerInvoiceOfTodayIsPostedToSapOnce()
        ' The cross join with SELECT 1 n UNION SELECT 2 gives two VentaProducto rows, numbered 1
        ' and 2 with quantities 1 and 2, for the one sale; the CLI invoice uses the code as id and
        ' is tied to that sale through FacturaVenta.
        Sql("alratecpos", "INSERT INTO Sucursal (IdSucursal, IdAlmacen, Nombre, IdStatus, IdTipoSucursal, Ticket, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                               VALUES (@c, @c, 'SUCURSAL SAP', 'A', 'PLS', 0, 0, 0, 0, 0, 0, 0, 0, NOW());
                           INSERT INTO Venta (Fecha, IdSucursal, Ticket, IdStatus, Partidas, Cantidad, DescuentoMonto, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Total, Facturado, Cobrado, Uber, Rappi, Didi, Vale, FechaCreacion)
                               VALUES (NOW(), @c, @c, 'A', 2, 3, 0, 0, 0, 16, 16, 100, 116, 1, 1, 0, 0, 0, 0, NOW());
                           INSERT INTO VentaProducto (IdVenta, NumeroPartida, IdProducto, CodigoProducto, Cantidad, IdListaPrecio, PrecioLista, PrecioPublico, DescuentoMontoUnitario, DescuentoMontoTotal, DescuentoPorcentaje, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Subtotal)
                               SELECT IdVenta, n, 1, @c, n, 1, 20, 23.2, 0, 0, 0, 0, 0, 0, 0, 0, 0 FROM Venta, (SELECT 1 n UNION SELECT 2) l WHERE Ticket = @c;
                           INSERT INTO Factura (IdFactura, IdTipoFactura, Fecha, IdSucursal, IdStatus, Version, SubTotal, Descuento, Total, FechaCreacion)
                               VALUES (@c, 'CLI', NOW(), @c, 'A', 4, 100, 0, 116, NOW());
                           INSERT INTO FacturaVenta (IdFacturaVenta, IdFactura, IdVenta, Ticket) SELECT @c, @c, IdVenta, Ticket FROM Venta WHERE Ticket = @c")
        ' Me. is needed because the local token shares the method's name, and VB names ignore
        ' case.
        Dim token = Me.Token()

        ' The same request is sent twice to check that a repeat does not post the invoice again;
        ' the body is the code as a JSON string.
        For vez = 1 To 2
            Dim r = http.PostAsync($"{Api}sync/sap/invPayStTr/{codigo}/{token}", New StringContent($"""{codigo}""", Encoding.UTF8, "application/json")).Result
            ' Each run must answer 202 Accepted with the body "true".
            Assert.Equal(HttpStatusCode.Accepted, r.StatusCode)
            Assert.Equal("true", r.Content.ReadAsStringAsync().Result)
        Next

        ' One invoice with the sale's two lines and one payment, though the route ran twice: the
        ' second run skips the invoice because the stand-in wrote their numbers into the PoS rows.
        Assert.Equal(1L, Sql("alratecsap", "SELECT COUNT(*) FROM OINV WHERE NumAtCard = @c"))
        ' INV1 lines are tied to their invoice through DocEntry, so this counts the two lines of
        ' the sale.
        Assert.Equal(2L, Sql("alratecsap", "SELECT COUNT(*) FROM INV1 JOIN OINV ON OINV.DocEntry = INV1.DocEntry WHERE NumAtCard = @c"))
        ' The payment must carry the sale's total, 100 + 16 IVA = 116.
        Assert.Equal(116D, CDec(Sql("alratecsap", "SELECT DocTotal FROM ORCT WHERE NumAtCard = @c")))
        ' The pair "invoice DocEntry/payment DocEntry" read from SAP must match both the DocNum
        ' pair stored on Factura and the DocEntry pair stored on Venta.
        Dim factura = Sql("alratecsap", "SELECT CONCAT(i.DocEntry, '/', p.DocEntry) FROM OINV i, ORCT p WHERE i.NumAtCard = @c AND p.NumAtCard = @c")
        Assert.Equal(factura, Sql("alratecpos", "SELECT CONCAT(SAPInvoiceDocNum, '/', SAPIncomingPaymentDocNum) FROM Factura WHERE IdFactura = @c"))
        Assert.Equal(factura, Sql("alratecpos", "SELECT CONCAT(SAPInvoiceDocEntry, '/', SAPIncomingPaymentDocEntry) FROM Venta WHERE Ticket = @c"))
    End Sub

    <Fact>
    Public Sub SaleStoredWithoutItsDeliveryNoteIsHandedToSapWhenSentAgain()
        ' The central already holds the branch's sale 7001, stored while SAP did not take its delivery note.
        Sql("alratecpos", "INSERT INTO Sucursal (IdSucursal, IdAlmacen, Nombre, IdStatus, IdTipoSucursal, Ticket, TraspasoSucursal, Baja, Factura, Cliente, Alta, Pedido, StockSugerido, FechaCreacion)
                               VALUES (@c, @c, 'SUCURSAL SAP', 'A', 'PLS', 0, 0, 0, 0, 0, 0, 0, 0, NOW());
                           INSERT INTO Venta (IdSync, Fecha, IdSucursal, Ticket, IdStatus, Partidas, Cantidad, DescuentoMonto, IEPSMonto, IEPSPorcentaje, IVAMonto, IVAPorcentaje, SubtotalAntesDeImpuestos, Total, Facturado, Cobrado, Uber, Rappi, Didi, Vale, FechaCreacion)
                               VALUES (7001, NOW(), @c, @c, 'A', 1, 1, 0, 0, 0, 8, 16, 50, 58, 0, 1, 0, 0, 0, 0, NOW())")
        ' Json.NET accepts the single quotes; the doubled braces escape the interpolation, and
        ' IdVenta 7001 matches the IdSync of the row already stored.
        Dim ventas = JObject.Parse($"{{'AllVenta': [{{'IdVenta': 7001, 'FechaTxt': '20240102090000', 'IdSucursal': '{codigo}', 'Ticket': '{codigo}', 'IdStatus': 'A',
            'Partidas': 1, 'Cantidad': 1, 'SubtotalAntesDeImpuestos': 50, 'Total': 58, 'Cobrado': true, 'FechaCreacionTxt': '20240102090000'}}]}}")

        ' The route must answer with the JSON string "OK".
        Dim r = http.PostAsync($"{Api}sync/updateVentas/{codigo}/{Token()}", New StringContent(ventas.ToString(), Encoding.UTF8, "application/json")).Result
        Assert.Equal("""OK""", r.Content.ReadAsStringAsync().Result)
        ' The resend must have created a delivery note carrying the code in NumAtCard.
        Dim nota = Sql("alratecsap", "SELECT DocEntry FROM ODLN WHERE NumAtCard = @c")
        Assert.NotNull(nota)
        ' Both values are compared as text, since the two databases may return different numeric
        ' types.
        Assert.Equal(nota.ToString(), Sql("alratecpos", "SELECT SAPDeliveryNoteDocEntry FROM Venta WHERE Ticket = @c").ToString())
    End Sub

    ''' <summary>
    ''' In each database rows are deleted before the rows they point to, and the log rows are
    ''' matched by the "Sucursal: code " prefix.
    ''' </summary>
    Protected Overrides Sub Limpiar()
        Sql("alratecpos", "DELETE FROM VentaProducto WHERE IdVenta IN (SELECT IdVenta FROM Venta WHERE Ticket = @c);
                           DELETE FROM Venta WHERE Ticket = @c; DELETE FROM FacturaVenta WHERE IdFactura = @c; DELETE FROM Factura WHERE IdFactura = @c;
                           DELETE FROM LogSync WHERE IdSucursal = @c; DELETE FROM Log WHERE Item1 LIKE CONCAT('Sucursal: ', @c, ' %');
                           DELETE FROM Sucursal WHERE IdSucursal = @c")
        Sql("alratecsap", "DELETE FROM INV1 WHERE DocEntry IN (SELECT DocEntry FROM OINV WHERE NumAtCard = @c); DELETE FROM OINV WHERE NumAtCard = @c;
                           DELETE FROM ORCT WHERE NumAtCard = @c; DELETE FROM DLN1 WHERE DocEntry IN (SELECT DocEntry FROM ODLN WHERE NumAtCard = @c);
                           DELETE FROM ODLN WHERE NumAtCard = @c; DELETE FROM OITW WHERE ItemCode = @c; DELETE FROM OITM WHERE ItemCode = @c")
    End Sub

End Class
