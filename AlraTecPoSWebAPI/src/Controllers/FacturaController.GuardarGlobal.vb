' Creates a global invoice that covers many sales, has it stamped as CFDI 3.3 or 4.0, and records
' the outcome. The flow runs in order: check the token, work out the emitter's configuration key
' prefix, and load the configuration rows in one query. It then creates the invoice with
' SaveFacturaGlobal, picks and attaches the sales, builds the XML, and calls the stamping service.
' On success it flags the sales, stores the stamp data, emails the invoice, optionally calls an
' external web service, and writes a log row. Every step shares the controller's _dbEntities
' context.
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Xml 'leer xml
Imports System.Net.Http.Headers
Imports System.Xml.Serialization
Imports AlraTec.PoS.CFDI
Imports SKIA.FuncionesComunes.v14
Imports Flurl.Http

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The UUID path segment is not an invoice UUID; apart from the error route, it is only
        ''' written to the log's Equipo field.
        ''' </summary>
        <Web.Http.HttpPost, Web.Http.Route("factura/guardarGlobal/{UUID}/{token}")>
        Async Function guardarGlobal(<Web.Http.FromBody()> factura As FacturaSaveModel, <Web.Http.FromUri()> UUID As String, <Web.Http.FromUri()> token As String) As Task(Of HttpResponseMessage)
            ' Used only in the error payload of the unauthorized response.
            Dim route As String = "factura/guardarGlobal/" & UUID & "/" & token

            Dim TokenResult As TokenModel
            ' The caller's IP is passed to ValidateToken along with the True flag.
            Dim ips As String = HttpContext.Current.Request.UserHostAddress

            TokenResult = GlobalFunctions.ValidateToken(token, True, ips)
            If TokenResult.Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, route, "El token es inválido"))
            End If

            Dim FechaInicial = GlobalFunctions.DateFromWebApp(factura.FechaInicialTxt)
            Dim FechaFinal = GlobalFunctions.DateFromWebApp(factura.FechaFinalTxt)
            FechaFinal.AddDays(1)

            'Obtener Datos de la factura
            Dim IdSucursal As String = ""
            Dim CFDIPrefix As String = ""
            ' A central server uses a fixed prefix; a branch server builds it from its own
            ' FacturaEmisor setting, e.g. "X" gives "FacturaEmisor_X_", so keys like
            ' "FacturaEmisor_X_RFC". If neither setting is on, the prefix and IdSucursal stay
            ' empty.
            If (My.Settings.ServidorCentral) Then
                CFDIPrefix = "FacturaEmisor_PLS_"
            ElseIf (My.Settings.ServidorSucursal) Then
                ' Takes the first active branch row; with no rows, IdSucursal becomes Nothing.
                IdSucursal = (From a In _dbEntities.SucursalActiva Select IdSucursalActiva = a.IdSucursal).FirstOrDefault
                ' SingleOrDefault throws if the branch has more than one FacturaEmisor row.
                CFDIPrefix = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = IdSucursal And c.IdConfiguracion = "FacturaEmisor" Select c.Valor).SingleOrDefault
                If CFDIPrefix Is Nothing Then
                    Throw New Exception("Error en los datos de configuración de la factura.")
                End If
                CFDIPrefix = "FacturaEmisor_" + CFDIPrefix + "_"
            End If

            ' Fetches the global-invoice settings together with the emitter keys built from the
            ' prefix; the resulting list feeds the save step and both XML generators.
            Dim sqlQuery As String = "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (
                                    'FacturaGlobalCliente', 'FacturaGlobalRazonSocial', 'FacturaGlobalRFC', 
                                    'FacturaGlobalClaveProducto', 'FacturaGlobalClaveUnidad', 'FacturaGlobalDescripcion',
									'" & CFDIPrefix & "RazonSocial', '" & CFDIPrefix & "RFC', '" & CFDIPrefix & "RegimenFiscal',
									'" & CFDIPrefix & "Domicilio', '" & CFDIPrefix & "CP', '" & CFDIPrefix & "Municipio', '" & CFDIPrefix & "Estado',
                                    '" & CFDIPrefix & "Usuario', '" & CFDIPrefix & "Pwd',
									'FacturaVersion', 'FacturaSerie', 'FacturaMoneda', 'FacturaTipoComprobante', 'FacturaMetodoDePago')"

            Dim Configuracion = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sqlQuery).ToList

            ' Factura1's later property changes are persisted only through
            ' _dbEntities.SaveChanges, so it must belong to that same context.
            Dim Factura1 = SaveFacturaGlobal(factura, IdSucursal, Configuracion, True, token)


            'Traer Todos las ventas
            Dim IdVentas As New List(Of Integer)
            ' With the "Mixto" filter, only rows marked "TOTAL" are taken; otherwise, every row
            ' not marked "TOTAL". Distinct drops repeated sale ids: rows
            ' {1,TOTAL},{1,EFECTIVO},{2,TOTAL} give [1,2] for Mixto and [1] otherwise.
            If factura.IdTipoPagoFiltro = "Mixto" Then
                IdVentas = factura.AllVentas.Where(Function(x) x.IdTipoPagoFiltro = "TOTAL").Select(Function(x) x.IdVenta).Distinct.ToList
            Else
                IdVentas = factura.AllVentas.Where(Function(x) x.IdTipoPagoFiltro <> "TOTAL").Select(Function(x) x.IdVenta).Distinct.ToList
            End If

            ' Ordered by Ticket, so both the saved links and the XML list the sales in ticket
            ' order; an empty id list yields no sales.
            Dim VentasFactura = (From v In _dbEntities.Venta Where IdVentas.Contains(v.IdVenta) Order By v.Ticket Select v).ToList

            Call saveFacturaGlobalVentas(Factura1, VentasFactura)

            'GENERAR ARCHIVO XML
            Dim filename As String = "cfdi." + Factura1.Folio + "." + Now().ToString("yyyyMMdd.HHmmss")
            Dim cfdipath As String = System.Web.HttpContext.Current.Server.MapPath("~/cfdi")
            ' Single throws if the key is missing or duplicated, so incomplete emitter credentials
            ' stop the request before stamping.
            Dim Usuario As String = (From c In Configuracion Where c.IdConfiguracion = CFDIPrefix & "Usuario" Select c.Valor).Single
            Dim Pwd As String = (From c In Configuracion Where c.IdConfiguracion = CFDIPrefix & "Pwd" Select c.Valor).Single

            ' Looks up the version by the request's IdSucursal rather than the one derived above;
            ' defaults to "3.3" when unset.
            Dim VersionCFDI As String = (From c In _dbEntities.SucursalConfiguracion Where c.IdConfiguracion = "FacturaVersionSucursal" AndAlso c.IdSucursal = factura.IdSucursal Select c.Valor).FirstOrDefault
            If VersionCFDI Is Nothing Then VersionCFDI = "3.3"

            ' Declared as Object, so Valido, UUID and the other members are read late-bound; any
            ' version other than "3.3" or "4.0" leaves a bare Object, and reading Valido throws.
            Dim TimbradoResponse = New Object
            If VersionCFDI = "3.3" Then
                Dim comp = generarXMLComprobanteGlobal(Factura1, VentasFactura, Configuracion) 'Factura1, Ventas, Configuracion

                Dim info = generarXMLInfoAdicionalGlobal(Factura1, Configuracion) 'factura, configuracion 
                TimbradoResponse = CFDI.CFDI.Timbrar(comp, info, cfdipath, filename, Usuario, Pwd)
            ElseIf VersionCFDI = "4.0" Then
                Dim comp = generarXMLComprobanteGlobal_v4(Factura1, VentasFactura, Configuracion)
                Dim info = generarXMLInfoAdicionalGlobal_v4(Factura1, Configuracion)
                TimbradoResponse = CFDI_v4.CFDI_v4.Timbrar(comp, info, cfdipath, filename, Usuario, Pwd)
            End If

            ' On success, the sale flags are committed first and the stamp data second, in two
            ' separate SaveChanges calls.
            If TimbradoResponse.Valido Then
                For Each ventaTmp In VentasFactura
                    ventaTmp.Facturado = True
                    ventaTmp.IdStatusFactura = "FAC"
                    ' Sync False marks each sale as changed.
                    ventaTmp.Sync = False
                Next

                _dbEntities.SaveChanges()

                Factura1.FechaTimbrado = TimbradoResponse.FechaTimbrado
                Factura1.XMLFile = filename
                Factura1.UUID = TimbradoResponse.UUID
                Factura1.SelloCFD = TimbradoResponse.SelloCFD

                ' Resets the invoice's sync state after stamping.
                Factura1.Sync = Nothing
                Factura1.IdSync = 1
                _dbEntities.SaveChanges()

                Dim LogDetalle As String = "SE GUARDO/TIMBRO UNA FACTURA GLOBAL"

                ' A failed email does not abort the request; its message goes into the log detail
                ' instead.
                Try
                    LogDetalle = LogDetalle & " >> Email: " + Me.EnviarEmail(Factura1.IdFactura)
                Catch ex As Exception
                    LogDetalle = LogDetalle & " >> Email: " + ex.Message
                End Try

                ' Runs only on the central server with the setting enabled. Two sequential GETs,
                ' for the invoice and then the payment, each with a 600-second timeout; their
                ' results are unused. A failure throws after the stamp is saved and skips the log
                ' row.
                If My.Settings.SAPEnabled And My.Settings.ServidorCentral Then 'SERVIDOR CENTRAL SOLO
                    Dim url As String = My.Settings.SAPWebService + "/invoice/global/save/" + Factura1.IdFactura + "/" + token
                    Dim result = Await url _
                        .WithTimeout(600) _
                        .GetJsonAsync(Of String)()

                    url = My.Settings.SAPWebService + "/payment/global/save/" + Factura1.IdFactura + "/" + token
                    result = Await url _
                        .WithTimeout(600) _
                        .GetJsonAsync(Of String)()
                End If

                Dim Log As New Log
                Log.Equipo = UUID
                ' The IP and user are taken from a second token validation that uses the False
                ' flag and an empty IP.
                Log.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                Log.Fecha = GlobalFunctions.MexicoTime(Now())
                Log.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                Log.TipoItem1 = "Factura"
                Log.Item1 = Factura1.Folio
                Log.TipoItem2 = "Sucursal"
                Log.Item2 = Factura1.IdSucursal
                Log.TipoItem3 = "Fecha"
                ' Stores the invoice's date range as formatted text.
                Log.Item3 = GlobalFunctions.FechaMayusculasMinusculas(Factura1.FechaInicial) & " - " & GlobalFunctions.FechaMayusculasMinusculas(Factura1.FechaFinal)
                Log.Detalle = LogDetalle
                _dbEntities.Log.Add(Log)
                _dbEntities.SaveChanges()

                ' Returns the reloaded invoice rather than the request model.
                Dim FacturaResult = getFactura2(Factura1.IdFactura)
                Return Request.CreateResponse(HttpStatusCode.OK, FacturaResult)

            Else
                ' On a stamping failure, the invoice is kept with status "ERR" and the error text;
                ' the sales stay unflagged. The response is still HTTP 200, so callers must check
                ' Ok.
                Factura1.IdStatus = "ERR"
                Factura1.ErrorTimbrado = TimbradoResponse.Msg
                _dbEntities.SaveChanges()
                Dim response = New FacturaModel
                response.Ok = False
                response.Msg = TimbradoResponse.Msg
                Return Request.CreateResponse(HttpStatusCode.OK, response)
            End If
        End Function
    End Class
End Namespace
