' Builds a sale receipt and sends it to the branch's configured ticket printer. The single
' function first loads the branch, the cashier, the product lines and the payments through the
' shared _dbEntities context. If the branch has an issuer prefix, it also resolves issuer tax data
' from configuration keys built from that prefix. It then writes the header, items, totals, the
' amount in words, payments, loyalty points, the closing message and a barcode through one Printer
' object, cuts the paper and prints. It returns "OK", or a message string when no printer is
' configured.
Imports System.Drawing
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports MITETIX.FuncionesComunes.v14
Imports PrintTicket
Imports PrintTicket.Enums

Namespace Controllers
    Partial Public Class PrinterController
        Inherits ApiController


        ''' <summary>
        ''' Queries using Single throw when the branch or cashier row is missing or duplicated, and
        ''' these queries run before the printer check. A bad sale therefore fails even for a branch
        ''' with no printer.
        ''' </summary>
        Private Function ImprimirTicket(venta As Venta) As String
            Dim sucursal = (From s In _dbEntities.Sucursal Where s.IdSucursal = venta.IdSucursal).Single()
            Dim cajero = (From u In _dbEntities.Usuario Where u.Usuario1 = venta.Cajero).Single()
            ' Ordering by NumeroPartida keeps the printed item lines in line-number order rather
            ' than database order.
            Dim VentaProducto = (From p In _dbEntities.VentaProducto Where p.IdVenta = venta.IdVenta Order By p.NumeroPartida Select p).ToList()
            Dim VentaPago = (From p In _dbEntities.VentaPago Where p.IdVenta = venta.IdVenta Order By p.IdVentaPago Select p).ToList()

            'CFDI
            Dim nombreEmisor As String = ""
            Dim rfcEmisor As String = ""
            Dim domicilioEmisor As String = ""
            Dim cpEmisor As String = ""
            Dim municipioEmisor As String = ""
            Dim estadoEmisor As String = ""
            Dim regimenFiscalEmisor As String = ""
            ' SingleOrDefault yields Nothing when the branch has no FacturaEmisor setting. In that
            ' case every issuer field stays an empty string and the issuer header block is
            ' skipped. Two matching rows throw.
            Dim prefijoConfigEmisor As String = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = venta.IdSucursal And c.IdConfiguracion = "FacturaEmisor" Select c.Valor).SingleOrDefault()
            If (prefijoConfigEmisor IsNot Nothing) Then
                ' Example: a stored value of "A" becomes the prefix "FacturaEmisor_A_", so the
                ' keys queried are "FacturaEmisor_A_RFC", "FacturaEmisor_A_CP" and so on.
                prefijoConfigEmisor = "FacturaEmisor_" & prefijoConfigEmisor & "_"
                Dim sqlConfigEmisor As String = "SELECT * 
									FROM Configuracion 
									WHERE IdConfiguracion in (
									@p0, @p1, @p2,
									@p3, @p4, @p5, @p6)"
                ' The seven keys are bound positionally to @p0 through @p6, so the values are sent
                ' as parameters and not concatenated into the SQL text.
                Dim configEmisor As List(Of ConfiguracionModel) = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sqlConfigEmisor,
                    prefijoConfigEmisor & "RazonSocial", prefijoConfigEmisor & "RFC", prefijoConfigEmisor & "RegimenFiscal",
                    prefijoConfigEmisor & "Domicilio", prefijoConfigEmisor & "CP", prefijoConfigEmisor & "Municipio", prefijoConfigEmisor & "Estado").ToList()
                ' Each field is picked by key suffix, and Single demands exactly one match. If any
                ' of the seven keys is absent from Configuration, the whole ticket fails before
                ' anything prints.
                nombreEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("RazonSocial") Select p.Valor).Single()
                rfcEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("RFC") Select p.Valor).Single()
                regimenFiscalEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("RegimenFiscal") Select p.Valor).Single()
                domicilioEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("Domicilio") Select p.Valor).Single()
                cpEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("CP") Select p.Valor).Single()
                municipioEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("Municipio") Select p.Valor).Single()
                estadoEmisor = (From p In configEmisor Where p.IdConfiguracion.EndsWith("Estado") Select p.Valor).Single()
            End If


            ' An empty printer name is the only case reported back as text instead of printing.
            Dim impresora = getImpresora(venta.IdSucursal)
            If impresora = "" Then
                Return "No hay impresora configurada para la sucursal"
            End If
            Dim printer = New Printer(impresora, "IBM860")
            printer.AlignCenter()
            printer.FontA("Tienda Ejemplo")
            ' The logo path is resolved through the current HTTP request, so this only works
            ' inside a web request. Using disposes the bitmap once it has been passed to the
            ' printer.
            Using thumb As Bitmap = Bitmap.FromFile(System.Web.HttpContext.Current.Server.MapPath("~/tickets/logo.550x150.v2.png"))
                printer.Image(thumb)
            End Using
            If prefijoConfigEmisor IsNot Nothing Then
                printer.AlignCenter()
                printer.FontB(nombreEmisor)
                ' The issuer address is split on periods. With two parts, the first prints as the
                ' street and the second as the neighborhood. With three parts, the middle part is
                ' dropped. Any other count prints no street line. Example: "Calle 5 #10.Centro"
                ' gives "Calle 5 #10." and "Col. Centro. CP " followed by the postal code.
                If domicilioEmisor.Split(".").Length = 2 Then
                    printer.FontB(domicilioEmisor.Split(".")(0) & ".")
                    printer.FontB("Col. " & domicilioEmisor.Split(".")(1) & ". CP " & cpEmisor & ".")
                ElseIf domicilioEmisor.Split(".").Length = 3 Then
                    printer.FontB(domicilioEmisor.Split(".")(0) & ".")
                    printer.FontB("Col. " & domicilioEmisor.Split(".")(2) & ". CP " & cpEmisor & ".")
                End If
                printer.FontB(municipioEmisor & ", " & estadoEmisor & ".")
                printer.FontB(rfcEmisor)
            End If
            printer.Separator("_")
            printer.AlignCenter()
            printer.FontA("Sucursal " & sucursal.Nombre)
            If sucursal.Domicilio IsNot Nothing AndAlso sucursal.Domicilio.Length > 0 Then
                ' Branch addresses and ticket messages can hold several lines separated by line
                ' feeds, and each line is printed separately.
                For Each v In sucursal.Domicilio.Split(vbLf)
                    printer.FontB(v)
                Next
                printer.Separator("_")
            End If
            Dim mensajeInicialTicket = getMensajeTicket(venta.IdSucursal, "Inicial")
            If mensajeInicialTicket IsNot Nothing AndAlso mensajeInicialTicket.Length > 0 Then
                printer.AlignCenter()
                For Each v In mensajeInicialTicket.Split(vbLf)
                    printer.FontC(v)
                Next
            End If
            printer.Separator("_")
            printer.TwoColsFontC("Ticket:", venta.Ticket)
            printer.TwoColsFontC("Fecha:", FechaHoraMayusculasMinusculas(MexicoTime(venta.FechaCreacion)))
            printer.TwoColsFontC("Cajero:", cajero.Usuario1 & " - " & cajero.Nombre)
            printer.Separator("_")
            printer.ThreeColsFontC(0, 6, "Cant", "Descripción", "Importe")
            printer.NewLine()
            For Each p As VentaProducto In VentaProducto
                Dim descripcion As String = p.CodigoProducto & " " & p.Producto.Nombre
                ' A description longer than 36 characters is cut to 35, while one of exactly 36 is
                ' kept whole. Example: 40 characters become 35.
                If descripcion.Length > 36 Then
                    descripcion = descripcion.Substring(0, 35)
                End If
                ' The first argument to ThreeColsFontC drops from 2 to 1 once the quantity reaches
                ' 10.
                Dim filas As Integer = 2
                If p.Cantidad >= 10 Then
                    filas = 1
                End If
                ' The amount shown is quantity times public price before discount. Any discount
                ' follows on its own negative line.
                printer.ThreeColsFontC(filas, 4, p.Cantidad, descripcion, FormatCurrency(p.Cantidad * p.PrecioPublico))
                If p.DescuentoMontoTotal > 0 Then
                    printer.ThreeColsFontC(2, 4, " ", "DESCUENTO:", "-" & FormatCurrency(p.DescuentoMontoTotal))
                End If
            Next
            printer.Separator("_")
            printer.ThreeColsFontC(0, 33, "", "Subtotal:", FormatCurrency(venta.SubtotalAntesDeImpuestos))
            printer.ThreeColsFontC(0, 33, "", "IEPS (" & venta.IEPSPorcentaje & "%):", FormatCurrency(venta.IEPSMonto))
            printer.ThreeColsFontC(0, 33, "", "IVA (" & venta.IVAPorcentaje & "%):", FormatCurrency(venta.IVAMonto))
            printer.NewLine()
            printer.TwoColsFontA("", "TOTAL: " + FormatCurrency(venta.Total))
            printer.NewLine()
            printer.AlignCenter()
            ' Int truncates the total to whole pesos for the words, and GetCentavos supplies the
            ' cents. Example: 125.50 spells out 125 followed by "PESOS" and the cents text.
            printer.FontC(NumeroConLetras(Int(venta.Total)).ToUpper & "PESOS " & GetCentavos(venta.Total))
            printer.Separator("_")
            printer.ThreeColsFontC(0, 30, "Forma de Pago", "Monto", "Cambio")
            printer.NewLine()
            For Each p As VentaPago In VentaPago
                ' Cash payments show amount received and change. Other types show their ticket
                ' name, plus the card ending only when MostrarTerminacionTicket is true, with "-"
                ' as change.
                If (p.IdTipoPago = "EFE") Then
                    printer.ThreeColsFontC(0, 30, "EFECTIVO", FormatCurrency(p.EfectivoRecibido), FormatCurrency(p.Cambio))
                Else
                    printer.ThreeColsFontC(0, 30, p.TipoPago.NombreTicket & " " & IIf(p.TipoPago.MostrarTerminacionTicket, p.Terminacion, ""), FormatCurrency(p.Monto), "-")
                End If
            Next
            ' Any exception in the loyalty block is caught and ignored. Lines already sent stay on
            ' the ticket, and printing continues with the footer.
            Try
                If (venta.IdUsuarioWeb IsNot Nothing) Then
                    ' When the web user is not found, the points lines still print but the name
                    ' and balance lines are omitted.
                    Dim usuarioWeb = (From u In _dbEntities.UsuarioWeb Where u.IdUsuario = venta.IdUsuarioWeb).SingleOrDefault()
                    printer.Separator("_")
                    If (usuarioWeb IsNot Nothing) Then
                        printer.FontB("Usuario Fidelidad: " + usuarioWeb.Folio + " - " + usuarioWeb.Nombre)
                    End If
                    printer.FontB("Puntos Acumulados: " & venta.PuntosAcumulados)
                    printer.FontB("Puntos Canjeados: " & venta.PuntosCanjeados)
                    If (usuarioWeb IsNot Nothing) Then
                        printer.FontB("Saldo: " & usuarioWeb.PuntosTotales)
                    End If
                End If
            Catch ex As Exception

            End Try
            printer.Separator("_")
            ' This is the current time at printing, converted the same way as the sale time above,
            ' so reprints show when they were printed.
            printer.TwoColsFontB("Fecha Impresión:", FechaHoraMayusculasMinusculas(MexicoTime(Now)))
            printer.AlignCenter()
            printer.NewLine()
            Dim mensajeFinalTicket = getMensajeTicket(venta.IdSucursal, "Final")
            If mensajeFinalTicket IsNot Nothing AndAlso mensajeFinalTicket.Length > 0 Then
                printer.AlignCenter()
                For Each v In mensajeFinalTicket.Split(vbLf)
                    printer.FontB(v)
                Next
            End If
            printer.NewLine()
            printer.AlignCenter()
            ' The barcode is printed with its built-in text suppressed, and the next line prints
            ' the ticket number in font C instead.
            printer.Code39(venta.Ticket, Positions.NotPrint)
            printer.FontC(venta.Ticket)
            printer.AlignLeft()
            printer.FontB("v1.4")
            printer.NewLines(3)
            printer.FullPaperCut()
            ' PrintDocument is called last, after the paper cut, and the function then reports
            ' success.
            printer.PrintDocument()
            Return "OK"
        End Function

    End Class
End Namespace
