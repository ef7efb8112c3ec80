' Prints receipts on a ticket printer through an ASP.NET Web API controller. The test route finds
' the active branch, gets a printer name from getImpresora, composes a fixed sample receipt with
' PrintTicket.Printer and prints it. The sale route validates a token, loads the sale, asks
' validarImpresionTickets whether printing is enabled and passes the sale to ImprimirTicket. Both
' lookups read a global Configuracion row first and go to the per-branch SucursalConfiguracion row
' only when the global value is exactly "Sucursal". Every query in the class goes through the
' single entity context in _dbEntities.
Imports System.Drawing
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class PrinterController
        Inherits ApiController

        ''' <summary>
        ''' Created with the controller instance and shared by the three query paths, so all reads
        ''' in one request use the same context.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities

        <HttpGet>
        <Route("printer/ticket/test")>
        Function ticketTest() As String

            ' FirstOrDefault yields Nothing when SucursalActiva is empty, and the next line turns
            ' that into a text reply instead of an exception.
            Dim idSucursal = (From a In _dbEntities.SucursalActiva Select suc = a.IdSucursal).FirstOrDefault

            If idSucursal Is Nothing Then Return "No hay sucursal activa configurada"

            Dim impresora = getImpresora(idSucursal)

            ' In Visual Basic a Nothing string also compares equal to "", so a printer row whose
            ' value is Nothing stops here too.
            If impresora = "" Then Return "No hay impresora configurada para la sucursal"

            Dim Ticket As New PrintTicket.Printer(impresora, "IBM860")

            Ticket.AlignCenter()
            Ticket.FontA("--------- TICKET DE PRUEBA --------")

            Ticket.AlignCenter()
            Ticket.FontA("Panadería Ejemplo")

            ' MapPath resolves the logo against the web application's root; the bitmap is disposed
            ' only after the ticket has been printed.
            Dim img As Bitmap = Bitmap.FromFile(HttpContext.Current.Server.MapPath("~/tickets/logo.550x150.png"))

            Ticket.Image(img)
            Ticket.AlignCenter()
            Ticket.FontB("Av. Ejemplo 100")
            Ticket.FontB("Colonia Centro. CP 00000")
            Ticket.FontB("Ciudad Ejemplo, Estado.")
            Ticket.FontB("XAXX010101000")
            Ticket.FontB("Regimen de ley personas morales")


            Ticket.Separator("_")

            Ticket.AlignCenter()
            Ticket.FontC("Este Día del Niño")
            Ticket.FontC("¡Festeja en Familia con Panadería Ejemplo!")

            Ticket.Separator("_")


            Ticket.TwoColsFontC("Ticket:", "SI-00000000")
            Ticket.TwoColsFontC("Fecha:", FechaHoraMayusculasMinusculas(MexicoTime(Now)))
            Ticket.TwoColsFontC("Sucursal:", "Demo")
            Ticket.TwoColsFontC("Cajero:", "Juan Pérez")

            Ticket.Separator("_")

            Ticket.ThreeColsFontC(0, 10, "Cant", "Descripción", "Importe")

            Ticket.NewLine()

            Ticket.ThreeColsFontC(2, 8, "1", "0000 - xxxxxxxxxxxxxxxxxxxxx", "$000.00")
            Ticket.ThreeColsFontC(2, 8, "1", "0000 - xxxxxxxxxxxxxxxxxxxxx", "$000.00")
            Ticket.ThreeColsFontC(2, 8, "1", "0000 - xxxxxxxxxxxxxxxxxxxxx", "$000.00")

            Ticket.Separator("_")

            Ticket.ThreeColsFontC(0, 33, "", "Descuento:", "-$00.00")
            Ticket.ThreeColsFontC(0, 33, "", "Subtotal:", "$000.00")
            Ticket.ThreeColsFontC(0, 33, "", "IEPS (8%):", "$00.00")
            Ticket.ThreeColsFontC(0, 33, "", "IVA (0%):", "$0.00")
            Ticket.NewLine()
            Ticket.TwoColsFontA("", "TOTAL: $000.00")
            Ticket.NewLine()
            Ticket.AlignCenter()
            Ticket.FontC("CERO PESOS 00/100 M.N.")

            Ticket.Separator("_")

            Ticket.AlignLeft()
            Ticket.FontC("Formas de Pago")
            Ticket.ThreeColsFontC(0, 30, "Nombre", "Monto", "Cambio")
            Ticket.NewLine()
            Ticket.ThreeColsFontC(0, 30, "Efectivo", "$000.00", "000.00")
            Ticket.ThreeColsFontC(0, 30, "Tarjeta Débito - 0000", "$000.00", "-")

            Ticket.Separator("_")

            Ticket.TwoColsFontC("Fecha Impresión:", FechaHoraMayusculasMinusculas(MexicoTime(Now)))
            Ticket.NewLine()

            Ticket.AlignCenter()
            Ticket.FontC("Para solicitar su factura ingrese a ")
            Ticket.FontC("www.panaderia-ejemplo.example")
            Ticket.NewLine()

            Ticket.AlignCenter()

            Ticket.Code39("SI-00000000")

            Ticket.FontC("SI-00000000")

            Ticket.AlignLeft()
            Ticket.FontB("v1.4")
            Ticket.AlignCenter()
            Ticket.FontA("--------- TICKET DE PRUEBA --------")
            Ticket.AlignCenter()
            Ticket.NewLines(3)

            Ticket.FullPaperCut()

            Ticket.PrintDocument()

            img.Dispose()

            ' The reply is the print timestamp, not a status read back from the printer.
            Return FechaHoraSegundosMayusculasMinusculas(Now)

        End Function

        ''' <summary>
        ''' The mode comes from the "TicketMensaje" row, while the printer name always comes from a
        ''' "TicketImpresora" row. For example, with mode "Sucursal" and branch 3 holding a
        ''' TicketImpresora row, that row's value is returned; with no such row, "" is returned.
        ''' Single throws if the TicketMensaje row is missing or duplicated.
        ''' </summary>
        Private Function getImpresora(idSucursal As String) As String

            Dim resultado As String = ""

            Dim impresion = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "TicketMensaje").Single()

            If impresion.Valor <> "Sucursal" Then

                ' In global mode a missing TicketImpresora row makes Single throw rather than
                ' return "".
                resultado = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "TicketImpresora").Single().Valor

            ElseIf impresion.Valor = "Sucursal" Then

                ' SingleOrDefault gives Nothing when the branch has no row, but throws if the
                ' branch has two.
                Dim dato = _dbEntities.SucursalConfiguracion.SingleOrDefault(Function(c) c.IdConfiguracion = "TicketImpresora" AndAlso c.IdSucursal = idSucursal)
                If dato Is Nothing Then Return ""
                resultado = dato.Valor

            End If

            Return resultado

        End Function

        <HttpGet>
        <Route("printer/ticket/{idVenta}/{token}")>
        Public Function ticket(<FromUri> ByVal idVenta As Integer, <FromUri> ByVal token As String) As HttpResponseMessage

            Dim ruta = "printer/ticket/" & idVenta & "/" & token
            ' The client address is passed to token validation along with the token.
            Dim _IP = HttpContext.Current.Request.UserHostAddress

            ' The token is checked before any database read, so an invalid token never touches
            ' sales data. ruta tags the error payload with the requested route.
            If Not GlobalFunctions.ValidateToken(token, True, _IP).Valido Then Return Request.CreateResponse(
                HttpStatusCode.Unauthorized,
                GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, ruta, "El token es inválido"))

            ' Single throws when no sale has this id, so an unknown idVenta fails with an
            ' exception rather than a structured error response.
            Dim venta = _dbEntities.Venta.Where(Function(v) v.IdVenta = idVenta).Select(Function(v) v).Single()
            Dim imp = validarImpresionTickets(venta.IdSucursal)

            ' Disabled printing is still answered with 200 and a message, so callers must read the
            ' body to tell it apart from a printed ticket.
            If Not imp Then Return Request.CreateResponse(HttpStatusCode.OK, "La impresión de tickets esta deshabilitada.")

            Dim result = ImprimirTicket(venta)

            Return Request.CreateResponse(HttpStatusCode.OK, result)

        End Function

        ''' <summary>
        ''' Convert.ToBoolean accepts "True" or "False" in any letter case and throws on any other
        ''' text. For example, a global value of "false" gives False, and "Sucursal" with a branch
        ''' value of "True" gives True. Under "Sucursal", a branch without a row gives False.
        ''' </summary>
        Private Function validarImpresionTickets(ByVal idSucursal As String) As Boolean
            ' En caso de que la variable global este como 'Sucursal',
            ' tenemos que ir a configuraciones de sucursal.
            ' De lo contrario, tomamos la configuración global.
            Dim _esImprimible As Boolean
            ' Single throws if the global "Ticket" row is missing or duplicated, before any branch
            ' setting is consulted.
            Dim ticket = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "Ticket").Single()
            If ticket.Valor <> "Sucursal" Then
                _esImprimible = Convert.ToBoolean(ticket.Valor)
            Else
                If ticket.Valor = "Sucursal" Then
                    Dim dato = _dbEntities.SucursalConfiguracion.SingleOrDefault(Function(c) c.IdConfiguracion = "Ticket" AndAlso c.IdSucursal = idSucursal)
                    If dato Is Nothing Then
                        _esImprimible = False
                    Else
                        _esImprimible = Convert.ToBoolean(dato.Valor)
                    End If
                End If
            End If
            Return _esImprimible
        End Function

    End Class
End Namespace
