' Receives one branch's batch of invoices and their links to sales tickets, upserts them into the
' central database and drives an ERP web service for branches of type PLS. Each invoice gets its
' own context: it first checks that every linked ticket already exists for the branch, then copies
' the posted fields, saves, and upserts each FacturaVenta link, calling the ERP per sale for CLI
' invoices. New invoices also get their base64 XML and PDF written under ~/cfdi and, for GLO
' invoices, delivery notes, a global invoice and a global payment; cancelled invoices already
' stored get ERP cancellations instead. Log rows go through the controller's shared _dbEntities
' context, and a LogSync row is stamped only when the whole loop finishes.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http

Imports System.Data.Entity.Validation
Imports System.Data.Entity

Imports System.IO

Imports AlraTec.PoS.ClassLibrary

Imports AlraTec.FuncionesComunes
Imports AlraTec.PoS.WebAPI.Models

Imports System.Web
Imports Flurl.Http

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        ''' <summary>
        ''' Upserts each posted invoice and its sale links, then runs the ERP steps for the branch.
        ''' Every outcome except a bad token answers 202 Accepted, so callers must read the body.
        ''' "OK" means every invoice finished. Any other text is an error or an ERP reply, and
        ''' invoices after that point in the batch were not processed; or it names an invoice whose
        ''' sales have not arrived yet, which alone was skipped.
        ''' </summary>
        <Http.HttpPost, Http.HttpOptions> _
        <Route("sync/updateFacturas/{idSucursal}/{token}")>
        Public Async Function updateFacturas(<FromBody()> allItems As AllFacturasSyncModel2, <FromUri> idSucursal As String, <FromUri> token As String) As Task(Of HttpResponseMessage)
            ' The body is checked before the token, so a missing or unbindable body answers 202
            ' with a fixed text and no token check or log entry happens.
            If (Not allItems Is Nothing) Then
                ' Used only as the request label inside the 401 error model.
                Dim _msg As String = "sync/updateFacturas/" & idSucursal & "/" & token

                ' The caller's address is read from HttpContext.Current here, before any Await,
                ' and reused for every log row written later in the request.
                Dim ip As String = HttpContext.Current.Request.UserHostAddress
                ' A token that fails validation ends the request with 401 and an ErrorModel; this
                ' is the one non-202 answer the method builds itself.
                If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, _msg, "El token es inválido"))

                ' Starts as "OK" and is only ever replaced by a skip message, never reset; if
                ' invoices 5 and 9 are both skipped, the reply names 9 even though 5 was skipped
                ' too.
                Dim ok = "OK"


                ' Single throws when the route's branch id matches no row or more than one, so the
                ' branch must exist on this server before it can sync.
                Dim sucursal As Sucursal = (From s In _dbEntities.Sucursal
                                            Where s.IdSucursal = idSucursal).Single

                ' Every exception from here on, including database, base64 and ERP errors without
                ' their own catch, becomes a 202 whose body is whatever LogError returns.
                Try
                    'Actualizar Facturas
                    For Each factura In allItems.AllFacturas
                        ' True only when no row with this IdFactura exists yet; it decides whether
                        ' the ERP create or cancel steps run, whether files are written and
                        ' whether the "Nueva" log is added.
                        Dim _isInsert = False
                        ' A fresh context per invoice keeps each invoice's tracked entities
                        ' separate; Using disposes it at the end of the pass and also on Continue
                        ' For or an early Return.
                        Using _dbEntities2 As AlraTecPoSEntities = New AlraTecPoSEntities
                        ' An invoice linked to a ticket this server does not have yet for the branch
                        ' is not stored; the reply is not OK, so the branch sends it again later.
                        If allItems.AllVentas.Any(Function(fv) fv.IdFactura = factura.IdFactura AndAlso Not _dbEntities2.Venta.Any(Function(v) v.Ticket = fv.Ticket And v.IdSucursal = idSucursal)) Then
                            ok = "No existe la venta de la factura " & factura.IdFactura
                            Continue For
                        End If
                        'Validar si Factura Existe
                        Dim _factura As Factura = (From p In _dbEntities2.Factura Where p.IdFactura = factura.IdFactura).SingleOrDefault
                        ' SingleOrDefault returns Nothing when the invoice is new and throws if
                        ' the table holds two rows with the same IdFactura.
                        If _factura Is Nothing Then
                            _isInsert = True
                            _factura = New Factura
                            _factura.FechaCreacion = GlobalFunctions.DateTimeFromWebApp(factura.FechaCreacionTxt)
                            _factura.UsuarioCreacion = factura.UsuarioCreacion
                            _dbEntities2.Factura.Add(_factura)
                        End If

                        ' The posted model is treated as the authority: every field below is
                        ' copied on both insert and update, so an update overwrites stored values
                        ' even when the branch sends Nothing for them.
                        With _factura
                            ' The key comes from the branch, so inserts keep the branch's
                            ' IdFactura and updates assign the same value back.
                            .IdFactura = factura.IdFactura
                            ' Dates travel as text fields ending in Txt and are turned into dates
                            ' by GlobalFunctions.DateTimeFromWebApp.
                            .Fecha = GlobalFunctions.DateTimeFromWebApp(factura.FechaTxt)
                            .Folio = factura.Folio
                            .IdTipoFactura = factura.IdTipoFactura
                            ' The stored branch comes from the posted invoice, not from the
                            ' route's idSucursal used for the ticket lookups.
                            .IdSucursal = factura.IdSucursal
                            .IdTipoPagoFiltro = factura.IdTipoPagoFiltro
                            .IdStatus = factura.IdStatus

                            .FechaInicial = GlobalFunctions.DateTimeFromWebApp(factura.FechaInicialTxt)
                            .FechaFinal = GlobalFunctions.DateTimeFromWebApp(factura.FechaFinalTxt)
                            .IdCliente = factura.IdCliente

                            .ReceptorRazonSocial = factura.ReceptorRazonSocial
                            .ReceptorRFC = factura.ReceptorRFC
                            .ReceptorRegimenFiscal = factura.ReceptorRegimenFiscal
                            .ReceptorIdPais = factura.ReceptorIdPais
                            .ReceptorIdEstado = factura.ReceptorIdEstado
                            .ReceptorIdMunicipio = factura.ReceptorIdMunicipio
                            .ReceptorDireccion = factura.ReceptorDireccion
                            .ReceptorNumeroExterior = factura.ReceptorNumeroExterior
                            .ReceptorNumeroInterior = factura.ReceptorNumeroInterior
                            .ReceptorColonia = factura.ReceptorColonia
                            .ReceptorIdColonia = factura.ReceptorIdColonia
                            .ReceptorCodigoPostal = factura.ReceptorCodigoPostal
                            .ReceptorEmail = factura.ReceptorEmail
                            .ReceptorEmail2 = factura.ReceptorEmail2
                            .ReceptorEmail3 = factura.ReceptorEmail3
                            .ReceptorEmail4 = factura.ReceptorEmail4
                            .ReceptorEmail5 = factura.ReceptorEmail5


                            .Version = factura.Version
                            .IdUsoCFDI = factura.IdUsoCFDI
                            .Serie = factura.Serie

                            .TipoDeComprobante = factura.TipoDeComprobante
                            .IdTipoPago = factura.IdTipoPago
                            .IdMetodoPago = factura.IdMetodoPago
                            .IdFormaPago = factura.IdFormaPago
                            .IdMoneda = factura.IdMoneda

                            .NoCertificado = factura.NoCertificado
                            .Certificado = factura.Certificado
                            .LugarExpedicion = factura.LugarExpedicion

                            .EmisorRazonSocial = factura.EmisorRazonSocial
                            .EmisorRFC = factura.EmisorRFC
                            .EmisorRegimenFiscal = factura.EmisorRegimenFiscal

                            .SubTotal = factura.SubTotal
                            .Descuento = factura.Descuento
                            .Total = factura.Total
                            .TotalImpuestosTrasladados = factura.TotalImpuestosTrasladados
                            .IVATasa = factura.IVATasa
                            .IVAImporte = factura.IVAImporte
                            .IEPSTasa = factura.IEPSTasa
                            .IEPSImporte = factura.IEPSImporte

                            .TimbreVersion = factura.TimbreVersion
                            .XMLFile = factura.XMLFile
                            ' From here to the error field, values are written only when posted
                            ' non-null; a resend without a UUID, for example, leaves the stored
                            ' UUID and stamp data untouched.
                            If (Not factura.UUID Is Nothing) Then .UUID = factura.UUID
                            If Not factura.FechaTimbradoTxt Is Nothing Then .FechaTimbrado = GlobalFunctions.DateTimeFromWebApp(factura.FechaTimbradoTxt)
                            If Not factura.RFCProvCertif Is Nothing Then .RFCProvCertif = factura.RFCProvCertif
                            If Not factura.SelloCFD Is Nothing Then .SelloCFD = factura.SelloCFD
                            If Not factura.AcuseCancelacion Is Nothing Then .AcuseCancelacion = factura.AcuseCancelacion
                            If Not factura.AcuseConsultaEstatus Is Nothing Then .AcuseConsultaEstatus = factura.AcuseConsultaEstatus
                            If Not factura.ErrorTimbrado Is Nothing Then .ErrorTimbrado = factura.ErrorTimbrado

                            .IdTipoPlataforma = factura.IdTipoPlataforma
                            .IdAlmacen = factura.IdAlmacen
                            ' Unlike the other dates, this one is copied as posted without text
                            ' conversion.
                            .FechaTransferencia = factura.FechaTransferencia
                            .ReferenciaBancaria = factura.ReferenciaBancaria
                            .IdEventoFactura = factura.IdEventoFactura

                            'Comisiones
                            .ComisionPT = factura.ComisionPT
                            ' Commission totals are copied as the branch computed them; nothing
                            ' here recomputes or checks them against SubTotal or Total.
                            .ComisionCV = factura.ComisionCV
                            .SubTotalSinComisiones = factura.SubTotalSinComisiones
                            .DescuentoSinComisiones = factura.DescuentoSinComisiones
                            .IVAImporteSinComisiones = factura.IVAImporteSinComisiones
                            .IEPSImporteSinComisiones = factura.IEPSImporteSinComisiones
                            .TotalImpuestosTrasladadosSinComisiones = factura.TotalImpuestosTrasladadosSinComisiones
                            .TotalSinComisiones = factura.TotalSinComisiones

                            .Periodicidad = factura.Periodicidad
                            .Meses = factura.Meses
                            .Año = factura.Año

                            ' Creation date and user are reassigned on every pass, so an update
                            ' replaces them with whatever the branch sends.
                            .FechaCreacion = GlobalFunctions.DateTimeFromWebApp(factura.FechaCreacionTxt)
                            .UsuarioCreacion = factura.UsuarioCreacion
                            .FechaEdicion = GlobalFunctions.DateTimeFromWebApp(factura.FechaEdicionTxt)
                            .UsuarioEdicion = factura.UsuarioEdicion

                            ' FechaSync uses the server's Now, while the log rows below use
                            ' GlobalFunctions.MexicoTime(Now).
                            .Sync = True
                            .FechaSync = Now
                        End With

                        ' The invoice is committed before its links, and this commit is not undone
                        ' if a later ERP step returns early, so a resend reaches the update path.
                        _dbEntities2.SaveChanges()

                        'Actualizar Ventas a Facturar
                        Dim ventas As List(Of FacturaVentaSyncModel) = (From v In allItems.AllVentas Where v.IdFactura = factura.IdFactura).ToList()
                        ' A sale in the batch belongs to this invoice when its link names the
                        ' invoice's IdFactura. An invoice with no such sales skips this loop and,
                        ' with it, the customer-invoice ERP steps.
                        For Each item In ventas
                            ' The guard at the top of the pass ran the same Ticket and branch test
                            ' on this context, so a match exists here; duplicates would make
                            ' SingleOrDefault throw.
                            Dim venta As Venta = (From v In _dbEntities2.Venta Where v.Ticket = item.Ticket And v.IdSucursal = idSucursal).SingleOrDefault

                            ' Links are upserted by the branch-assigned IdFacturaVenta, so
                            ' resending the same link updates it rather than adding a second one.
                            Dim _facturaVenta As FacturaVenta = (From a In _dbEntities2.FacturaVenta Where a.IdFacturaVenta = item.IdFacturaVenta).SingleOrDefault
                            If _facturaVenta Is Nothing Then
                                _facturaVenta = New FacturaVenta
                                _dbEntities2.FacturaVenta.Add(_facturaVenta)
                            End If

                            With _facturaVenta
                                .IdFacturaVenta = item.IdFacturaVenta
                                .IdFactura = item.IdFactura
                                ' IdVenta is taken from the server's own Venta row found by
                                ' ticket, not from the posted link.
                                .IdVenta = venta.IdVenta
                                .Ticket = item.Ticket
                                .IdTipoPagoFiltro = item.IdTipoPagoFiltro
                                .Sync = True
                                .FechaSync = Now
                            End With

                            ' Each link is saved on its own, so links handled before a failing ERP
                            ' call stay stored.
                            _dbEntities2.SaveChanges()

                            ' One "Guardar" log is written per linked sale, so an invoice with
                            ' three sales writes three rows all naming the same invoice.
                            Dim iLog0 As New Log
                            ' Equipo takes the IP field that ValidateToken reports for the token,
                            ' while IP below holds the request address; the token is validated
                            ' again for each field.
                            iLog0.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                            iLog0.IP = ip
                            iLog0.Fecha = GlobalFunctions.MexicoTime(Now)
                            iLog0.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                            iLog0.TipoItem1 = "Sync"
                            iLog0.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                            iLog0.TipoItem2 = "Factura"
                            iLog0.Item2 = _factura.IdFactura
                            iLog0.Detalle = "SYNC: Factura >> Guardar"
                            ' Logs go through the shared _dbEntities context and are saved at
                            ' once, independent of the per-invoice context.
                            _dbEntities.Log.Add(iLog0)
                            _dbEntities.SaveChanges()

                            ' An invoice in ERR status skips the ERP calls for this sale and moves
                            ' to the next one; file writing and the later logs still happen.
                            If _factura.IdStatus = "ERR" Then
                                Continue For
                            End If


                            ' New invoices create ERP documents; invoices already stored can only
                            ' trigger cancellations below.
                            If _isInsert Then
                                ' All four checks must hold: the ERP is enabled, this server is
                                ' the central one, the branch type is PLS and the invoice type is
                                ' CLI.
                                If My.Settings.SAPEnabled And My.Settings.ServidorCentral And sucursal.IdTipoSucursal = "PLS" AndAlso _factura.IdTipoFactura = "CLI" Then
                                    'GRABA CANCELACION DE DELIVERY NOTE
                                    If Not (venta.SAPDeliveryNoteDocEntry Is Nothing OrElse venta.SAPDeliveryNoteDocEntry = "") Then
                                        ' A sale that already has a delivery note has it cancelled
                                        ' first; the order is cancel delivery note, save invoice,
                                        ' then save payment, all keyed by ticket.
                                        Dim deliveryNotesAPI_Cancel As String = My.Settings.SAPWebService & "/deliveryNotes/cancel/" & venta.Ticket
                                        Try
                                            ' Each ERP call is a GET to SAPWebService plus the
                                            ' path, the ticket and the token, with a 600-second
                                            ' Flurl timeout, and the JSON body is read as a
                                            ' string.
                                            Dim result = Await (deliveryNotesAPI_Cancel & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                            Dim _result_S As String = result
                                            ' Only "true" or "false", in any case, let processing
                                            ' continue; any other text ends the whole request with
                                            ' 202 and that text, leaving later sales and invoices
                                            ' unprocessed.
                                            If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI_Cancel & " >> " & _result_S)
                                        Catch ex As Exception
                                            ' Timeouts, error status codes and unreadable bodies
                                            ' land here and end the request with the URL and
                                            ' LogError's text.
                                            Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI_Cancel & " >> " & LogError(ex))
                                        End Try
                                    End If

                                    'GRABA INVOICE
                                    Dim deliveryNotesAPI As String = My.Settings.SAPWebService & "/invoice/ventaMostrador/save/" & venta.Ticket
                                    Try
                                        Dim result = Await (deliveryNotesAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI & " >> " & _result_S)
                                    Catch ex As Exception
                                        Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI & " >> " & LogError(ex))
                                    End Try

                                    'GRABA PAYMENT
                                    Dim paymentsAPI As String = My.Settings.SAPWebService & "/payment/ventaMostrador/save/" & venta.Ticket
                                    Try
                                        Dim result = Await (paymentsAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI & " >> " & _result_S)
                                    Catch ex As Exception
                                        Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI & " >> " & LogError(ex))
                                    End Try
                                End If

                            Else
                                ' Only a stored CLI invoice now in CAN status reaches the ERP; the
                                ' order mirrors the insert path in reverse: cancel payment, cancel
                                ' invoice, then save a delivery note again.
                                If My.Settings.SAPEnabled And My.Settings.ServidorCentral And sucursal.IdTipoSucursal = "PLS" And _factura.IdStatus = "CAN" AndAlso _factura.IdTipoFactura = "CLI" Then
                                    'GRABA CANCELACION DE PAYMENT
                                    Dim paymentsAPI_Cancel As String = My.Settings.SAPWebService & "/payment/ventaMostrador/cancel/" & venta.Ticket
                                    Try
                                        Dim result = Await (paymentsAPI_Cancel & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI_Cancel & " >> " & _result_S)
                                    Catch ex As Exception
                                        Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI_Cancel & " >> " & LogError(ex))
                                    End Try

                                    'GRABA CANCELACION DE INVOICE
                                    Dim invoiceAPI_Cancel As String = My.Settings.SAPWebService & "/invoice/ventaMostrador/cancel/" & venta.Ticket
                                    Try
                                        Dim result = Await (invoiceAPI_Cancel & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI_Cancel & " >> " & _result_S)
                                    Catch ex As Exception
                                        Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI_Cancel & " >> " & LogError(ex))
                                    End Try

                                    'GRABA DELIVERY NOTE
                                    Dim deliveryNotesAPI As String = My.Settings.SAPWebService & "/deliveryNotes/save/" & venta.Ticket
                                    Try
                                        Dim result = Await (deliveryNotesAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI & " >> " & _result_S)
                                    Catch ex As Exception
                                        Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI & " >> " & LogError(ex))
                                    End Try
                                End If
                            End If
                        Next

                        ' Files are written only for new invoices; an update never rewrites or
                        ' deletes them.
                        If _isInsert Then
                            ' The XML and PDF both live in the site's ~/cfdi folder.
                            Dim _pathCfdi As String = System.Web.Hosting.HostingEnvironment.MapPath("~/cfdi")
                            ' The base is normalized to end in exactly one separator, so the
                            ' prefix test below cannot match a sibling folder such as cfdi2.
                            Dim _baseCfdi As String = Path.GetFullPath(_pathCfdi).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                            ' XMLAsBytes holds base64 text; FromBase64String throws on malformed
                            ' input, which the outer catch turns into a 202 and stops the batch.
                            If Not factura.XMLAsBytes Is Nothing Then
                                ' Both files are named from XMLFile, differing only by extension;
                                ' a name such as ..\x resolves outside the base, fails StartsWith
                                ' and nothing is written, while an existing file at a valid path
                                ' is overwritten.
                                Dim _xmlPath As String = Path.GetFullPath(_pathCfdi & "\" & factura.XMLFile & ".xml")
                                If _xmlPath.StartsWith(_baseCfdi, StringComparison.OrdinalIgnoreCase) Then File.WriteAllBytes(_xmlPath, Convert.FromBase64String(factura.XMLAsBytes))
                            End If
                            If Not factura.PDFAsBytes Is Nothing Then
                                Dim _pdfPath As String = Path.GetFullPath(_pathCfdi & "\" & factura.XMLFile & ".pdf")
                                If _pdfPath.StartsWith(_baseCfdi, StringComparison.OrdinalIgnoreCase) Then File.WriteAllBytes(_pdfPath, Convert.FromBase64String(factura.PDFAsBytes))
                            End If

                        End If

                        ' This "Factura Global >> Nueva" log is written for every new invoice,
                        ' whatever its type.
                        If _isInsert Then
                            Dim iLog1 As New Log
                            iLog1.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                            iLog1.IP = ip
                            iLog1.Fecha = GlobalFunctions.MexicoTime(Now)
                            iLog1.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                            iLog1.TipoItem1 = "Sync"
                            iLog1.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                            iLog1.TipoItem2 = "Factura"
                            iLog1.Item2 = _factura.IdFactura
                            iLog1.Detalle = "SYNC: Factura Global >> Nueva >> ok"
                            _dbEntities.Log.Add(iLog1)
                            _dbEntities.SaveChanges()


                            '------------------------------------------------------------
                            'INICIA INTEGRACION CON SAP FACTURAS GLOBALES
                            '------------------------------------------------------------
                            If My.Settings.SAPEnabled And My.Settings.ServidorCentral And sucursal.IdTipoSucursal = "PLS" And _factura.IdTipoFactura = "GLO" Then
                                'ACTUALIZA VENTAS
                                Dim ventas_New = (From v In _dbEntities.Venta
                                                  Join fv In _dbEntities.FacturaVenta On v.Ticket Equals fv.Ticket
                                                  Where fv.IdFactura = _factura.IdFactura
                                                  Select v).ToList

                                ' The query runs on _dbEntities and sees links committed moments
                                ' ago through the per-invoice context; the join matches sales to
                                ' links by ticket only.
                                For Each venta_New In ventas_New
                                    ' Only sales with neither a delivery note DocEntry nor DocNum
                                    ' get one created, so sales that already have a note are left
                                    ' alone.
                                    If (venta_New.SAPDeliveryNoteDocEntry Is Nothing AndAlso venta_New.SAPDeliveryNoteDocNum Is Nothing) Then
                                        Dim deliveryNotesAPI As String = My.Settings.SAPWebService & "/deliveryNotes/save/" & venta_New.Ticket
                                        ' This call has no Try of its own, so a failure here
                                        ' reaches the outer catch and the reply carries only
                                        ' LogError's text without the URL.
                                        Dim result = Await (deliveryNotesAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                        Dim _result_S As String = result
                                        If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, deliveryNotesAPI & " >> " & _result_S)
                                    End If
                                Next

                                ' The global invoice and payment are keyed by IdFactura rather
                                ' than by ticket.
                                Dim invoiceAPI As String = My.Settings.SAPWebService & "/invoice/global/save/" & _factura.IdFactura
                                Try
                                    Dim result = Await (invoiceAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                    Dim _result_S As String = result
                                    ' A reply other than true or false returns before any log row;
                                    ' only success or an exception is logged for this step.
                                    If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI & " >> " & _result_S)

                                    Dim iLog_SAP1 As New Log
                                    iLog_SAP1.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                                    iLog_SAP1.IP = ip
                                    iLog_SAP1.Fecha = GlobalFunctions.MexicoTime(Now)
                                    iLog_SAP1.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                                    iLog_SAP1.TipoItem1 = "Sync"
                                    iLog_SAP1.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                                    iLog_SAP1.TipoItem2 = "Factura"
                                    iLog_SAP1.Item2 = _factura.IdFactura
                                    iLog_SAP1.Detalle = "SYNC: Factura Global >> Invoice >> " & invoiceAPI & " >> ok"
                                    _dbEntities.Log.Add(iLog_SAP1)
                                    _dbEntities.SaveChanges()
                                Catch ex As Exception
                                    ' A failed call is logged as err with LogError's text and then
                                    ' ends the request, so the payment step below never runs.
                                    Dim iLog_SAP1 As New Log
                                    iLog_SAP1.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                                    iLog_SAP1.IP = ip
                                    iLog_SAP1.Fecha = GlobalFunctions.MexicoTime(Now)
                                    iLog_SAP1.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                                    iLog_SAP1.TipoItem1 = "Sync"
                                    iLog_SAP1.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                                    iLog_SAP1.TipoItem2 = "Factura"
                                    iLog_SAP1.Item2 = _factura.IdFactura
                                    iLog_SAP1.Detalle = "SYNC: Factura Global >> Invoice >> " & invoiceAPI & " >> err >> " & LogError(ex)
                                    _dbEntities.Log.Add(iLog_SAP1)
                                    _dbEntities.SaveChanges()

                                    Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI & " >> " & LogError(ex))
                                End Try


                                ' The global payment is posted only after the global invoice step
                                ' succeeded.
                                Dim paymentsAPI As String = My.Settings.SAPWebService & "/payment/global/save/" & _factura.IdFactura
                                Try
                                    Dim result = Await (paymentsAPI & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                    Dim _result_S As String = result
                                    If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI & " >> " & _result_S)

                                    Dim iLog_SAP1 As New Log
                                    iLog_SAP1.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                                    iLog_SAP1.IP = ip
                                    iLog_SAP1.Fecha = GlobalFunctions.MexicoTime(Now)
                                    iLog_SAP1.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                                    iLog_SAP1.TipoItem1 = "Sync"
                                    iLog_SAP1.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                                    iLog_SAP1.TipoItem2 = "Factura"
                                    iLog_SAP1.Item2 = _factura.IdFactura
                                    iLog_SAP1.Detalle = "SYNC: Factura Global >> payment >> " & paymentsAPI & " >> Ok "
                                    _dbEntities.Log.Add(iLog_SAP1)
                                    _dbEntities.SaveChanges()
                                Catch ex As Exception
                                    Dim iLog_SAP1 As New Log
                                    iLog_SAP1.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                                    iLog_SAP1.IP = ip
                                    iLog_SAP1.Fecha = GlobalFunctions.MexicoTime(Now)
                                    iLog_SAP1.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                                    iLog_SAP1.TipoItem1 = "Sync"
                                    iLog_SAP1.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                                    iLog_SAP1.TipoItem2 = "Factura"
                                    iLog_SAP1.Item2 = _factura.IdFactura
                                    iLog_SAP1.Detalle = "SYNC: Factura Global >> payment >> " & paymentsAPI & " >> err >> " & LogError(ex)
                                    _dbEntities.Log.Add(iLog_SAP1)
                                    _dbEntities.SaveChanges()

                                    Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI & " >> " & LogError(ex))
                                End Try
                            End If

                        Else
                            ' A stored GLO invoice in CAN status cancels its payment and then its
                            ' invoice; unlike the CLI path, no delivery notes are saved again.
                            If My.Settings.SAPEnabled And My.Settings.ServidorCentral And sucursal.IdTipoSucursal = "PLS" And _factura.IdTipoFactura = "GLO" And _factura.IdStatus = "CAN" Then
                                'GRABA CANCELACION DE PAYMENT
                                Dim paymentsAPI_Cancel As String = My.Settings.SAPWebService & "/payment/global/cancel/" & _factura.IdFactura
                                Try
                                    Dim result = Await (paymentsAPI_Cancel & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                    Dim _result_S As String = result
                                    If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI_Cancel & " >> " & _result_S)
                                Catch ex As Exception
                                    Return Request.CreateResponse(HttpStatusCode.Accepted, paymentsAPI_Cancel & " >> " & LogError(ex))
                                End Try

                                'GRABA CANCELACION DE INVOICE
                                Dim invoiceAPI_Cancel As String = My.Settings.SAPWebService & "/invoice/global/cancel/" & _factura.IdFactura
                                Try
                                    Dim result = Await (invoiceAPI_Cancel & "/" & token).WithTimeout(600).GetJsonAsync(Of String)()
                                    Dim _result_S As String = result
                                    If _result_S.ToLower <> "true" AndAlso _result_S.ToLower <> "false" Then Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI_Cancel & " >> " & _result_S)
                                Catch ex As Exception
                                    Return Request.CreateResponse(HttpStatusCode.Accepted, invoiceAPI_Cancel & " >> " & LogError(ex))
                                End Try
                            End If
                        End If
                        End Using
                    Next


                    'Actualizar fecha de LogSync
                    Dim LogSync As LogSync = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "SendFactura").FirstOrDefault
                    ' Reached only when every invoice finished or was skipped; FirstOrDefault
                    ' picks the first row if the branch has several SendFactura rows.
                    If LogSync Is Nothing Then
                        LogSync = New LogSync
                        _dbEntities.LogSync.Add(LogSync)
                    End If
                    LogSync.IdSucursal = idSucursal
                    ' Records when this branch's last batch completed, in the time returned by
                    ' GlobalFunctions.MexicoTime.
                    LogSync.Fecha = GlobalFunctions.MexicoTime(Now)
                    LogSync.Item = "SendFactura"
                    _dbEntities.SaveChanges()

                    ' One summary log per completed batch, without the invoice fields the
                    ' per-invoice logs carry.
                    Dim iLog As New Log
                    iLog.Equipo = GlobalFunctions.ValidateToken(token, False, "").IP
                    iLog.IP = ip
                    iLog.Fecha = GlobalFunctions.MexicoTime(Now)
                    iLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    iLog.TipoItem1 = "Sync"
                    iLog.Item1 = "Sucursal: " & sucursal.IdSucursal & " - " & sucursal.Nombre
                    iLog.Detalle = "SYNC: Factura"
                    _dbEntities.Log.Add(iLog)
                    _dbEntities.SaveChanges()

                    ' Answers "OK", or the last skip message if some invoice's sales had not
                    ' arrived.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, ok)
                Catch ex As Exception
                    ' Any failure not answered earlier ends here; invoices and links already saved
                    ' by earlier passes stay in the database.
                    Return Request.CreateResponse(HttpStatusCode.Accepted, LogError(ex))
                End Try
            Else
                ' Reached when the body did not bind, for example an empty request.
                Return Request.CreateResponse(HttpStatusCode.Accepted, "allItems is Nothing")
            End If
        End Function
    End Class
End Namespace
