' Prints a branch's daily consolidated cash-close ticket on its receipt printer and returns a
' status string. It reads the aggregated totals for the day from
' CajaCorteController.getDatosCorteDiario and loads the branch record through the class's shared
' _dbEntities context. When the branch has a FacturaEmisor setting, it also loads the issuer's
' fiscal data from the Configuracion table. It then resolves the branch printer with getImpresora
' and builds the ticket section by section on a PrintTicket.Printer. PrintDocument is called once
' at the end, and "OK" is returned only on that full path.
Imports System.Data.Entity
Imports System.Drawing
Imports System.Web
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http

Namespace Controllers
    Partial Public Class PrinterController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Failures in the lookups below, such as a missing branch, a missing issuer key or an
        ''' unreadable TicketConProductos value, surface as exceptions and not as returned messages.
        ''' </summary>
        Public Function ImprimirTicketCorteDiario(ByVal idSucursal As String, ByVal fechaTxt As String) As String

            ' Only the year, month and day of the parsed value are used later, for the ticket
            ' header.
            Dim fecha As DateTime = GlobalFunctions.DateFromWebApp(fechaTxt)
            Dim corteController As CajaCorteController = New CajaCorteController()

            ' The totals are computed before the printer check, so this work runs even when the
            ' method later returns the no-printer message.
            Dim datosCorte As CajaCorteTotalModel = corteController.getDatosCorteDiario(idSucursal, fecha)

            ' Single throws if the branch id matches no row or more than one row.
            Dim sucursal As Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s).Single
            Dim razonSocial As String = ""
            Dim rfc As String = ""
            Dim calleNumero As String = ""
            Dim cp As String = ""
            Dim ciudad As String = ""
            Dim estado As String = ""
            ' SingleOrDefault yields Nothing when the branch has no FacturaEmisor row, which skips
            ' both the issuer query and the issuer header block; two rows would throw.
            Dim emisor As String = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = idSucursal And c.IdConfiguracion = "FacturaEmisor").Select(Function(c) c.Valor).SingleOrDefault()

            If emisor IsNot Nothing Then

                ' Builds the key prefix; for example, a stored value of 1 gives
                ' "FacturaEmisor_1_", so the keys become "FacturaEmisor_1_RFC",
                ' "FacturaEmisor_1_CP" and so on.
                emisor = "FacturaEmisor_" & emisor & "_"

                ' The seven keys are bound positionally to @p0 through @p6, so the emisor value is
                ' never concatenated into the SQL text.
                Dim sqlQueryFacturaEmisor As String = "SELECT * 
									FROM Configuracion 
									WHERE IdConfiguracion in (
									@p0, @p1, @p2,
									@p3, @p4, @p5, @p6)"
                Dim itemsFacturaEmisor As List(Of ConfiguracionModel) = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sqlQueryFacturaEmisor,
                    emisor & "RazonSocial", emisor & "RFC", emisor & "RegimenFiscal",
                    emisor & "Domicilio", emisor & "CP", emisor & "Municipio", emisor & "Estado").ToList()

                ' Each field is picked by key suffix, and Single requires exactly one match, so a
                ' missing key throws. Suffix matching is unambiguous here because none of the
                ' seven suffixes is a suffix of another.
                razonSocial = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("RazonSocial"))
                              Select cfg.Valor).Single()
                rfc = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("RFC"))
                              Select cfg.Valor).Single()
                Dim regimenFiscal As String = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("RegimenFiscal"))
                              Select cfg.Valor).Single()
                calleNumero = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("Domicilio"))
                              Select cfg.Valor).Single()
                cp = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("CP"))
                              Select cfg.Valor).Single()
                ciudad = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("Municipio"))
                              Select cfg.Valor).Single()
                estado = (From cfg In itemsFacturaEmisor
                              Where (cfg.IdConfiguracion.EndsWith("Estado"))
                              Select cfg.Valor).Single()

            End If

            ' An empty string means no printer is configured. The method then returns a message
            ' before any ticket output is built.
            Dim impresora As String = getImpresora(idSucursal)

            If (impresora = "") Then
                Return "No hay impresora configurada para la sucursal"
            End If

            ' The string "IBM860" is passed as the encoding name the Printer uses for this
            ' ticket's text.
            Dim p As PrintTicket.Printer = New PrintTicket.Printer(impresora, "IBM860")
            p.AlignCenter()
            p.FontA("Dulcería Modelo")
            ' The logo is loaded from the application folder through HttpContext.Current, so this
            ' needs an active request context. The bitmap stays alive until after PrintDocument.
            Dim bmp As Bitmap = CType(Image.FromFile(HttpContext.Current.Server.MapPath("~/tickets/logo.550x150.png")), Bitmap)
            p.Image(bmp)

            If emisor IsNot Nothing Then
                p.AlignCenter()
                p.FontB(razonSocial)
                ' The issuer address is split on periods. For example, "Calle 5.Centro" prints
                ' "Calle 5." and "Col. Centro. CP " followed by the postal code. With three parts,
                ' the middle segment is not printed, and any other part count prints no street
                ' lines.
                If calleNumero.Split(".").Length = 2 Then
                    p.FontB(calleNumero.Split(".")(0) & ".")
                    p.FontB("Col. " & calleNumero.Split(".")(1) & ". CP " & cp & ".")
                ElseIf calleNumero.Split(".").Length = 3 Then
                    p.FontB(calleNumero.Split(".")(0) & ".")
                    p.FontB("Col. " & calleNumero.Split(".")(2) & ". CP " & cp & ".")
                End If
                p.FontB(ciudad & ", " & estado & ".")
                p.FontB(rfc)
            End If

            p.Separator("_")

            p.AlignCenter()
            p.FontA("Sucursal " & sucursal.Nombre)
            ' A multi-line branch address is split on line feeds, and each line is printed
            ' separately. A Nothing or empty address prints nothing.
            If sucursal.Domicilio IsNot Nothing AndAlso sucursal.Domicilio.Length > 0 Then
                Dim arrDom As String() = sucursal.Domicilio.Split(vbLf)
                For Each line As String In arrDom
                    p.FontB(line)
                Next
            End If

            p.Separator("_")

            p.AlignCenter()
            p.FontBoldA("CONSOLIDADO")

            p.Separator("_")

            ' Combines the requested day with the current hour, minute and second from Now. This
            ' is unlike the print-time line at the end, which goes through MexicoTime.
            p.TwoColsFontC("Fecha:", GlobalFunctions.FechaHoraMayusculasMinusculas(New DateTime(fecha.Year, fecha.Month, fecha.Day, Now.Hour, Now.Minute, Now.Second)))

            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTALES POR FORMA DE PAGO")

            p.Separator("_")

            ' Header rows pass 0 and 8, while item rows pass cantMaxLen and 6. cantMaxLen is 2 for
            ' counts of 1 to 9, 1 for 10 to 99 and 0 for 100 and up, so the digits plus this value
            ' stay at three for any count below 1000.
            p.ThreeColsFontC(0, 8, "Cant", "Forma de pago", "Total")
            p.NewLine()
            ' This section reads Conteo, while the later sections read Cantidad.
            For Each item As CajaCorteDatosModel In datosCorte.TotalPorFormaDePago
                Dim cantMaxLen As Integer = 2
                If (item.Conteo >= 10) Then cantMaxLen = 1
                If (item.Conteo >= 100) Then cantMaxLen = 0

                ' FormatCurrency uses two decimals, a leading zero, no parentheses for negatives
                ' and digit grouping. The currency symbol comes from the current culture.
                p.ThreeColsFontC(cantMaxLen, 6, item.Conteo, item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTALES POR CATEGORIA")

            p.Separator("_")

            p.ThreeColsFontC(0, 8, "Cant", "Categoría", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalPorCategoria
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.ThreeColsFontC(cantMaxLen, 6, item.Cantidad, item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTALES PT/COMPRA-VENTA")

            p.Separator("_")

            p.ThreeColsFontC(0, 8, "Cant", "Descripción", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalPTCompraVenta
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.ThreeColsFontC(cantMaxLen, 6, item.Cantidad, item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            p.Separator("_")

            ' The per-product section prints only when this setting exists and CBool reads it as
            ' true. Text that CBool cannot convert throws.
            Dim imprimirProductos As String = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = idSucursal And c.IdConfiguracion = "TicketConProductos").Select(Function(c) c.Valor).SingleOrDefault()

            If imprimirProductos IsNot Nothing AndAlso CBool(imprimirProductos) Then

                p.AlignCenter()
                p.FontB("TOTALES POR PRODUCTO")

                p.Separator("_")

                p.FourColsFontC(0, 8, 42, "Cant", "Producto", "Descuento", "Total")
                p.NewLine()
                For Each item As CajaCorteDatosModel In datosCorte.TotalPorProducto
                    ' The description is edited in place on the model item. " - " collapses to a
                    ' space, and the result is cut to 25 characters, so a 30-character name keeps
                    ' its first 25.
                    item.Descripcion = item.Descripcion.Replace(" - ", " ")
                    If item.Descripcion.Length > 25 Then item.Descripcion = item.Descripcion.Substring(0, 25)
                    Dim cantMaxLen As Integer = 2
                    If (item.Cantidad >= 10) Then cantMaxLen = 1
                    If (item.Cantidad >= 100) Then cantMaxLen = 0

                    ' Descuento is multiplied by -1, so the discount prints with the opposite sign
                    ' from the stored value.
                    p.FourColsFontC(cantMaxLen, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                Next

                p.Separator("_")
            End If

            p.AlignCenter()
            p.FontB("TOTALES POR APP DE REPARTO")

            p.Separator("_")

            p.ThreeColsFontC(0, 8, "Cant", "App Reparto", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalPorAppReparto
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.ThreeColsFontC(cantMaxLen, 6, item.Cantidad, item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTALES POR APP DE REPARTO POR PRODUCTO")

            p.Separator("_")

            p.FourColsFontC(0, 8, 42, "Cant", "Producto", "Descuento", "Total")
            p.NewLine()
            p.FontC("UBER EATS")
            ' Each of the three delivery-app blocks starts with its FontC label. An app with no
            ' items prints only its label.
            For Each item As CajaCorteDatosModel In datosCorte.TotalUberPorProducto
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.FourColsFontC(cantMaxLen, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next
            p.NewLine()
            p.FontC("RAPPI")
            For Each item As CajaCorteDatosModel In datosCorte.TotalRappiPorProducto
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.FourColsFontC(cantMaxLen, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next
            p.NewLine()
            p.FontC("DIDI FOOD")
            For Each item As CajaCorteDatosModel In datosCorte.TotalDidiPorProducto
                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.FourColsFontC(cantMaxLen, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
            Next
            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTALES POR FIDELIDAD")

            p.Separator("_")

            p.FourColsFontC(0, 8, 42, "Cant", "Producto", "Puntos", "Descuento")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalPorFidelidad
                item.Descripcion = item.Descripcion.Replace(" - ", " ")
                If item.Descripcion.Length > 25 Then item.Descripcion = item.Descripcion.Substring(0, 25)

                ' Loyalty rows always pass 2 as the first width, whatever the quantity. Redeemed
                ' points are formatted with FormatCurrency, like the money columns.
                p.FourColsFontC(2, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.PuntosCanjeados, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Descuento * -1, 2, TriState.True, TriState.False, TriState.True))
            Next


            p.AlignCenter()
            p.FontB("CANCELACIONES POR PRODUCTO")

            p.Separator("_")

            p.FourColsFontC(0, 8, 42, "Cant", "Producto", "Precio", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.CancelacionesPorProducto
                item.Descripcion = item.Descripcion.Replace(" - ", " ")
                If item.Descripcion.Length > 25 Then item.Descripcion = item.Descripcion.Substring(0, 25)

                ' A row whose Total is zero prints only its description, with blank quantity,
                ' price and total columns.
                If (item.Total = 0) Then
                    p.FourColsFontC(2, 6, 43, "", item.Descripcion, "", "")
                Else
                    Dim cantMaxLen As Integer = 2
                    If (item.Cantidad >= 10) Then cantMaxLen = 1
                    If (item.Cantidad >= 100) Then cantMaxLen = 0

                    p.FourColsFontC(cantMaxLen, 6, 43, item.Cantidad, item.Descripcion, FormatCurrency(item.Precio, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                End If

            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("DESCUENTOS POR PROMOCION")

            p.Separator("_")

            p.ThreeColsFontC(0, 8, "Cant", "Promoción", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalPromociones
                ' Promotion descriptions are only truncated to 25 characters, with no " - "
                ' collapsing. The discount prints with its stored sign.
                If item.Descripcion.Length > 25 Then item.Descripcion = item.Descripcion.Substring(0, 25)

                Dim cantMaxLen As Integer = 2
                If (item.Cantidad >= 10) Then cantMaxLen = 1
                If (item.Cantidad >= 100) Then cantMaxLen = 0

                p.ThreeColsFontC(cantMaxLen, 6, item.Cantidad, item.Descripcion, FormatCurrency(item.Descuento, 2, TriState.True, TriState.False, TriState.True))
            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("FACTURACION")

            p.Separator("_")

            p.ThreeColsFontC(0, 8, "Cant", "Tipo", "Total")
            p.NewLine()
            For Each item As CajaCorteDatosModel In datosCorte.TotalFacturacion
                ' When Cantidad is Nothing, the row prints a blank count with width 2 instead of a
                ' number.
                If item.Cantidad Is Nothing Then
                    p.ThreeColsFontC(2, 6, "", item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                Else
                    Dim cantMaxLen As Integer = 2
                    If (item.Cantidad >= 10) Then cantMaxLen = 1
                    If (item.Cantidad >= 100) Then cantMaxLen = 0

                    p.ThreeColsFontC(cantMaxLen, 6, item.Cantidad, item.Descripcion, FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                End If
            Next

            p.Separator("_")

            p.AlignCenter()
            p.FontB("TOTAL")

            p.Separator("_")

            ' The row described as "Total Final" prints in font A with its label padded. For
            ' example, "$1,234.50" is 9 characters, giving a pad width of 21, so the 12-character
            ' "Total Final:" gets 9 spaces and the line totals 30 characters. A longer amount
            ' leaves the label unpadded, because PadRight never shortens. Other rows print their
            ' Total as currency when Conteo is Nothing, and the raw Conteo otherwise.
            For Each item As CajaCorteDatosModel In datosCorte.TotalFinal
                If (item.Descripcion = "Total Final") Then
                    Dim indentAmount As Integer = 30 - FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True).Length
                    p.NewLine()
                    p.TwoColsFontA("", ($"{item.Descripcion}:").PadRight(indentAmount, " ") & FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                Else
                    If (item.Conteo Is Nothing) Then
                        p.ThreeColsFontC(0, 14, "", item.Descripcion & ":", FormatCurrency(item.Total, 2, TriState.True, TriState.False, TriState.True))
                    Else
                        p.ThreeColsFontC(0, 14, "", item.Descripcion & ":", item.Conteo)
                    End If
                End If
            Next

            'Imprimir fecha actual (momento de impresión)

            p.Separator("_")

            ' The print time is the current clock passed through GlobalFunctions.MexicoTime,
            ' unlike the header date above, which uses Now directly.
            p.TwoColsFontB("Fecha Impresión:", GlobalFunctions.FechaHoraMayusculasMinusculas(GlobalFunctions.MexicoTime(Now)))

            p.AlignLeft()
            p.FontB("v1.4")

            ' Three blank lines and the full cut are issued before PrintDocument, which is the
            ' last call made on p.
            p.NewLines(3)
            p.FullPaperCut()

            p.PrintDocument()
            ' Disposing the bitmap releases the logo file, which Image.FromFile holds open until
            ' the image is disposed.
            bmp.Dispose()

            ' "OK" is reached only when every step above completes without throwing.
            Return "OK"
        End Function


    End Class
End Namespace
