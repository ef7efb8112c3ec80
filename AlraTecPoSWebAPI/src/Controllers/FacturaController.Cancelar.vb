Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports AlraTec.PoS.CFDI
Imports System.Threading.Tasks
Imports Flurl.Http

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Cancels a stored invoice with the CFDI service and then undoes its effects locally.
        ''' Steps run in order: token and model checks, a ten-minute waiting period, choosing the
        ''' issuer credentials from the server role, the cancellation call, then updating the
        ''' invoice, its sales, SAP and the log. A refused or failed cancellation still answers 200,
        ''' with Ok set to False in the body.
        ''' </summary>
        <HttpPost, Route("factura/cancelar/{UUID}/{token}")>
        Async Function cancelar(<FromBody> factura As FacturaSaveModel, <FromUri> UUID As String, <FromUri> token As String) As Task(Of HttpResponseMessage)

            Dim path = "factura/cancelar/" & UUID & "/" & token
            Dim IP = HttpContext.Current.Request.UserHostAddress
            ' The token is checked before anything is read, so an invalid token changes nothing.
            Dim t = GlobalFunctions.ValidateToken(token, True, IP)
            If t.Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, path, "El modelo envíado al WebAPI es inválido"))
            End If

            ' Single throws when no invoice has this IdFactura.
            Dim fac = _dbEntities.Factura.Where(Function(f) f.IdFactura = factura.IdFactura).Select(Function(f) f).Single

            ' Cancelling is allowed only once ten minutes have passed since creation. For example,
            ' an invoice created at 10:00 is refused at 10:09 with the message "10:10 AM". At
            ' exactly 10:10:00 it is still refused, because the test is inclusive.
            If fac.FechaCreacion.AddMinutes(10) >= Now Then

                Dim f As New FacturaModel
                f.Ok = False
                f.Msg = "Tiene que esperar 10 minutos antes de poder cancelar una factura. Intente nuevamente a las " & fac.FechaCreacion.AddMinutes(10).ToString("h:mm tt")

                Return Request.CreateResponse(HttpStatusCode.OK, f)

            End If

            Dim emisor = ""
            Dim EmisorUser = ""
            Dim EmisorPwd = ""
            Dim idSucursal As String = ""

            ' The issuer prefix depends on the server role. A central server uses
            ' "FacturaEmisor_PLS_". A branch server reads its own FacturaEmisor setting, so a
            ' value X gives "FacturaEmisor_X_". If neither flag is set, the prefix stays empty.
            If My.Settings.ServidorCentral = True Then
                emisor = "FacturaEmisor_PLS_"
            ElseIf My.Settings.ServidorSucursal = True Then
                ' If no active branch row exists, idSucursal is Nothing, the lookup below finds no
                ' setting, and the method throws.
                idSucursal = _dbEntities.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault
                emisor = _dbEntities.SucursalConfiguracion.Where(Function(c) c.IdSucursal = idSucursal And c.IdConfiguracion = "FacturaEmisor").Select(Function(c) c.Valor).SingleOrDefault
                If emisor Is Nothing Then
                    Throw New Exception("Error en los datos de configuración de la factura.")
                End If
                emisor = "FacturaEmisor_" & emisor & "_"
            End If

            Dim qConfig = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (@p0, @p1)"
            ' Both keys are read in one query. Each Single needs exactly one row with that suffix,
            ' so a missing or duplicated setting throws before the cancellation call.
            Dim configuraciones = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(qConfig, emisor & "Usuario", emisor & "Pwd").ToList()
            EmisorUser = (From p In configuraciones Where p.IdConfiguracion.EndsWith("Usuario") Select p.Valor).Single()
            EmisorPwd = (From p In configuraciones Where p.IdConfiguracion.EndsWith("Pwd") Select p.Valor).Single()

            '---Cancelando factura
            Dim model = New FacturaPorCancelarModel With
            {
                .RFCEmisor = fac.EmisorRFC,
                .RFCReceptor = fac.ReceptorRFC,
                .Total = fac.Total,
                .UUID = fac.UUID
            }

            ' The request uses the stored invoice's fiscal UUID. The UUID from the route
            ' identifies the device and is only written to the log as Equipo.
            Dim cancel = CFDI.CFDI.Cancelar(model, EmisorUser, EmisorPwd)
            If cancel.Valido = True Then

                fac.AcuseCancelacion = cancel.AcuseCancelacion
                fac.AcuseConsultaEstatus = cancel.AcuseConsultaEstatus
                ' The invoice is saved as "CAN" here, before the sales and SAP steps. It stays
                ' cancelled even if a later step throws.
                fac.IdStatus = "CAN"
                fac.Sync = False
                _dbEntities.SaveChanges()

                If fac.IdTipoFactura = "GLO" Then

                    ' A global invoice can cover many sales. Every ticket linked through
                    ' FacturaVenta is marked as no longer invoiced.
                    Dim ventasFactura = (From v In _dbEntities.Venta Join fv In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket Where fv.IdFactura = fac.IdFactura Select v).ToList
                    For Each v In ventasFactura
                        v.Facturado = False
                        v.IdStatusFactura = "CAN"
                        v.Sync = False
                    Next
                    _dbEntities.SaveChanges()

                    If My.Settings.SAPEnabled And My.Settings.ServidorCentral Then

                        ' SAP is notified only on a central server with SAP enabled. The payment
                        ' is cancelled before the invoice. Each call has a 600-second timeout, and
                        ' the responses are not used.
                        Dim urlSavePayment = My.Settings.SAPWebService & "/payment/global/cancel/" & fac.IdFactura & "/" & token
                        Dim _responseSavePayment = Await urlSavePayment.WithTimeout(600).GetJsonAsync(Of String)()

                        Dim urlSaveInvoice = My.Settings.SAPWebService & "/invoice/global/cancel/" & fac.IdFactura & "/" & token
                        Dim _responseSaveInvoice = Await urlSaveInvoice.WithTimeout(600).GetJsonAsync(Of String)()

                    End If

                ElseIf fac.IdTipoFactura = "CLI" Then

                    ' A client invoice must link to exactly one sale. Single throws otherwise,
                    ' after the invoice itself is already saved as cancelled.
                    Dim ventaFactura = (From v In _dbEntities.Venta Join fv In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket Where fv.IdFactura = fac.IdFactura Select v).Single
                    ventaFactura.Facturado = False
                    ventaFactura.IdStatusFactura = "CAN"
                    ventaFactura.Sync = False
                    _dbEntities.SaveChanges()

                End If

                Dim log = New Log
                log.Equipo = UUID
                log.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                log.Fecha = GlobalFunctions.MexicoTime(Now)
                log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                log.TipoItem1 = "Factura"
                log.Item1 = fac.IdFactura
                log.TipoItem2 = "Sucursal"
                log.Item2 = fac.Sucursal.IdAlmacen & " - " & fac.Sucursal.Nombre
                If fac.IdTipoFactura = "GLO" Then
                    log.Detalle = "SE CANCELO UNA FACTURA GLOBAL"
                    log.TipoItem3 = "Fecha"
                    log.Item3 = GlobalFunctions.FechaMayusculasMinusculas(fac.FechaInicial) & " - " & GlobalFunctions.FechaMayusculasMinusculas(fac.FechaFinal)
                ElseIf fac.IdTipoFactura = "CLI" Then
                    log.Detalle = "SE CANCELO UNA FACTURA DE CLIENTE"
                    log.TipoItem3 = "Ticket"
                    ' For a client invoice, the log records its single linked ticket.
                    log.Item3 = _dbEntities.FacturaVenta.Where(Function(fv) fv.IdFactura = fac.IdFactura).Select(Function(fv) fv.Ticket).Single
                End If
                _dbEntities.Log.Add(log)
                _dbEntities.SaveChanges()

                ' The reply is the invoice as reloaded by getFactura2, so it reflects the saved
                ' cancellation.
                Dim f = getFactura2(fac.IdFactura)

                Return Request.CreateResponse(HttpStatusCode.OK, f)

            Else

                ' When the service refuses, its message is stored in ErrorTimbrado and also
                ' returned. The invoice status is left unchanged.
                fac.ErrorTimbrado = cancel.Msg
                _dbEntities.SaveChanges()

                Dim f As New FacturaModel
                f.Ok = False
                f.Msg = cancel.Msg

                Return Request.CreateResponse(HttpStatusCode.OK, f)

            End If

        End Function

    End Class
End Namespace
