' Serves the platform-invoice part of the invoice controller. One endpoint lists invoices of type
' PLAT, filtered by platform, folio and date range. Another lists the platform types with their
' commissions, and a private helper rewrites an invoice's sale links. Both endpoints validate the
' token against the caller's IP before touching the database, and answer 401 with an error body
' otherwise. All database work goes through the shared _dbEntities context of the partial class.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Replaces every FacturaVenta link of the invoice with one link per sale in allVentas. The
        ''' old links are deleted and saved first, so new ids that reuse the same suffixes do not
        ''' collide with existing rows. An empty list leaves the invoice with no links at all.
        ''' </summary>
        Private Sub saveFacturaGlobalVentas(ByVal newFactura As Factura, allVentas As List(Of Venta))
            Dim allFacturasVentas = (From v In _dbEntities.FacturaVenta
                                     Where v.IdFactura = newFactura.IdFactura)

            _dbEntities.FacturaVenta.RemoveRange(allFacturasVentas)
            _dbEntities.SaveChanges()

            Dim ticketNum As Integer = 1
            For Each item In allVentas
                Dim facturaVenta As New FacturaVenta
                ' The id is the invoice id, a dash and a three-digit counter in list order; for
                ' invoice F10 the second sale gets F10-002. PadLeft pads but never truncates, so a
                ' thousandth sale gets a four-digit suffix.
                facturaVenta.IdFacturaVenta = newFactura.IdFactura & "-" & ticketNum.ToString.PadLeft(3, "0"c)
                facturaVenta.IdFactura = newFactura.IdFactura
                facturaVenta.IdVenta = item.IdVenta
                facturaVenta.Ticket = item.Ticket
                facturaVenta.IdTipoPagoFiltro = newFactura.IdTipoPagoFiltro
                facturaVenta.Sync = Nothing
                facturaVenta.FechaSync = Nothing
                _dbEntities.FacturaVenta.Add(facturaVenta)

                ticketNum += 1
            Next

            ' One save commits all the new links. The delete above was already committed by its
            ' own save, so a failure here leaves the invoice without links.
            _dbEntities.SaveChanges()
        End Sub

        <Route("factura/getAllFacturasPlataforma/{idPlataforma}/{folio}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        <HttpGet>
        Public Function getAllFacturasPlataforma(<FromUri> ByVal idPlataforma As String, <FromUri> ByVal folio As String, <FromUri> ByVal fechaInicioTxt As String, <FromUri> ByVal fechaFinTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            Dim response As HttpResponseMessage

            ' This path is used only to label error bodies returned to the caller.
            Dim currentMethodPath = "factura/getAllFacturasPlataforma/" & idPlataforma & "/" & folio & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token

            Dim remoteIpAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' The True flag and the caller's IP are handed to the shared validator, and only its
            ' Valido result decides the branch below.
            Dim tokenValido = GlobalFunctions.ValidateToken(token, True, remoteIpAddress)

            If Not tokenValido.Valido Then
                response = Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, currentMethodPath, "El token es inválido"))
            Else
                ' A dash marks an omitted URL segment. With both dates omitted and no folio, the
                ' range becomes the last 30 days through tomorrow in Mexico time. With a folio, it
                ' runs from 2021-01-01 through tomorrow so that older invoices can match.
                If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                    If folio = "-" Then
                        fechaInicioTxt = GlobalFunctions.MexicoTime(Now.AddDays(-30)).ToString("yyyy-MM-dd")
                        fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
                    Else
                        fechaInicioTxt = "2021-01-01"
                        fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
                    End If
                End If

                Dim parametros As New List(Of Object)

                Dim whereIdPlataforma = String.Empty
                ' The platform filter matches the single value passed, since the IN list holds
                ' just that one parameter.
                If idPlataforma <> "-" Then
                    whereIdPlataforma = " AND f.IdTipoPlataforma IN (@idPlataforma) "
                    parametros.Add(New SqlParameter("@idPlataforma", idPlataforma))
                End If

                Dim whereFolio As String = String.Empty
                If folio <> "-" Then
                    ' The folio is matched as a substring through a parameter, so its text is not
                    ' spliced into the SQL.
                    whereFolio = " AND f.folio LIKE '%' + @folio + '%' "
                    parametros.Add(New SqlParameter("@folio", folio))
                End If

                ' Both date parameters are always added, even when the date clause below is
                ' omitted. The clause appears only if neither date is a dash, which after the
                ' defaults above fails only when exactly one was given. For example, start
                ' 2024-01-01 with end "-" applies no date filter.
                parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
                parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))

                Dim sSQL As String
                ' Only PLAT invoices whose status is not ERR are returned, ordered newest date
                ' first and then by id descending. The left join keeps invoices without a matching
                ' platform, leaving their platform name null. IdTipoPlataforma is selected twice
                ' so both model properties get filled, and a null Sync comes back as 0.
                sSQL = "SELECT f.IdFactura, f.IdTipoFactura, f.Folio, f.IdCliente," & vbCrLf &
                       "                                    f.Fecha, f.FechaInicial, f.FechaFinal," & vbCrLf &
                       "                                    f.EmisorRazonSocial," & vbCrLf &
                       "                                    f.ReceptorRazonSocial, f.ReceptorRFC," & vbCrLf &
                       "                                    f.ReceptorEmail, f.ReceptorEmail2," & vbCrLf &
                       vbTab & "                                f.IdStatus, st.nombre as StatusTxt," & vbCrLf &
                       "                                    f.fechaTransferencia, f.referenciaBancaria," & vbCrLf &
                       "                                    f.Total, f.IdUsoCFDI, f.XMLFile, f.UUID," & vbCrLf &
                       "                                    f.SAPDeliveryNoteDocNum," & vbCrLf &
                       "                                    f.SAPInvoiceDocNum," & vbCrLf &
                       "                                    f.SAPIncomingPaymentDocNum," & vbCrLf &
                       "                                    f.SAPCreditNoteDocNum," & vbCrLf &
                       "                                    f.SAPReturnsDocNum," & vbCrLf &
                       "                                    f.IdTipoPlataforma, f.IdTipoPlataforma as IdPlataforma, tp.Nombre AS NombrePlataforma," & vbCrLf &
                       "                                    ISNULL(f.Sync, 0) as Sync" & vbCrLf &
                       "                                FROM factura f" & vbCrLf &
                       "                                    JOIN Status st ON f.IdStatus = st.IdStatus" & vbCrLf &
                       "                                    LEFT JOIN TipoPlataforma tp ON f.IdTipoPlataforma = tp.IdTipoPlataforma" & vbCrLf &
                       "                                WHERE f.IdStatus <> 'ERR'" & vbCrLf &
                       "                                    AND f.IdTipoFactura = 'PLAT' " & whereIdPlataforma & " " & whereFolio & " " & IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, f.fecha) >= @fechaInicio " & vbCrLf &
                       "                                          AND convert(date, f.fecha) <= @fechaFin ", "") & vbCrLf &
                       "                                ORDER BY convert(date, f.fecha) DESC, f.IdFactura DESC "
                ' Columns map by name onto FacturaModel, so any renamed column in the query must
                ' match a property name.
                Dim list = _dbEntities.Database.SqlQuery(Of FacturaModel)(sSQL, parametros.ToArray).ToList

                For Each cfdiFactura In list
                    ' Each date is given two text forms by the shared formatters. Optional dates
                    ' that are null keep their text fields unset.
                    cfdiFactura.FechaTxt = GlobalFunctions.DateToWebApp(cfdiFactura.Fecha)
                    cfdiFactura.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(cfdiFactura.Fecha)
                    If cfdiFactura.FechaInicial.HasValue Then
                        cfdiFactura.FechaInicialTxt = GlobalFunctions.DateToWebApp(cfdiFactura.FechaInicial.Value)
                        cfdiFactura.FechaInicialTxt2 = GlobalFunctions.FechaMayusculasMinusculas(cfdiFactura.FechaInicial)
                    End If
                    If cfdiFactura.FechaFinal.HasValue Then
                        cfdiFactura.FechaFinalTxt = GlobalFunctions.DateToWebApp(cfdiFactura.FechaFinal.Value)
                        cfdiFactura.FechaFinalTxt2 = GlobalFunctions.FechaMayusculasMinusculas(cfdiFactura.FechaFinal)
                    End If
                    If cfdiFactura.FechaTransferencia.HasValue Then
                        cfdiFactura.FechaTransferenciaTxt = GlobalFunctions.DateToWebApp(cfdiFactura.FechaTransferencia.Value)
                        cfdiFactura.FechaTransferenciaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(cfdiFactura.FechaTransferencia)
                    End If
                    ' A separate query per invoice loads its sale links, so the number of database
                    ' round trips grows with the number of invoices listed.
                    cfdiFactura.AllVentas = (From v In _dbEntities.FacturaVenta
                                             Where v.IdFactura = cfdiFactura.IdFactura
                                             Select New FacturaVentaModel With {.IdFacturaVenta = v.IdFacturaVenta, .IdFactura = v.IdFactura, .IdVenta = v.IdVenta, .Ticket = v.Ticket, .IdTipoPagoFiltro = v.IdTipoPagoFiltro}).ToList
                Next

                response = Request.CreateResponse(HttpStatusCode.OK, list)
            End If

            Return response
        End Function

        <Route("factura/getAllPlataformas/{token}")>
        <HttpGet>
        Function getAllPlataformas(<FromUri> ByVal token As String) As HttpResponseMessage
            Dim response As HttpResponseMessage

            Dim currentMethodPath = "factura/getAllPlataformas/" & token

            Dim remoteIpAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenValido = GlobalFunctions.ValidateToken(token, True, remoteIpAddress)

            If Not tokenValido.Valido Then
                response = Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, currentMethodPath, "El token es inválido"))
            Else
                ' The whole TipoPlataforma table is loaded unfiltered and unordered, then
                ' projected to models carrying the id, the name and both commission fields.
                Dim list As List(Of TipoPlataforma) = _dbEntities.TipoPlataforma.ToList
                Dim resp = (From p In list
                            Select New TipoPlataformaModel With {.IdTipoPlataforma = p.IdTipoPlataforma, .Nombre = p.Nombre, .ComisionPT = p.ComisionPT, .ComisionCV = p.ComisionCV}).ToList
                response = Request.CreateResponse(HttpStatusCode.OK, resp)
            End If

            Return response
        End Function
    End Class
End Namespace
