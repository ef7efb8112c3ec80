Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports AlraTec.PoS.ClassLibrary
Imports OfficeOpenXml
Imports Xunit

''' <summary>
''' Over HTTP against the started Web API (ApiTest): report routes fill their ~/templates workbook
''' from rows the test commits (and deletes afterwards), and email/test reaches the SMTP sink
''' (stubs/SmtpSink), which stores the message under .run/mail.
''' </summary>
Public Class ReportEmailTests
    Inherits ApiTest

    ''' <summary>The repository's folder, two above this file's.</summary>
    Private Shared Function Raiz(<CallerFilePath> Optional archivo As String = "") As String
        ' CallerFilePath makes the compiler pass the path of the source file holding the call, so
        ' with no argument archivo is this file's path; GetDirectoryName gives its folder, the two
        ' ".." steps climb past tests/AlraTecPoS.Tests, and GetFullPath folds the dots into a
        ' plain absolute path.
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(archivo), "..", ".."))
    End Function

    ''' <summary>The log rows email/test leaves.</summary>
    Protected Overrides Sub Limpiar()
        ' All three filters together limit the delete to the log rows the test mail leaves: the
        ' detail prefix, Item3 equal to the subject "Prueba", and Item2 starting with the
        ' recipient address.
        Sql("alratecpos", "DELETE FROM Log WHERE Detalle LIKE 'ENVIO DE EMAIL%' AND Item3 = 'Prueba' AND Item2 LIKE 'cliente@correo.example%'")
    End Sub

    <Fact>
    Public Sub VentasPorSucursalSumsTheSalesOfTheDay()
        ' The one code serves as branch id, user name and the user's branch list, so the report
        ' requested for this user covers the test branch.
        Dim id = codigo
        ' The route's start and end segments, 20310317/20310317, are this day, so all three sales,
        ' at 10, 12 and 13 hours, fall inside the range.
        Dim dia As New Date(2031, 3, 17)
        Dim usuario As New Usuario With {.Usuario1 = id, .Nombre = "Reportes", .IdStatus = "A", .Sucursales = id}
        ' Worked totals for the branch row: only the two "A" sales count, giving Cantidad 3+2 = 5,
        ' two clients, total 116+58 = 174, average ticket 174/2 = 87, before taxes 150, discount
        ' 10 shown as -10, subtotal with discount 150+10 = 160 and IVA 16+8 = 24; the 900 of the
        ' "CAN" sale must not appear.
        Dim ventas = {
            New Venta With {.Fecha = dia.AddHours(10), .IdSucursal = id, .Ticket = "1", .IdStatus = "A", .Cantidad = 3,
                .SubtotalAntesDeImpuestos = 100, .DescuentoMonto = 10, .IVAMonto = 16, .Total = 116, .FechaCreacion = Now},
            New Venta With {.Fecha = dia.AddHours(12), .IdSucursal = id, .Ticket = "2", .IdStatus = "A", .Cantidad = 2,
                .SubtotalAntesDeImpuestos = 50, .IVAMonto = 8, .Total = 58, .FechaCreacion = Now},
            New Venta With {.Fecha = dia.AddHours(13), .IdSucursal = id, .Ticket = "3", .IdStatus = "CAN", .Cantidad = 9,
                .SubtotalAntesDeImpuestos = 900, .Total = 900, .FechaCreacion = Now}}
        ' The rows are committed with SaveChanges before the HTTP call, because the report is
        ' built by the Web API on its own side and only sees stored rows.
        Using db As New AlraTecPoSEntities
            db.Sucursal.Add(New Sucursal With {.IdSucursal = id, .IdAlmacen = id & "A", .Nombre = "Prueba Reportes", .IdStatus = "A", .FechaCreacion = Now})
            db.Usuario.Add(usuario)
            db.Venta.AddRange(ventas)
            db.SaveChanges()
            ' Finally removes the committed rows even when an assertion fails; the sales and the
            ' user are removed as the same tracked instances, while the branch, added as an
            ' unnamed object, is looked up by key.
            Try
                ' Report 002 is asked for usuario.IdUsuario as it stands after SaveChanges, with
                ' the same day as both start and end.
                Using xlsx = Libro($"reportes/ventas/002/{usuario.IdUsuario}/20310317/20310317")
                    Dim ws = xlsx.Workbook.Worksheets(1)
                    ' Branch rows from row 9, ordered by IdAlmacen; totals two rows below the last one.
                    Dim r = 9
                    ' Walks column 2 down to the test branch's "IdAlmacen - Nombre" label; the
                    ' NotNull check turns a missing branch row into a failure at the first empty
                    ' cell instead of an endless loop.
                    Do Until CStr(ws.Cells(r, 2).Value) = id & "A - Prueba Reportes"
                        Assert.NotNull(ws.Cells(r, 2).Value)
                        r += 1
                    Loop
                    ' Cantidad, clients, average ticket, subtotal with discount, discount, before taxes, IVA, total.
                    Assert.Equal({5.0, 2, 87, 160, -10, 150, 24, 174},
                                 {3, 7, 8, 9, 10, 11, 13, 14}.Select(Function(c) CDbl(ws.Cells(r, c).Value)))
                    ' plantilla starts below the branch row and moves past any further branch rows
                    ' until column 2 is empty, leaving it at the first row after the branch list.
                    Dim plantilla = r + 1
                    Do While ws.Cells(plantilla, 2).Value IsNot Nothing
                        plantilla += 1
                    Loop
                    ' Range(9, plantilla - 9) yields exactly rows 9 to plantilla - 1, so the
                    ' totals row, two rows below the first empty one, must hold the sum of every
                    ' branch's column 14, compared to 6 decimals; with only the test branch at row
                    ' 9, plantilla is 10 and row 12 must read 174.
                    Assert.Equal(Enumerable.Range(9, plantilla - 9).Sum(Function(k) CDbl(ws.Cells(k, 14).Value)), CDbl(ws.Cells(plantilla + 2, 14).Value), 6)
                End Using
            Finally
                ' The sales and the user go before the branch they point to.
                db.Venta.RemoveRange(ventas)
                db.Usuario.Remove(usuario)
                db.Sucursal.Remove(db.Sucursal.Find(id))
                db.SaveChanges()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub VentasPorProductoSumsEachProductShortestCodeFirst()
        Dim id = codigo
        Dim dia As New Date(2031, 3, 18)
        ' Codes end in "10" and "9" so that the expected order, Bolillo before Concha, checks
        ' shortest code first; plain text order would put "…10" ahead of "…9".
        Dim concha As New Producto With {.CodigoProducto = id & "10", .Nombre = "Concha", .IdStatus = "A", .PesoEnKilos = 0.25, .FechaCreacion = Now}
        Dim bolillo As New Producto With {.CodigoProducto = id & "9", .Nombre = "Bolillo", .IdStatus = "A", .PesoEnKilos = 0.1, .FechaCreacion = Now}
        ' Three sales with tickets "0", "1", "2" taken from the index, at 10, 11 and 12 hours; the
        ' third is cancelled.
        Dim ventas = {"A", "A", "CAN"}.Select(Function(s, i) New Venta With {.Fecha = dia.AddHours(10 + i), .IdSucursal = id, .Ticket = CStr(i), .IdStatus = s, .FechaCreacion = Now}).ToArray()
        ' Each tuple is (sale index, product, quantity), with 10 before taxes and 11.6 subtotal
        ' per unit; Bolillo sums 2+3 = 5 units, 0.5 kg, 50 and 58, Concha sums 4 units, 1 kg, 40
        ' and 46.4, and Concha's 9 on the cancelled sale are left out.
        Dim lineas = {(0, bolillo, 2), (0, concha, 4), (1, bolillo, 3), (2, concha, 9)}.Select(Function(l) New VentaProducto With {
            .Venta = ventas(l.Item1), .Producto = l.Item2, .CodigoProducto = l.Item2.CodigoProducto, .Cantidad = l.Item3,
            .SubtotalAntesDeImpuestos = 10 * l.Item3, .Subtotal = 11.6 * l.Item3}).ToArray()
        Using db As New AlraTecPoSEntities
            db.Sucursal.Add(New Sucursal With {.IdSucursal = id, .IdAlmacen = id & "A", .Nombre = "Prueba Reportes", .IdStatus = "A", .FechaCreacion = Now})
            ' Only the lines are added; Entity Framework also inserts the sales and products they
            ' reference through their navigation properties, all in this one SaveChanges.
            db.VentaProducto.AddRange(lineas)
            db.SaveChanges()
            Try
                Using xlsx = Libro($"reportes/ventas/005/{id}/20310318/20310318/0")
                    ' One row per product from row 9, shorter codes first; the cancelled sale is left out.
                    ' Product, quantity, kilos, before taxes, subtotal.
                    Dim ws = xlsx.Workbook.Worksheets(1)
                    Assert.Equal({id & "9 - Bolillo", id & "10 - Concha"}, {9, 10}.Select(Function(r) CStr(ws.Cells(r, 2).Value)))
                    ' Rounding to 6 decimals absorbs floating-point error in sums such as 11.6 × 2
                    ' + 11.6 × 3.
                    Assert.Equal({5.0, 0.5, 50, 58}, {3, 4, 5, 6}.Select(Function(c) Math.Round(CDbl(ws.Cells(9, c).Value), 6)))
                    Assert.Equal({4.0, 1, 40, 46.4}, {3, 4, 5, 6}.Select(Function(c) Math.Round(CDbl(ws.Cells(10, c).Value), 6)))
                End Using
            Finally
                ' Children are removed before their parents: lines, then sales and products, then
                ' the branch.
                db.VentaProducto.RemoveRange(lineas)
                db.Venta.RemoveRange(ventas)
                db.Producto.RemoveRange({concha, bolillo})
                db.Sucursal.Remove(db.Sucursal.Find(id))
                db.SaveChanges()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ProductCatalogCountsTheProductsOfACategory()
        Dim id = codigo
        ' Codes are id followed by 0, 1, 2 and weights are 0.25 × (i + 1), so Concha 0.25, Bolillo
        ' 0.5 and Dona 0.75; sorted by name this gives the 0.5, 0.25, 0.75 checked on sheet 1.
        Dim productos = {"Concha", "Bolillo", "Dona"}.Select(Function(n, i) New Producto With {
            .CodigoProducto = id & i, .Nombre = n, .IdCategoria = id, .IdStatus = "A", .PesoEnKilos = 0.25 * (i + 1), .FechaCreacion = Now}).ToArray()
        Using db As New AlraTecPoSEntities
            db.Categoria.Add(New Categoria With {.IdCategoria = id, .Nombre = "Pan " & id, .Orden = 1, .FechaCreacion = Now})
            db.Producto.AddRange(productos)
            db.SaveChanges()
            Try
                ' The route receives id, the category of all three products.
                Using xlsx = Libro($"reportes/productos/001/{id}/A/1")
                    ' Sheet 1: one row per product from row 8, sorted by name, with its weight.
                    Dim ws = xlsx.Workbook.Worksheets(1)
                    Assert.Equal({"Bolillo", "Concha", "Dona"}, {8, 9, 10}.Select(Function(r) CStr(ws.Cells(r, 4).Value)))
                    Assert.Equal({0.5, 0.25, 0.75}, {8, 9, 10}.Select(Function(r) CDbl(ws.Cells(r, 5).Value)))
                    ' Sheet 2: one row per category from row 9 with its product count.
                    ws = xlsx.Workbook.Worksheets(2)
                    Assert.Equal("Pan " & id, ws.Cells(9, 2).Value)
                    ' The count is 3 because all three products were added under this category.
                    Assert.Equal(3.0, CDbl(ws.Cells(9, 3).Value))
                End Using
            Finally
                ' The products go before the category they point to.
                db.Producto.RemoveRange(productos)
                db.Categoria.Remove(db.Categoria.Find(id))
                db.SaveChanges()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TestMailReachesTheSinkWithItsAttachments()
        ' The files email/test attaches ship with the Web API in ~/cfdi.
        Dim cfdi = Path.Combine(Raiz(), "AlraTecPoSWebAPI", "src", "cfdi", "cfdi.ART-F210008.20210302.203543")
        Dim buzon = Path.Combine(Raiz(), ".run", "mail")
        ' The names already in the mail folder are noted first; before any mail the folder may not
        ' exist, so an empty list stands in for it.
        Dim antes = If(Directory.Exists(buzon), Directory.GetFiles(buzon, "*.eml"), Array.Empty(Of String)())

        ' The route must answer with the text "true".
        Assert.Equal("true", http.GetStringAsync(Api & "email/test/prueba").Result)

        ' Exactly one .eml must be new since the snapshot, and it must already be written when the
        ' HTTP call returns, as nothing waits for it; none or several make Single throw.
        Dim nuevo = File.ReadAllText(Directory.GetFiles(buzon, "*.eml").Except(antes).Single())
        Assert.Contains("cliente@correo.example", nuevo)
        Assert.Contains("Subject: Prueba", nuevo)
        ' The decoded XML attachment must equal the shipped file's text exactly.
        Assert.Equal(File.ReadAllText(cfdi & ".xml"), Adjunto(nuevo, "cfdi.ART-F210008.20210302.203543.xml"))
        ' The PDF is checked only by its header, because decoding binary as UTF-8 keeps the ASCII
        ' header but not the bytes after it.
        Assert.StartsWith("%PDF-1.4", Adjunto(nuevo, "cfdi.ART-F210008.20210302.203543.pdf"))
    End Sub

    ''' <summary>The decoded text of the base64 MIME part of the message named nombre, or Nothing.</summary>
    Private Shared Function Adjunto(mensaje As String, nombre As String) As String
        ' Locates the part header naming the file, ignoring case.
        Dim i = mensaje.IndexOf("filename=" & nombre, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return Nothing
        ' The base64 body begins after the first blank line following that header; + 4 skips the
        ' CR LF CR LF.
        Dim inicio = mensaje.IndexOf(vbCrLf & vbCrLf, i) + 4
        ' The body ends where a line break is followed by "--", the start of the next boundary
        ' line.
        Dim fin = mensaje.IndexOf(vbCrLf & "--", inicio)
        ' Base64 in MIME is wrapped into lines, so the line breaks are removed before decoding.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(mensaje.Substring(inicio, fin - inicio).Replace(vbCrLf, "")))
    End Function

End Class
