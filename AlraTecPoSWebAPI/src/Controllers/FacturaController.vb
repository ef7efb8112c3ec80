' Lists invoices for a web client after checking the caller's token. Each filter arrives as a
' required URL segment, where "-" (or "all" for some) means "not set". One action builds a
' parameterised SQL string step by step from those segments, runs it through the Entity Framework
' context and then fills display text on each row. A separate early-return query lists branches
' lacking a global invoice. The user's allowed branches are read from the same context before the
' main query runs.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

        ''' <summary>
        ''' Created once per controller instance and used for the user lookup, both raw SQL queries
        ''' and the per-invoice sales lookups.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities

        Public Sub New()
            _dbEntities = New AlraTecPoSEntities()
        End Sub

        ''' <summary>
        ''' Every route segment is required, so callers send "-" for unused text filters and "all"
        ''' for errorTxt or idTipoPago to skip them.
        ''' </summary>
        <HttpGet>
        <Route("factura/getAllFacturas/{idTipo}/{idSucursal}/{folio}/{ticket}/{idTipoPago}/{fechaInicioTxt}/{fechaFinTxt}/{errorTxt}/{token}")>
        Public Function getAllFacturas(
            <FromUri> idTipo As String,
            <FromUri> idSucursal As String,
            <FromUri> folio As String,
            <FromUri> ticket As String, 'venta
            <FromUri> idTipoPago As String,
            <FromUri> fechaInicioTxt As String,
            <FromUri> fechaFinTxt As String,
            <FromUri> errorTxt As String,
            <FromUri> token As String) As HttpResponseMessage

            ' Used only as the path reported in the unauthorized error body.
            Dim url As String = "factura/getAllFacturas/" & idTipo & "/" & idSucursal & "/" & ticket & "/" & idTipoPago & "/" & folio & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & errorTxt & "/" & token
            Dim clientIpAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            ' The IdUsuario returned here is needed later to find which branches the caller may
            ' see.
            Dim validation = GlobalFunctions.ValidateToken(token, True, clientIpAddress)

            If (Not validation.Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized,
                    GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            ' Collects SqlParameter objects in the same order the filter fragments are appended,
            ' so the final query can be run with every value bound rather than concatenated.
            Dim parametros As New List(Of Object)

            Dim filtro As String = String.Empty
            If idTipo <> "-" Then
                filtro &= " AND f.idTipoFactura = @idTipo "
                parametros.Add(New SqlParameter("@idTipo", idTipo))
            End If

            ' When both dates are omitted, a search without folio covers today to tomorrow in
            ' Mexico time. A folio search starts from a fixed early date instead, so older
            ' invoices can still match. If only one date is "-", neither default applies and the
            ' date clause below is left out.
            If fechaInicioTxt = "-" And fechaFinTxt = "-" Then
                If folio = "-" Then
                    fechaInicioTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
                    fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
                Else
                    fechaInicioTxt = "2021-01-01"
                    fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
                End If
            End If

            Dim filtroSuc As String = String.Empty
            ' "-" and "000" both mean all branches, narrowed to the user's comma-separated
            ' Sucursales list. Single throws unless exactly one user row matches.
            If idSucursal = "-" Or idSucursal = "000" Then
                Dim sucursales = (From u In _dbEntities.Usuario
                                  Where u.IdUsuario = validation.IdUsuario
                                  Select s = u.Sucursales).Single()

                ' A list containing "000", or no list at all, leaves filtroSuc empty so every
                ' branch is returned.
                If sucursales IsNot Nothing AndAlso Not sucursales.Split(","c).Contains("000") Then
                    ' The literal 'x-x' seeds the IN list so each parameter can be prefixed with a
                    ' comma; "A,B" becomes IN ('x-x',@suc0,@suc1).
                    filtroSuc = " AND f.IdSucursal IN ('x-x'"
                    Dim suc() As String = sucursales.Split(",")
                    For i = 0 To suc.Length - 1
                        filtroSuc &= ",@suc" & i
                        parametros.Add(New SqlParameter("@suc" & i, suc(i)))
                    Next

                    filtroSuc &= ") "
                End If
            Else
                filtroSuc &= " AND f.IdSucursal IN (@idSucursal) "
                parametros.Add(New SqlParameter("@idSucursal", idSucursal))
            End If

            Dim filtroFolio As String = String.Empty
            If folio <> "-" Then
                ' Substring match: folio "12" finds "A120" and "312".
                filtroFolio = " AND f.folio LIKE '%' + @folio + '%' "
                parametros.Add(New SqlParameter("@folio", folio))
            End If
            Dim filtroTicket As String = String.Empty
            If ticket <> "-" Then
                ' Keeps an invoice if any of its linked FacturaVenta rows has a ticket containing
                ' the given text.
                filtroTicket &= " AND EXISTS (SELECT 1 FROM FacturaVenta v WHERE v.IdFactura = f.IdFactura AND v.Ticket LIKE '%' + @ticket + '%') "
                parametros.Add(New SqlParameter("@ticket", ticket))
            End If
            Dim filtroError As String = String.Empty
            ' "SAP" keeps only PLS-type branches missing an invoice or incoming-payment document
            ' number. "SF" switches to a separate report. Any other value adds no filter.
            If errorTxt <> "all" Then
                If errorTxt = "SAP" Then
                    filtroError = " AND suc.IdTipoSucursal = 'PLS' AND (f.SAPInvoiceDocNum IS NULL or f.SAPIncomingPaymentDocNum IS NULL)"
                ElseIf errorTxt = "SF" Then
                    ' Builds one synthetic row per active branch with no GLO invoice dated inside
                    ' the range, marked with IdFactura 'SF'.
                    Dim sqlx As String = "SELECT 'SF' as IdFactura, 'GLO' as IdTipoFactura,
                                                '-' as Folio, convert(date, @fechaInicio) as fecha,
	                                            suc.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt
                                            FROM sucursal suc 
                                            WHERE suc.IdStatus = 'A' AND
	                                            suc.IdSucursal NOT IN
	                                            (SELECT f.IdSucursal 
                                                FROM Factura f
	                                            WHERE f.IdTipoFactura = 'GLO' 
                                                AND convert(date, f.fecha) >= @fechaInicio 
                                                      AND convert(date, f.fecha) <= @fechaFin) 
                                            ORDER BY suc.IdAlmacen, suc.IdSucursal"

                    ' Binds its own date pair. The type, branch, folio and ticket filters gathered
                    ' so far are not applied to this result.
                    Dim ltsDocsX As List(Of FacturaModel) = _dbEntities.Database.SqlQuery(Of FacturaModel)(sqlx,
                        New SqlParameter("@fechaInicio", fechaInicioTxt),
                        New SqlParameter("@fechaFin", fechaFinTxt)).ToList()
                    For Each item In ltsDocsX
                        item.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(item.Fecha)
                    Next
                    Return Request.CreateResponse(HttpStatusCode.OK, ltsDocsX)
                End If
            End If

            ' Added even when the date clause is omitted; unused parameters do not change the
            ' query.
            parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
            parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))

            ' ERR invoices are always excluded. The four OR cases match an invoice if its date
            ' falls in the range, its period starts in the range, or its period spans either end.
            ' A global invoice covering days 5 to 11 matches a search for days 10 to 12 through
            ' the third case. Column aliases must match FacturaModel property names for SqlQuery
            ' to map them.
            Dim sql As String = "SELECT f.IdFactura, f.IdTipoFactura, f.Folio, f.IdCliente,
                                    f.Fecha, f.FechaInicial, f.FechaFinal,
	                                f.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
                                    f.EmisorRazonSocial,
                                    f.ReceptorRazonSocial, f.ReceptorRFC,
                                    f.ReceptorEmail, f.ReceptorEmail2,
	                                f.IdStatus, st.nombre as StatusTxt,
                                    f.Total, f.IdUsoCFDI, f.XMLFile, f.UUID,
                                    f.Periodicidad, f.Meses, f.Año, cast(version as varchar) as Version,
                                    f.SAPDeliveryNoteDocNum,
                                    f.SAPInvoiceDocNum,
                                    f.SAPIncomingPaymentDocNum,
                                    f.SAPCreditNoteDocNum,
                                    f.SAPReturnsDocNum,
                                    f.IdTipoPagoFiltro,
                                    ISNULL(f.Sync, 0) as Sync
                                FROM factura f
                                    JOIN Status st ON f.IdStatus = st.IdStatus
	                                JOIN Sucursal suc ON f.IdSucursal = suc.IdSucursal
                                WHERE f.IdStatus <> 'ERR'
                                    " & filtro & " " & filtroSuc & " " & filtroFolio & " " & filtroTicket & " " & filtroError &
                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                    " AND (
                                            (convert(date, f.fecha) >= @fechaInicio AND convert(date, f.fecha) <= @fechaFin )
                                            OR
                                            (convert(date, f.fechaInicial) >= @fechaInicio AND convert(date, f.fechaInicial) <= @fechaFin) 
                                            OR
                                            (convert(date, f.fechaInicial) <= @fechaInicio AND convert(date, f.fechaFinal) >= @fechaInicio) 
                                             OR
                                            (convert(date, f.fechaInicial) <= @fechaFin AND convert(date, f.fechaFinal) >= @fechaFin) 
                                          )",
                                "") &
                                "
                                ORDER BY convert(date, f.fecha) DESC, suc.IdAlmacen, suc.Nombre, f.IdFactura "

            Dim lstDocs As List(Of FacturaModel) = _dbEntities.Database.SqlQuery(Of FacturaModel)(sql, parametros.ToArray()).ToList()

            For Each itm In lstDocs
                ' Customer invoices (CLI) get date and time text. Global invoices (GLO) get their
                ' period as text. Other types keep FechaTxt2 unset.
                itm.FechaTxt = GlobalFunctions.DateToWebApp(itm.Fecha)
                If itm.IdTipoFactura = "CLI" Then
                    itm.FechaTxt2 = GlobalFunctions.FechaHoraMayusculasMinusculas(itm.Fecha)
                ElseIf itm.IdTipoFactura = "GLO" Then
                    If itm.FechaInicial IsNot Nothing Then
                        itm.FechaInicialTxt = GlobalFunctions.DateToWebApp(itm.FechaInicial)
                        itm.FechaInicialTxt2 = GlobalFunctions.FechaHoraMayusculasMinusculas(itm.FechaInicial)
                    End If
                    If itm.FechaFinal IsNot Nothing Then
                        itm.FechaFinalTxt = GlobalFunctions.DateToWebApp(itm.FechaFinal)
                        itm.FechaFinalTxt2 = GlobalFunctions.FechaHoraMayusculasMinusculas(itm.FechaFinal)
                    End If
                    If itm.FechaInicial IsNot Nothing AndAlso itm.FechaFinal IsNot Nothing Then
                        ' A one-day period shows a single date; otherwise "start - end". A missing
                        ' bound gives "-".
                        If itm.FechaInicial = itm.FechaFinal Then
                            itm.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(itm.FechaInicial)
                        Else
                            itm.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(itm.FechaInicial) & " - " & GlobalFunctions.FechaMayusculasMinusculas(itm.FechaFinal)
                        End If
                    Else
                        itm.FechaTxt2 = "-"
                    End If
                End If

                If itm.IdTipoPagoFiltro IsNot Nothing Then
                    ' Codes outside these five leave TipoPagoFiltroTxt empty.
                    Select Case itm.IdTipoPagoFiltro
                        Case "all"
                            itm.TipoPagoFiltroTxt = "Todos"
                        Case "EFE"
                            itm.TipoPagoFiltroTxt = "Efectivo"
                        Case "TD"
                            itm.TipoPagoFiltroTxt = "Tarjeta de Débito"
                        Case "TC"
                            itm.TipoPagoFiltroTxt = "Tarjeta de Crédito"
                        Case "Mixto"
                            itm.TipoPagoFiltroTxt = "Mixto"
                    End Select
                End If

                ' Runs one query per invoice. The loaded sales are what the payment-type filter
                ' below inspects.
                itm.AllVentas = (From v In _dbEntities.FacturaVenta
                                 Where v.IdFactura = itm.IdFactura
                                 Select New FacturaVentaModel With {.IdFacturaVenta = v.IdFacturaVenta, .IdFactura = v.IdFactura, .IdVenta = v.IdVenta, .Ticket = v.Ticket, .IdTipoPagoFiltro = v.IdTipoPagoFiltro}).ToList()

                ' The SQL cast turns the version into text, and "4" is shown as "4.0".
                If itm.Version = "4" Then
                    itm.Version = "4.0"
                End If
            Next

            ' Filtering happens in memory after loading. Invoices whose IdFactura lacks "VA-PE"
            ' always pass. Those containing it pass only if a linked sale has the requested
            ' payment type. The re-sort uses date then IdFactura, so the SQL ordering by warehouse
            ' and branch is lost here.
            If idTipoPago <> "all" And idTipoPago <> "-" Then
                lstDocs = lstDocs.Where(Function(a) Not a.IdFactura.Contains("VA-PE") OrElse a.AllVentas.FirstOrDefault(Function(x) x.IdTipoPagoFiltro = idTipoPago) IsNot Nothing).OrderByDescending(Function(a) a.Fecha).ThenBy(Function(a) a.IdFactura).Select(Function(a) a).ToList()
            End If

            Return Request.CreateResponse(HttpStatusCode.OK, lstDocs)
        End Function

    End Class
End Namespace
