' Invoices a sale and stamps it. It checks the caller's token and loads the sale and the client,
' then reads the issuer settings and stores the invoice records. The generated XML goes to the 3.3
' or 4.0 stamping library, chosen per branch. On success it records the stamp data, marks the sale
' invoiced, tries to print a ticket and mail the invoice, writes a log row and returns the saved
' invoice. On failure it flags both the invoice and the sale with "ERR". EnviarEmail is the
' mailing step and can also be called on its own for any stamped invoice.
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

        ' Database context.

#Region "Facturar"

        <HttpPost()>
        <Route("factura/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody()> factura As FacturaSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            ' qs only rebuilds the route text for the error body; the token is checked against the
            ' caller's IP, and a failure returns 401 before any database work.
            Dim qs As String = "factura/guardar/" & UUID & "/" & token
            Dim IP As String = HttpContext.Current.Request.UserHostAddress
            If ValidateToken(token, True, IP).Valido = False Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, qs, "El token es inválido"))

            ' Only the first entry of AllVentas picks the sale, so an empty list throws here;
            ' Single also throws unless exactly one sale matches.
            Dim idVenta = factura.AllVentas(0).IdVenta
            Dim Venta = (From v In _dbEntities.Venta Where v.IdVenta = idVenta Select v).Single()

            Dim Productos = (From p In _dbEntities.VentaProducto Where p.IdVenta = Venta.IdVenta Select p).ToList()

            ' The client must exist exactly once, or Single throws.
            Dim Cliente = (From c In _dbEntities.Cliente Where c.IdCliente = factura.IdCliente Select c).Single()
            Dim idSucursal As String = ""
            Dim prefijoconfig As String = ""

            ' Only a branch server that is not central reads its issuer settings under a
            ' per-branch prefix: a FacturaEmisor value "A" turns "RFC" into "FacturaEmisor_A_RFC".
            ' Otherwise prefijoconfig stays empty and the plain keys are read.
            If Not My.Settings.ServidorCentral AndAlso My.Settings.ServidorSucursal Then
                idSucursal = (From a In _dbEntities.SucursalActiva Select IdSucursalActiva = a.IdSucursal).FirstOrDefault()
                prefijoconfig = (From c In _dbEntities.SucursalConfiguracion Where c.IdSucursal = idSucursal And c.IdConfiguracion = "FacturaEmisor" Select c.Valor).SingleOrDefault()
                If prefijoconfig Is Nothing Then Throw New Exception("Error en los datos de configuración de la factura.")
                prefijoconfig = "FacturaEmisor_" & prefijoconfig & "_"
            End If

            ' The nine issuer keys are passed as @p0 to @p8, in the order given to SqlQuery below;
            ' the five shared invoice keys are literals and are never prefixed.
            Dim sqlconfig As String =
                "SELECT * 
								FROM Configuracion 
								WHERE IdConfiguracion in (
									@p0, @p1, @p2,
									@p3, @p4, @p5, @p6,
                                    @p7, @p8,
									'FacturaVersion', 'FacturaSerie', 'FacturaMoneda', 'FacturaTipoComprobante', 'FacturaMetodoDePago')"
            Dim Configuraciones = _dbEntities.Database.SqlQuery(Of ConfiguracionModel)(sqlconfig,
                prefijoconfig & "RazonSocial", prefijoconfig & "RFC", prefijoconfig & "RegimenFiscal",
                prefijoconfig & "Domicilio", prefijoconfig & "CP", prefijoconfig & "Municipio", prefijoconfig & "Estado",
                prefijoconfig & "Usuario", prefijoconfig & "Pwd").ToList()

            ' A regimen sent in the request overwrites the client's and sets Sync to Nothing. It
            ' is saved at once, so it stays changed even if stamping later fails.
            If factura.ReceptorRegimenFiscal IsNot Nothing Then
                Cliente.IdRegimenFiscal = factura.ReceptorRegimenFiscal
                Cliente.Sync = Nothing
                _dbEntities.SaveChanges()
            End If

            ' Both invoice writes happen before stamping, so the records exist either way; the
            ' failure branch below marks the same XMLFact object.
            Dim XMLFact = saveFactura(factura, Cliente, Venta, idSucursal, Configuraciones, token)
            saveFacturaVentas(factura, XMLFact)

            ' The base file name without extension, for example folio 125 gives
            ' "cfdi.125.yyyyMMdd.HHmmss"; EnviarEmail later appends ".xml" or ".pdf".
            Dim XMLFile = "cfdi." & XMLFact.Folio & "." & Now.ToString("yyyyMMdd.HHmmss")
            Dim MapPath = HttpContext.Current.Server.MapPath("~/cfdi")

            ' Exactly one loaded setting must end in "Usuario" and exactly one in "Pwd"; a missing
            ' or duplicate one makes Single throw.
            Dim UsuarioEmisor = Configuraciones.Where(Function(p) p.IdConfiguracion.EndsWith("Usuario")).Select(Function(p) p.Valor).Single()
            Dim PasswordEmisor = Configuraciones.Where(Function(p) p.IdConfiguracion.EndsWith("Pwd")).Select(Function(p) p.Valor).Single()

            ' The version is read for the request's IdSucursal, not for idSucursal above, and
            ' defaults to "3.3". Any value other than "3.3" or "4.0" skips stamping and leaves
            ' resp as a fresh TimbradoModel.
            Dim VersionRemoto As String = (From c In _dbEntities.SucursalConfiguracion Where c.IdConfiguracion = "FacturaVersionSucursal" AndAlso c.IdSucursal = factura.IdSucursal Select c.Valor).FirstOrDefault()
            If VersionRemoto Is Nothing Then VersionRemoto = "3.3"

            Dim resp = New CFDI.TimbradoModel()
            If VersionRemoto = "3.3" Then
                Dim XMLComprobante = generarXMLComprobante(XMLFact)
                Dim InfoAdicional = generarXMLInfoAdicional(XMLFact)

                resp = CFDI.CFDI.Timbrar(XMLComprobante, InfoAdicional, MapPath, XMLFile, UsuarioEmisor, PasswordEmisor)
            ElseIf VersionRemoto = "4.0" Then
                Dim XMLComprobante = generarXMLComprobante_v4(XMLFact)
                Dim InfoAdicional = generarXMLInfoAdicional_v4(XMLFact)

                Dim resp_v4 = CFDI_v4.CFDI_v4.Timbrar(XMLComprobante, InfoAdicional, MapPath, XMLFile, UsuarioEmisor, PasswordEmisor)

                ' The 4.0 result is copied into the 3.3 model, so the code below handles both
                ' versions alike.
                resp = New CFDI.TimbradoModel With {
                    .Valido = resp_v4.Valido,
                    .FechaTimbrado = resp_v4.FechaTimbrado,
                    .UUID = resp_v4.UUID,
                    .SelloCFD = resp_v4.SelloCFD,
                    .Msg = resp_v4.Msg
                }
            End If

            If resp.Valido Then
                XMLFact.FechaTimbrado = resp.FechaTimbrado
                XMLFact.XMLFile = XMLFile
                XMLFact.UUID = resp.UUID
                XMLFact.SelloCFD = resp.SelloCFD

                ' The stamp data is saved first, and the sale is marked "FAC" in a second save.
                _dbEntities.SaveChanges()

                Venta.Facturado = True
                Venta.IdStatusFactura = "FAC"
                _dbEntities.SaveChanges()

                ' Printing errors are swallowed, so they cannot undo or block a stamp that already
                ' succeeded.
                Try
                    Dim objImpresion As New PrinterController()
                    objImpresion.ticket(Venta.IdVenta, token)
                Catch ex As Exception
                End Try

                Dim logDetalle As String = "SE GUARDO/TIMBRO UNA FACTURA"
                ' A mail failure is caught and its message is appended to logDetalle instead of
                ' propagating.
                Try
                    logDetalle &= " >> Email: " & EnviarEmail(XMLFact.IdFactura)
                Catch ex As Exception
                    logDetalle &= " >> Email: " & ex.Message
                End Try
                ' Log Transaction
                Dim l As Log = New Log()
                l.Equipo = UUID
                ' The token is validated again without an IP check, only to read the IP and user
                ' for the log row.
                l.IP = ValidateToken(token, False, "").IP
                l.Fecha = MexicoTime(Now)
                l.Usuario = ValidateToken(token, False, "").Usuario ' Aquí obtenemos el usuario disponible para la acción especificada en el token.
                l.TipoItem1 = "Venta"
                l.Item1 = Venta.IdVenta
                l.TipoItem2 = "Ticket"
                l.Item2 = Venta.Ticket
                l.TipoItem3 = "Factura"
                l.Item3 = XMLFact.Folio
                l.Detalle = "SE GUARDO/TIMBRO UNA FACTURA"
                _dbEntities.Log.Add(l)
                _dbEntities.SaveChanges()

                ' getFactura2 reloads the saved invoice for the response. A valid stamp whose Msg
                ' is "ErrorPDF" is still answered with Ok True but passes that message on.
                Dim resFact = getFactura2(XMLFact.IdFactura)

                If resp.Msg = "ErrorPDF" Then
                    resFact.Ok = True
                    resFact.Msg = "ErrorPDF"
                End If

                Return Request.CreateResponse(Of FacturaModel)(HttpStatusCode.OK, resFact)
            Else
                ' The library's message is stored in ErrorTimbrado. The reply is still HTTP 200
                ' with Ok False, so callers must check Ok rather than the status code.
                XMLFact.IdStatus = "ERR"
                XMLFact.ErrorTimbrado = resp.Msg
                _dbEntities.SaveChanges()

                Venta.Facturado = False
                Venta.IdStatusFactura = "ERR"
                _dbEntities.SaveChanges()

                Dim res = New FacturaModel()
                res.Ok = False
                res.Msg = resp.Msg
                Return Request.CreateResponse(Of FacturaModel)(HttpStatusCode.OK, res)
            End If
        End Function

        ''' <summary>
        ''' Mails the stamped invoice's XML from ~/cfdi, with its PDF when one was made, to the
        ''' receptor's addresses, the way EmailController's test route sends. Returns sendEmail's
        ''' answer ("True" or the error), or why nothing was sent.
        ''' </summary>
        Public Function EnviarEmail(ByVal idFactura As String) As String
            ' A missing invoice and one without XMLFile both count as not stamped.
            Dim fac = (From f In _dbEntities.Factura Where f.IdFactura = idFactura Select f).SingleOrDefault
            If fac Is Nothing OrElse String.IsNullOrEmpty(fac.XMLFile) Then
                Return "La factura no está timbrada"
            End If

            ' Each receptor field may hold several addresses separated by "," or ";".
            Dim destinatarios = {fac.ReceptorEmail, fac.ReceptorEmail2, fac.ReceptorEmail3, fac.ReceptorEmail4, fac.ReceptorEmail5}.
                Where(Function(e) e IsNot Nothing).
                SelectMany(Function(e) e.Split({","c, ";"c})).
                Select(Function(e) e.Trim()).
                Where(Function(e) e <> "").Distinct().ToList()
            ' After trimming, blanks are dropped and Distinct removes exact repeats. A field
            ' holding "A;B" plus another holding "A" gives A and B once each; the comparison is
            ' case-sensitive.
            If destinatarios.Count = 0 Then
                Return "La factura no tiene correo del receptor"
            End If

            ' The sender is fixed, and every recipient gets the receptor's razón social as display
            ' name.
            Dim email As New EmailModel()
            email.Sender = New EmailAddressModel("facturas@tienda.example", "Factura", "<SMTP_PASSWORD>")
            With email
                For Each destinatario In destinatarios
                    .AllRecipients.Add(New EmailAddressModel(destinatario, fac.ReceptorRazonSocial))
                Next
                .Subject = "Factura " & fac.Folio
                .Body = "<br><hr><center>Factura " & fac.Folio & "<br>" & fac.ReceptorRazonSocial & "</center>"
                ' Attachments are passed as app-relative paths. The XML is always added; the PDF
                ' is added only if that file exists under ~/cfdi.
                .AllAtachments.Add("~/cfdi/" & fac.XMLFile & ".xml")
                If System.IO.File.Exists(HttpContext.Current.Server.MapPath("~/cfdi/" & fac.XMLFile & ".pdf")) Then
                    .AllAtachments.Add("~/cfdi/" & fac.XMLFile & ".pdf")
                End If
            End With

            ' sendEmail's result is returned unchanged, so the caller's log gets its text.
            Return New EmailController().sendEmail(email)
        End Function

#End Region

    End Class
End Namespace
