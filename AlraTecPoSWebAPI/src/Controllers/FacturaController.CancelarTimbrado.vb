Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Results
Imports Flurl
Imports Flurl.Http
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.FuncionesComunes
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Cancels the stamp of the invoice with the given UUID. The route token must validate. A
        ''' successful cancellation marks the invoice and its linked sales "CAN" and writes a log
        ''' row. A refused one stores the provider message on the invoice.
        ''' </summary>
        <Route("factura/cancelarTimbradoPorUUID/{UUID}/{token}")>
        <HttpGet>
        Public Function cancelarTimbradoPorUUID(<FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage

            Dim message As String = "factura/cancelarTimbradoPorUUID/" + UUID + "/" + token

            ' An invalid token gets a bare 401 with no body, before any database read.
            If Not GlobalFunctions.ValidateToken(token, False, message).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized)
            End If

            ' Single throws when no invoice or more than one invoice has this UUID, so a bad UUID
            ' surfaces as an exception rather than a 404.
            Dim Factura = (From f As Factura In _dbEntities.Factura
                           Where f.UUID = UUID).Single

            'Tiene que haber pasado 10 minutos de la creacion de la factura para que se permita cancelarla (agregado 2019.10.01) *re-agregado 2020.04.21
            If Factura.FechaCreacion.AddMinutes(10) >= Now Then
                ' For example, an invoice created at 9:00 is refused up to and including 9:10, and
                ' the message says "9:10 AM". Nothing is changed in that case.
                Dim response As New FacturaModel With {
                    .Ok = False,
                    .Msg = "Tiene que esperar 10 minutos antes de poder cancelar una factura. Intente nuevamente a las " + Factura.FechaCreacion.AddMinutes(10).ToString("h:mm tt")
                }

                Return Request.CreateResponse(HttpStatusCode.OK, response)
            End If

            ' These stay empty unless a server flag fills them. With neither flag set, the prefix
            ' is "" and the plain keys "Usuario" and "Pwd" are queried.
            Dim prefijoEmisor As String = ""
            Dim usuario As String = ""
            Dim pwd As String = ""
            Dim idSucursalActiva As String = ""

            ' A central server always uses the fixed emitter prefix. A branch server builds the
            ' prefix from its active branch's FacturaEmisor setting.
            If My.Settings.ServidorCentral Then
                prefijoEmisor = "FacturaEmisor_PLS_"
            ElseIf My.Settings.ServidorSucursal Then
                idSucursalActiva = (From a In _dbEntities.SucursalActiva
                       Select a.IdSucursal).FirstOrDefault
                prefijoEmisor = (From c As SucursalConfiguracion In _dbEntities.SucursalConfiguracion
                              Where c.IdSucursal = idSucursalActiva And c.IdConfiguracion = "FacturaEmisor"
                              Select c.Valor).SingleOrDefault

                If prefijoEmisor Is Nothing Then
                    Throw New Exception("Error en los datos de configuración de la factura.")
                End If

                ' For example, a FacturaEmisor value of "A" gives the keys
                ' "FacturaEmisor_A_Usuario" and "FacturaEmisor_A_Pwd".
                prefijoEmisor = "FacturaEmisor_" + prefijoEmisor + "_"
            End If

            Dim sQuery2 As String = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (@Usuario, @Pwd)"

            Dim ConfiFact = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sQuery2,
                                New SqlParameter("@Usuario", prefijoEmisor + "Usuario"),
                                New SqlParameter("@Pwd", prefijoEmisor + "Pwd")).ToList

            ' Single throws unless exactly one loaded row ends in "Usuario" (and, next line,
            ' "Pwd"). So both credential rows must exist for the prefix.
            usuario = (From p As ConfiguracionModel In ConfiFact Where p.IdConfiguracion.EndsWith("Usuario") Select p.Valor).Single
            pwd = (From p As ConfiguracionModel In ConfiFact Where p.IdConfiguracion.EndsWith("Pwd") Select p.Valor).Single

            ' The stamping provider gets the emitter and receptor RFCs, the total and the UUID,
            ' with the emitter credentials. Only its Valido flag picks the success or failure
            ' path.
            Dim cancelacion As CancelacionModel = CFDI.CFDI.Cancelar(New FacturaPorCancelarModel() With {
                                .RFCEmisor = Factura.EmisorRFC,
                                .RFCReceptor = Factura.ReceptorRFC,
                                .Total = Factura.Total,
                                .UUID = Factura.UUID
                                }, usuario, pwd)


            If cancelacion.Valido Then
                Factura.AcuseCancelacion = cancelacion.AcuseCancelacion
                Factura.AcuseConsultaEstatus = cancelacion.AcuseConsultaEstatus
                Factura.IdStatus = "CAN"
                Factura.Sync = False

                ' The invoice is committed as canceled before the linked sales are touched. A
                ' later failure while updating the sales or the log still leaves it "CAN".
                _dbEntities.SaveChanges()

                ' A global invoice frees every linked sale for invoicing again. Types other than
                ' GLO and CLI change no sales.
                If Factura.IdTipoFactura = "GLO" Then
                    Dim VentasFactura = (From v As Venta In _dbEntities.Venta
                                         Join fv As FacturaVenta In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket
                                         Where fv.IdFactura = Factura.IdFactura Select v).ToList

                    For Each v In VentasFactura

                        v.Facturado = False
                        v.IdStatusFactura = "CAN"
                        v.Sync = False

                    Next
                    _dbEntities.SaveChanges()
                ElseIf Factura.IdTipoFactura = "CLI" Then
                    ' A customer invoice must link exactly one sale; Single throws otherwise,
                    ' after the invoice is already saved.
                    Dim VentaFactura = (From v As Venta In _dbEntities.Venta
                                        Join fv As FacturaVenta In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket
                                        Where fv.IdFactura = Factura.IdFactura
                                        Select v).Single

                    VentaFactura.Facturado = False
                    VentaFactura.IdStatusFactura = "CAN"
                    VentaFactura.Sync = False
                    _dbEntities.SaveChanges()
                End If

                Dim dLogCancelacion As New Log
                ' Equipo holds the invoice UUID here, not a device name.
                dLogCancelacion.Equipo = UUID
                ' The token is validated again with an empty message only to read the caller's IP
                ' and user for the log.
                dLogCancelacion.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                dLogCancelacion.Fecha = GlobalFunctions.MexicoTime(Now())
                dLogCancelacion.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                dLogCancelacion.TipoItem1 = "Factura"
                dLogCancelacion.Item1 = Factura.IdFactura

                dLogCancelacion.TipoItem2 = "Sucursal"
                dLogCancelacion.Item2 = Factura.Sucursal.IdAlmacen & " - " & Factura.Sucursal.Nombre

                If Factura.IdTipoFactura = "GLO" Then

                    dLogCancelacion.Detalle = "SE CANCELO UNA FACTURA GLOBAL"
                    dLogCancelacion.TipoItem3 = "Fecha"
                    dLogCancelacion.Item3 = GlobalFunctions.FechaMayusculasMinusculas(Factura.FechaInicial) & " - " & GlobalFunctions.FechaMayusculasMinusculas(Factura.FechaFinal)

                ElseIf Factura.IdTipoFactura = "CLI" Then

                    dLogCancelacion.Detalle = "SE CANCELO UNA FACTURA DE CLIENTE"
                    dLogCancelacion.TipoItem3 = "Ticket"
                    ' The log's third item is the single linked ticket, read again through
                    ' FacturaVenta.
                    dLogCancelacion.Item3 = (From fv As FacturaVenta In _dbEntities.FacturaVenta
                                             Where fv.IdFactura = Factura.IdFactura
                                             Select fv.Ticket).Single

                End If

                _dbEntities.Log.Add(dLogCancelacion)
                _dbEntities.SaveChanges()

                Return Request.CreateResponse(HttpStatusCode.OK, True)

            End If

            ' On a refused cancellation, IdStatus is left as it was and only the provider message
            ' is kept. The caller still gets 200, with that message in place of True.
            Factura.ErrorTimbrado = cancelacion.Msg
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(HttpStatusCode.OK, cancelacion.Msg)


        End Function
    End Class
End Namespace
