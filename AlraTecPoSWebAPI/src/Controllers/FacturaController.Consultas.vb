' Read-only invoicing lookups, each first checking the route token against the caller's IP through
' ValidateToken and answering 401 with a CreateError body when it fails. getFactura loads one
' invoice with parameterized SQL, fills its display text for dates and the payment filter, and
' attaches its linked sales. getVenta gets a sale through VentaController and, when asked, decides
' whether it may be invoiced. The two client endpoints hand their work to ClienteController. All
' lookups run synchronously against the controller's shared _dbEntities context or the helper
' controllers.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Partial Public Class FacturaController
    Inherits ApiController

    <HttpGet, Route("factura/getFactura/{idFactura}/{token}")>
    Public Function getFactura(<FromUri> ByVal idFactura As String, <FromUri> ByVal token As String) As HttpResponseMessage
        ' The same id is used for both the SQL parameter and the LINQ filter on linked sales.
        Dim idFacturaBuscada = idFactura

        ' strParams rebuilds the route text and is used only as context for CreateError bodies.
        Dim strParams = "factura/getFactura/" & idFacturaBuscada & "/" & token
        Dim ip = Web.HttpContext.Current.Request.UserHostAddress
        ' The Valido flag of the result alone picks the 200/404 path or the 401 response.
        Dim check = ValidateToken(token, True, ip)

        If check.Valido Then
            ' SqlQuery maps columns to FacturaModel properties by name, so the aliases must match
            ' property names; ISNULL makes a missing Sync read as 0. SucursalTxt joins two
            ' columns, for example "A1" and "Centro" give "A1 - Centro".
            Dim strQuery = "SELECT f.IdFactura, f.IdTipoFactura, f.Folio, f.IdCliente, 
                                    f.fecha as Fecha, f.FechaInicial, f.FechaFinal,
	                                f.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
                                    f.EmisorRazonSocial,
                                    f.ReceptorRazonSocial, f.ReceptorRFC,
	                                f.IdStatus, st.nombre as StatusTxt,
                                    f.Total, f.IdUsoCFDI, f.XMLFile, f.UUID,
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
                                WHERE f.IdFactura = @IdFactura"
            Dim listParams As New List(Of SqlParameter)
            ' Passing the id as a parameter keeps it out of the SQL text.
            listParams.Add(New SqlParameter("@IdFactura", idFacturaBuscada))
            ' When no row matches, the call gets a 404 response. The inner joins also drop an
            ' invoice whose status or branch row is missing.
            Dim resultDb = _dbEntities.Database.SqlQuery(Of FacturaModel)(strQuery, listParams.ToArray).SingleOrDefault
            If resultDb Is Nothing Then
                Return Request.CreateResponse(HttpStatusCode.NotFound, CreateError(HttpStatusCode.NotFound, strParams, "No existe la factura."))
            End If

            ' FechaTxt and FechaTxt2 are set for every invoice type here; the CLI branch sets the
            ' same value again, and only GLO overwrites FechaTxt2, so other types keep this
            ' default.
            resultDb.FechaTxt = DateToWebApp(resultDb.Fecha)
            resultDb.FechaTxt2 = FechaHoraMayusculasMinusculas(resultDb.Fecha)
            If resultDb.IdTipoFactura = "CLI" Then
                resultDb.FechaTxt2 = FechaHoraMayusculasMinusculas(resultDb.Fecha)
            ElseIf resultDb.IdTipoFactura = "GLO" Then
                ' A GLO invoice covers a period, so each bound gets its own text only when the
                ' column is not null.
                If resultDb.FechaInicial IsNot Nothing Then
                    resultDb.FechaInicialTxt = DateToWebApp(resultDb.FechaInicial.Value)
                    resultDb.FechaInicialTxt2 = FechaHoraMayusculasMinusculas(resultDb.FechaInicial)
                End If
                If resultDb.FechaFinal IsNot Nothing Then
                    resultDb.FechaFinalTxt = DateToWebApp(resultDb.FechaFinal.Value)
                    resultDb.FechaFinalTxt2 = FechaHoraMayusculasMinusculas(resultDb.FechaFinal)
                End If

                ' Period text: equal bounds give one date, different bounds give "start - end",
                ' and a missing bound on either side gives "-".
                If resultDb.FechaInicial IsNot Nothing AndAlso resultDb.FechaFinal IsNot Nothing Then
                    ' Both bounds are known to be non-null here, so the nullable comparison yields
                    ' a plain true or false.
                    If resultDb.FechaInicial = resultDb.FechaFinal Then
                        resultDb.FechaTxt2 = FechaMayusculasMinusculas(resultDb.FechaInicial)
                    Else
                        resultDb.FechaTxt2 = $"{FechaMayusculasMinusculas(resultDb.FechaInicial)} - {FechaMayusculasMinusculas(resultDb.FechaFinal)}"
                    End If
                Else
                    resultDb.FechaTxt2 = "-"
                End If
            End If

            ' Unmatched codes, including Nothing, leave TipoPagoFiltroTxt unset.
            Select Case resultDb.IdTipoPagoFiltro
                Case "all"
                    resultDb.TipoPagoFiltroTxt = "Todos"
                Case "EFE"
                    resultDb.TipoPagoFiltroTxt = "Efectivo"
                Case "TD"
                    resultDb.TipoPagoFiltroTxt = "Tarjeta de Débito"
                Case "TC"
                    resultDb.TipoPagoFiltroTxt = "Tarjeta de Crédito"
                Case "Mixto"
                    resultDb.TipoPagoFiltroTxt = "Mixto"
            End Select

            ' The linked sales come from a second query, projected in the query itself to
            ' FacturaVentaModel; an invoice with no sales gets an empty list.
            resultDb.AllVentas = (From v In _dbEntities.FacturaVenta
                                  Where v.IdFactura = idFacturaBuscada
                                  Select New FacturaVentaModel With
                                      {
                                          .IdFacturaVenta = v.IdFacturaVenta,
                                          .IdFactura = v.IdFactura,
                                          .IdVenta = v.IdVenta,
                                          .Ticket = v.Ticket,
                                          .IdTipoPagoFiltro = v.IdTipoPagoFiltro
                                      }).ToList()

            Return Request.CreateResponse(HttpStatusCode.OK, resultDb)
        Else
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, strParams, "El token es inválido"))
        End If
    End Function

    ''' <summary>
    ''' validar chooses between the invoicing checks and a plain lookup that only reports whether
    ''' the ticket exists.
    ''' </summary>
    <HttpGet, Route("factura/getVenta/{ticket}/{validar}/{token}")>
    Public Function getVenta(<FromUri> ByVal ticket As String, <FromUri> ByVal validar As Boolean, <FromUri> ByVal token As String) As HttpResponseMessage
        ' strParams leaves out the validar segment.
        Dim strParams = "factura/getVenta/" & ticket & "/" & token
        Dim ip = Web.HttpContext.Current.Request.UserHostAddress
        Dim check = ValidateToken(token, True, ip)

        If check.Valido Then
            Dim ventaCtrl = New VentaController()
            ' The lookup runs on a new VentaController instance rather than a query here.
            Dim resultDb = ventaCtrl.getVenta2(ticket)

            ' Checks run in order and the first match wins, so a Rappi sale that was also never
            ' collected reports the Rappi message. Each rejection replaces the sale with a new
            ' model holding only Ok = False and Msg, so no sale data reaches the caller.
            If validar Then
                If resultDb Is Nothing Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "No existe venta para ese # de ticket."}
                ElseIf resultDb.Uber = True Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "Los ventas realizadas por Uber Eats no pueden ser facturadas por este medio."}
                ElseIf resultDb.Rappi = True Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "Los ventas realizadas por Rappi no pueden ser facturadas por este medio."}
                ElseIf resultDb.Didi = True Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "Los ventas realizadas por Didi Food no pueden ser facturadas por este medio."}
                ElseIf resultDb.Cobrado = False Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "Los ventas que no fueron cobradas en mostrador no pueden ser facturadas por este medio."}
                ElseIf resultDb.Facturado Or resultDb.IdStatusFactura = "FAC" Then
                    resultDb = New VentaModel With {.Ok = False, .Msg = "Esta venta ya fue facturada."}
                Else
                    resultDb.Ok = True
                End If
            ElseIf resultDb Is Nothing Then
                ' Without validation, a missing ticket still gets the same not-found message.
                resultDb = New VentaModel With {.Ok = False, .Msg = "No existe venta para ese # de ticket."}
            Else
                resultDb.Ok = True
            End If

            ' Rejections also return 200; callers must read Ok and Msg to know the outcome.
            Return Request.CreateResponse(HttpStatusCode.OK, resultDb)
        Else
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, strParams, "El token es inválido"))
        End If
    End Function

    <HttpGet, Route("factura/getCliente/{idCliente}/{token}")>
    Public Function getCliente(<FromUri> ByVal idCliente As String, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim strParams = "factura/getCliente/" & idCliente & "/" & token
        Dim ip = Web.HttpContext.Current.Request.UserHostAddress
        Dim check = ValidateToken(token, True, ip)

        If check.Valido Then
            ' The literal route text "null" means no client, and an empty ClienteModel is returned
            ' with 200 instead of a lookup.
            If idCliente = "null" Then
                Dim cliente0 = New ClienteModel()
                Return Request.CreateResponse(HttpStatusCode.OK, cliente0)
            Else
                Dim clienteCtrl = New ClienteController()
                Dim cliente = clienteCtrl.getCliente(idCliente)
                ' Whatever getCliente returns is sent with 200; there is no not-found branch here.
                Return Request.CreateResponse(HttpStatusCode.OK, cliente)
            End If
        Else
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, strParams, "El token es inválido"))
        End If
    End Function

    <HttpGet, Route("factura/getAllClientes/{busquedaTxt}/{token}")>
    Public Function getAllClientes(<FromUri> ByVal busquedaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
        Dim strParams = "factura/getAllClientes/" & busquedaTxt & "/" & token
        Dim ip = Web.HttpContext.Current.Request.UserHostAddress
        Dim check = ValidateToken(token, True, ip)

        If check.Valido Then
            Dim clienteCtrl = New ClienteController()
            ' The one search text is passed as both arguments of getAllClientes2, and the result
            ' is sent unchanged with 200.
            Dim clientes = clienteCtrl.getAllClientes2(busquedaTxt, busquedaTxt)
            Return Request.CreateResponse(HttpStatusCode.OK, clientes)
        Else
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, strParams, "El token es inválido"))
        End If
    End Function

End Class
End Namespace
