' Prints the cash-close ticket for one closing record on the branch's receipt printer. It loads
' the close and its aggregated totals through CajaCorteController and reads the branch row and
' branch settings from the class's _dbEntities context. If a fiscal issuer is configured, it also
' reads that issuer's data from the global configuration. It then writes the header, the totals
' sections and the footer to a PrintTicket.Printer, cuts the paper and prints. The result is "OK",
' or a message when the branch has no printer configured.
Imports System.Web.Http
Imports System.Data.Entity
Imports System.Web
Imports System.ServiceModel.Channels
Imports AlraTec.PoS.ClassLibrary
Imports Newtonsoft.Json
Imports AlraTec.PoS.WebAPI.Models
Imports System.Drawing.Imaging

Namespace Controllers
    Partial Public Class PrinterController
        Inherits ApiController

        ''' <summary>
        ''' idCajaCorte must identify an existing close. All database lookups run before the printer
        ''' check, so a missing printer is reported only after these queries succeed.
        ''' </summary>
        Function ImprimirTicketCorte(idCajaCorte As Integer) As String
            Dim corteCtrl As New CajaCorteController
            Dim Corte = corteCtrl.getCorteByIdCajaCorte(idCajaCorte)
            ' The totals are requested for this close together with the opening it closes, so
            ' every section below comes from the same period.
            Dim totales = corteCtrl.getDatosCorte(Corte.IdCajaCorte, Corte.IdCajaApertura)

            ' Single throws if the close's branch has no row or has more than one.
            Dim sucursal As ClassLibrary.Sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = Corte.IdSucursal).Select(Function(s) s).Single

            ' These fields start empty and are filled only when an issuer is configured; the
            ' fiscal header block is printed only in that same case.
            Dim razonSocial As String = ""
            Dim Rfc As String = ""
            Dim RegimentFiscal As String = ""
            Dim Direccion As String = ""
            Dim CP As String = ""
            Dim Municipio As String = ""
            Dim Estado As String = ""

            ' SingleOrDefault gives Nothing when the branch has no "FacturaEmisor" setting, and
            ' that skips both the issuer lookup and the fiscal header. It throws if the setting
            ' appears twice.
            Dim EMpresa As String = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = Corte.IdSucursal And c.IdConfiguracion = "FacturaEmisor").Select(Function(c) c.Valor).SingleOrDefault


            If EMpresa IsNot Nothing Then

                ' The setting's value becomes a key prefix. For example, "2" gives
                ' "FacturaEmisor_2_", so the keys looked up are "FacturaEmisor_2_RazonSocial",
                ' "FacturaEmisor_2_RFC" and so on.
                EMpresa = "FacturaEmisor_" & EMpresa & "_"

                Dim sqlEmpresa = "SELECT * 
									FROM Configuracion 
									WHERE IdConfiguracion in (
									@p0, @p1, @p2,
									@p3, @p4, @p5, @p6)"

                ' The seven key names are bound positionally to @p0 through @p6, in the order
                ' given here.
                Dim resultEmpresa = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sqlEmpresa, EMpresa & "RazonSocial", EMpresa & "RFC", EMpresa & "RegimenFiscal", EMpresa & "Domicilio", EMpresa & "CP", EMpresa & "Municipio", EMpresa & "Estado").ToList

                ' Each field is picked by key suffix, and Single throws when a key is missing or
                ' when two returned rows share the suffix. An issuer therefore needs all seven
                ' keys present.
                razonSocial = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("RazonSocial") Select p.Valor).Single
                Rfc = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("RFC") Select p.Valor).Single
                RegimentFiscal = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("RegimenFiscal") Select p.Valor).Single
                Direccion = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("Domicilio") Select p.Valor).Single
                CP = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("CP") Select p.Valor).Single
                Municipio = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("Municipio") Select p.Valor).Single
                Estado = (From p In resultEmpresa Where p.IdConfiguracion.EndsWith("Estado") Select p.Valor).Single

            End If


            ' An empty printer name ends the method before anything is sent to a printer.
            Dim impresora As String = getImpresora(Corte.IdSucursal)

            If impresora = "" Then
                Return "No hay impresora configurada para la sucursal"
            End If

            ' Code page "IBM860" is passed with the printer name, and it has to cover accented
            ' text such as "Repostería" and "Categoría" printed below.
            Dim printer As New PrintTicket.Printer(impresora, "IBM860")

            'Encabezado
            printer.AlignCenter()

            printer.FontA("Repostería Ejemplo")

            '**LOGOTIPO**
            Using logo As System.Drawing.Bitmap = CType(System.Drawing.Image.FromFile(HttpContext.Current.Server.MapPath("~/tickets/logo.550x150.png")), System.Drawing.Bitmap)
                ' The logo file is resolved through the current HTTP request's server path, so
                ' this needs a live request context. The bitmap is disposed when the Using block
                ' ends.
                printer.Image(logo)
            End Using

            If EMpresa IsNot Nothing Then
                printer.AlignCenter()
                printer.FontB(razonSocial)
                ' The issuer address is split on periods. With two parts, the first is the street
                ' and the second the neighborhood: "Calle 5 #10.Centro" prints "Calle 5 #10." and
                ' then "Col. Centro. CP …". With three parts, the middle part is not printed. Any
                ' other count prints no address lines.
                If Direccion.Split(".").Length = 2 Then
                    printer.FontB(Direccion.Split(".")(0) & ".")
                    printer.FontB("Col. " & Direccion.Split(".")(1) & ". CP " & CP & ".")
                ElseIf Direccion.Split(".").Length = 3 Then
                    printer.FontB(Direccion.Split(".")(0) & ".")
                    printer.FontB("Col. " & Direccion.Split(".")(2) & ". CP " & CP & ".")
                End If
                printer.FontB(Municipio & ", " & Estado & ".")
                printer.FontB(Rfc)
            End If

            printer.Separator("_")


            printer.AlignCenter()
            printer.FontA("Sucursal " & Corte.SucursalTxt)

            If sucursal.Domicilio IsNot Nothing AndAlso sucursal.Domicilio.Length > 0 Then
                ' The branch address is split on line feeds and each piece is printed as its own
                ' line; an empty address prints nothing.
                Dim linesDireccionSucursal As String() = sucursal.Domicilio.Split(Chr(10))
                For Each l As String In linesDireccionSucursal
                    printer.FontB(l)
                Next
            End If

            printer.Separator("_")
            printer.AlignCenter()
            printer.FontBoldA("CORTE DE CAJA")
            printer.Separator("_")


            printer.TwoColsFontC("Caja:", Corte.IdSucursalCaja & " - " & Corte.SucursalCajaTxt)
            printer.TwoColsFontC("Cajero:", Corte.Cajero & " - " & Corte.CajeroNombre)
            printer.TwoColsFontC("# Corte:", Corte.IdCajaCorte.ToString)
            printer.TwoColsFontC("Fecha de Corte:", Corte.FechaTxt & " " & Corte.HoraTxt)

            printer.Separator("_")
            printer.AlignCenter()
            printer.FontB("TOTALES POR FORMA DE PAGO")
            printer.Separator("_")

            printer.ThreeColsFontC(0, 8, "Cant", "Forma de pago", "Total")
            printer.NewLine()

            For Each f In totales.TotalPorFormaDePago
                ' FormatCurrency gives two decimals, a leading zero, a minus sign instead of
                ' parentheses and digit grouping. For example, 1234.5 prints like "$1,234.50"
                ' under the server's culture.
                printer.ThreeColsFontC(2, 6, f.Conteo, f.Descripcion, FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            printer.Separator("_")
            printer.AlignCenter()
            printer.FontB("TOTALES POR CATEGORIA")
            printer.Separator("_")

            printer.ThreeColsFontC(0, 8, "Cant", "Categoría", "Total")
            printer.NewLine()

            For Each f In totales.TotalPorCategoria
                printer.ThreeColsFontC(2, 6, f.Cantidad, f.Descripcion, FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            printer.Separator("_")
            printer.AlignCenter()
            printer.FontB("TOTALES PT/COMPRA-VENTA")
            printer.Separator("_")


            printer.ThreeColsFontC(0, 8, "Cant", "Descripción", "Total")
            printer.NewLine()

            For Each f In totales.TotalPTCompraVenta
                printer.ThreeColsFontC(2, 6, f.Cantidad, f.Descripcion, FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            Dim mostrarTotalesProducto As String
            printer.Separator("_")
            ' The product section prints only when "TicketConProductos" exists and CBool reads it
            ' as true. CBool throws on text it cannot convert.
            mostrarTotalesProducto = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = Corte.IdSucursal And c.IdConfiguracion = "TicketConProductos").Select(Function(c) c.Valor).SingleOrDefault
            If mostrarTotalesProducto IsNot Nothing AndAlso CBool(mostrarTotalesProducto) Then

                printer.AlignCenter()
                printer.FontB("TOTALES POR PRODUCTO")
                printer.Separator("_")

                printer.FourColsFontC(0, 8, 42, "Cant", "Producto", "Descuento", "Total")
                printer.NewLine()

                For Each f In totales.TotalPorProducto
                    ' The description is changed in place on the totals item: " - " becomes a
                    ' space, then it is cut to 25 characters, so a 30-character name keeps its
                    ' first 25.
                    f.Descripcion = f.Descripcion.Replace(" - ", " ")
                    If f.Descripcion.Length > 25 Then
                        f.Descripcion = f.Descripcion.Substring(0, 25)
                    End If
                    ' The discount is negated so it prints as a deduction; a Descuento of 15 shows
                    ' as -$15.00.
                    printer.FourColsFontC(2, 6, 43, f.Cantidad, f.Descripcion, FormatCurrency(f.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
                Next
                printer.Separator("_")
            End If


            printer.AlignCenter()
            printer.FontB("TOTALES POR APP DE REPARTO")
            printer.Separator("_")

            printer.ThreeColsFontC(0, 8, "Cant", "App Reparto", "Total")
            printer.NewLine()

            For Each f In totales.TotalPorAppReparto
                printer.ThreeColsFontC(2, 6, f.Cantidad, f.Descripcion, FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            printer.Separator("_")
            printer.AlignCenter()
            printer.FontB("TOTALES POR APP DE REPARTO POR PRODUCTO")
            printer.Separator("_")

            printer.FourColsFontC(0, 8, 42, "Cant", "Producto", "Descuento", "Total")
            printer.NewLine()
            ' Unlike the product section, this per-product breakdown is always printed. It has one
            ' fixed heading per delivery app, each followed by its own list, and these
            ' descriptions are not shortened.
            printer.FontC("UBER EATS")
            For Each f In totales.TotalUberPorProducto
                printer.FourColsFontC(2, 6, 43, f.Cantidad, f.Descripcion, FormatCurrency(f.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next
            printer.NewLine()
            printer.FontC("RAPPI")
            For Each f In totales.TotalRappiPorProducto
                printer.FourColsFontC(2, 6, 43, f.Cantidad, f.Descripcion, FormatCurrency(f.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next
            printer.NewLine()
            printer.FontC("DIDI FOOD")
            For Each f In totales.TotalDidiPorProducto
                printer.FourColsFontC(2, 6, 43, f.Cantidad, f.Descripcion, FormatCurrency(f.Descuento * -1, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
            Next

            '########################## Descuento por fidelidad ######

            printer.Separator("_")

            printer.AlignCenter()
            printer.FontB("TOTALES POR FIDELIDAD")
            printer.Separator("_")

            printer.FourColsFontC(0, 8, 42, "Cant", "Producto", "Puntos", "Descuento")
            printer.NewLine()

            For Each f In totales.TotalPorFidelidad
                f.Descripcion = f.Descripcion.Replace(" - ", " ")
                If f.Descripcion.Length > 25 Then
                    f.Descripcion = f.Descripcion.Substring(0, 25)
                End If
                ' Redeemed points are printed through FormatCurrency too, so they show with a
                ' currency sign and two decimals.
                printer.FourColsFontC(2, 6, 43, f.Cantidad, f.Descripcion, FormatCurrency(f.PuntosCanjeados, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(f.Descuento * -1, 2, TriState.True, TriState.False, TriState.True))
            Next

            '########################## Cancelaciones por producto ######

            printer.Separator("_")

            printer.AlignCenter()
            printer.FontB("CANCELACIONES POR PRODUCTO")
            printer.Separator("_")

            printer.FourColsFontC(0, 8, 42, "Cant", "Producto", "Precio", "Total")
            printer.NewLine()

            For Each c In totales.CancelacionesPorProducto
                c.Descripcion = c.Descripcion.Replace(" - ", " ")
                If c.Descripcion.Length > 25 Then
                    c.Descripcion = c.Descripcion.Substring(0, 25)
                End If
                ' A cancellation with a zero total prints only its description, with the quantity
                ' and amount columns blank.
                If c.Total = 0 Then
                    printer.FourColsFontC(2, 6, 43, "", c.Descripcion, "", "")
                Else
                    printer.FourColsFontC(2, 6, 43, c.Cantidad, c.Descripcion, FormatCurrency(c.Precio, 2, TriState.True, TriState.False, TriState.True), FormatCurrency(c.Total, 2, TriState.True, TriState.False, TriState.True))
                End If
            Next

            '########################## Descuento por promocion ######

            printer.Separator("_")

            printer.AlignCenter()
            printer.FontB("DESCUENTOS POR PROMOCION")
            printer.Separator("_")

            printer.ThreeColsFontC(0, 8, "Cant", "Promoción", "Total")
            printer.NewLine()

            For Each p In totales.TotalPromociones
                If p.Descripcion.Length > 25 Then
                    p.Descripcion = p.Descripcion.Substring(0, 25)
                End If
                ' Promotion discounts are printed as stored, without the sign flip used in the
                ' product and loyalty sections. Only truncation is applied, with no " - "
                ' replacement.
                printer.ThreeColsFontC(2, 6, p.Cantidad, p.Descripcion, FormatCurrency(p.Descuento, 2, TriState.True, TriState.False, TriState.True))
            Next

            '########################## Total   ######

            printer.Separator("_")

            printer.AlignCenter()
            printer.FontB("TOTAL")
            printer.Separator("_")

            For Each f In totales.TotalFinal
                ' The "Total Final" row is printed larger, with the label padded so that label
                ' plus amount fill 30 characters. For an amount "$1,234.50" (9 characters), margin
                ' is 21, and "Total Final:" (12) is padded to 21. If the amount is long enough
                ' that margin falls below the label length, PadRight leaves the label unpadded.
                If f.Descripcion = "Total Final" Then

                    Dim margin = 30 - FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True).Length

                    printer.NewLine()
                    printer.TwoColsFontA("", String.Format("{0}:", f.Descripcion).PadRight(margin, " ") & FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
                Else
                    ' A row with no count shows its money total; a row with a count shows that
                    ' count instead of an amount.
                    If f.Conteo Is Nothing Then
                        printer.ThreeColsFontC(0, 14, "", f.Descripcion & ":", FormatCurrency(f.Total, 2, TriState.True, TriState.False, TriState.True))
                    Else
                        printer.ThreeColsFontC(0, 14, "", f.Descripcion & ":", f.Conteo)
                    End If

                End If
            Next

            printer.Separator("_")

            ' The print timestamp is the current time passed through MexicoTime and then formatted
            ' by FechaHoraMayusculasMinusculas.
            printer.TwoColsFontB("Fecha Impresión:", FechaHoraMayusculasMinusculas(MexicoTime(Now)))

            printer.AlignLeft()
            printer.FontB("v1.4")
            '**FIN FOOTER**

            printer.NewLines(3)
            ' Three blank lines are fed first so the last printed lines clear the cutter before
            ' the full cut; PrintDocument then sends the ticket.
            printer.FullPaperCut()
            printer.PrintDocument()

            Return "OK"
        End Function

    End Class
End Namespace
