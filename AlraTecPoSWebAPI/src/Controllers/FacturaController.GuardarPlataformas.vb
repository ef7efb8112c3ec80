' Handles a POST that invoices platform sales, grouped by branch, under one shared event number.
' After the token is checked, a process-wide lock makes the next event id be computed by one
' request at a time within this process. Each branch group then reads its emitter settings,
' creates a Factura through SaveFacturaPlataformas, links its sales through
' saveFacturaPlataformasVentas, and marks those sales invoiced before saving. The response returns
' the folios that were created.
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net
Imports System.Net.Http
Imports System.Data.Entity.Core.Objects
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports System.Transactions
Imports System.ServiceModel
Imports AlraTec.PoS.CFDI.FinkokService
Imports System.Data.SqlClient
Imports SKIA.FuncionesComunes.GlobalFunctions
Imports SKIA.PrintTicket.GlobalFunctions

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Shared by every request in this process. It guards the read-then-increment of
        ''' IdEventoFactura, which two requests could otherwise compute to the same value.
        ''' </summary>
        Private Shared ReadOnly _eventoFacturaLock As New Object()

        <System.Web.Http.HttpPost>
        <Route("factura/guardarPlataformas/{UUID}/{token}")>
        Public Async Function guardarPlataformas(<FromBody()> factura As FacturaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)
            Dim actionName As String = "factura/guardarPlataformas/" & UUID & "/" & token
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim vt = ValidateToken(token, True, ip)

            ' An invalid token ends the request with 401 before any database work is done.
            If Not vt.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, actionName, "El token es inválido"))
            End If

            Dim res As String = ""
            Dim folios As String = ""
            Dim idEvento As String = ""

            SyncLock _eventoFacturaLock

            ' Event ids start with the two-digit year in Mexico time, for example "24", so
            ' numbering restarts each year.
            Dim comienzaCon As String = MexicoTime(Now).ToString("yy")
            idEvento = (From f In _dbEntities.Factura
                     Where f.IdEventoFactura.StartsWith(comienzaCon)
                     Order By f.IdEventoFactura Descending
                     Select f.IdEventoFactura).FirstOrDefault
            ' With no id yet this year, the first id is the prefix plus "001", for example
            ' "24001". Otherwise the highest id found is parsed and incremented, so "24017"
            ' becomes "24018". A stored id that is not numeric makes Convert.ToInt32 throw.
            If idEvento Is Nothing Then
                idEvento = comienzaCon & "001"
            Else
                idEvento = (Convert.ToInt32(idEvento) + 1).ToString()
            End If

            ' Every branch group gets the same event id, so all invoices from one request share
            ' it.
            For Each sucursalVenta In factura.AllVentasPorSucursal
                sucursalVenta.IdEventoFactura = idEvento

                Dim prefixFacturaEmisor As String = (From c In _dbEntities.SucursalConfiguracion
                                                     Where c.IdSucursal = sucursalVenta.IdSucursal And c.IdConfiguracion = "FacturaEmisor"
                                                     Select c.Valor).SingleOrDefault
                ' A branch without the FacturaEmisor setting aborts the request with an exception.
                ' Groups handled earlier have already been saved by their own SaveChanges.
                If prefixFacturaEmisor Is Nothing Then
                    Throw New Exception("Error en los datos de configuración de la factura.")
                Else
                    prefixFacturaEmisor = "FacturaEmisor_" & prefixFacturaEmisor & "_"
                End If

                ' The fixed keys are read for every branch. The parameters name the
                ' emitter-specific keys, so a setting value X gives "FacturaEmisor_X_RFC".
                Dim qu As String = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (
                                    'FacturaPlataformasCliente', 'FacturaPlataformasRFC', 'FacturaPlataformasRazonSocial', 
                                    'FacturaPlataformasUsoCFDI', 
                                    'FacturaPlataformasClaveProducto', 'FacturaPlataformasClaveUnidad', 'FacturaPlataformasDescripcion',
                                    'FacturaPlataformasEmail1', 'FacturaPlataformasEmail2', 
									@RazonSocial, @RFC, @RegimenFiscal,
									@Domicilio, @CP, @Municipio, @Estado,
                                    @Usuario, @Pwd,
									'FacturaVersion', 'FacturaSerie', 'FacturaMoneda', 'FacturaTipoComprobante', 'FacturaMetodoDePago')"

                Dim configs As List(Of ConfiguracionModel) = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(qu,
                    New SqlParameter("@RazonSocial", prefixFacturaEmisor & "RazonSocial"),
                    New SqlParameter("@RFC", prefixFacturaEmisor & "RFC"),
                    New SqlParameter("@RegimenFiscal", prefixFacturaEmisor & "RegimenFiscal"),
                    New SqlParameter("@Domicilio", prefixFacturaEmisor & "Domicilio"),
                    New SqlParameter("@CP", prefixFacturaEmisor & "CP"),
                    New SqlParameter("@Municipio", prefixFacturaEmisor & "Municipio"),
                    New SqlParameter("@Estado", prefixFacturaEmisor & "Estado"),
                    New SqlParameter("@Usuario", prefixFacturaEmisor & "Usuario"),
                    New SqlParameter("@Pwd", prefixFacturaEmisor & "Pwd")).ToList()

                ' Distinct tickets avoid duplicate lookups. The matching sales are loaded in
                ' ticket order before being passed to the save helpers.
                Dim Tickets As List(Of String) = sucursalVenta.AllVentas.Select(Function(m) m.Ticket).Distinct().ToList()

                Dim ventas = _dbEntities.Venta.Where(Function(v) Tickets.Contains(v.Ticket)).OrderBy(Function(v) v.Ticket).Select(Function(v) v).ToList()
                Dim factPlataformas As Factura = SaveFacturaPlataformas(factura, sucursalVenta, configs, token)
                saveFacturaPlataformasVentas(factPlataformas, ventas, sucursalVenta)

                ' Folios are joined with ", ", for example "A10, B3" for two branches.
                If folios <> "" Then
                    folios &= ", "
                End If

                folios &= factPlataformas.Folio

                ' Each sale is flagged invoiced with status FAC and Sync cleared. The flagged
                ' sales are then saved together, once per branch.
                For Each venta In ventas
                    venta.Facturado = True
                    venta.IdStatusFactura = "FAC"
                    venta.Sync = False
                Next
                _dbEntities.SaveChanges()
            Next
            End SyncLock

            ' The status is 200 in both cases, so the caller reads the outcome from Ok and Msg.
            If res = "" Then
                Dim fm As New FacturaModel()
                fm.Ok = True
                fm.Msg = folios
                Return Request.CreateResponse(HttpStatusCode.OK, fm)
            Else
                Dim fm As New FacturaModel()
                fm.Ok = False
                fm.Msg = res
                Return Request.CreateResponse(HttpStatusCode.OK, fm)
            End If
        End Function

    End Class
End Namespace
