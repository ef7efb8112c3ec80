' Stand-in for the PAC: the authorised provider that seals, stamps and cancels CFDI e-invoices,
' reached by the CFDI libraries over SOAP 1.1 rpc/literal, namespace
' http://ws.pcc.vital.com/. It answers the two calls they make:
'   /WSTimbradoRFCImpService     timbrarComprobanteCorreo(xml, ws_usuario, ws_password, correos, infAdicional)
'   /WSCancelacionesImpService   cancelarComprobantes(ws_usuario, ws_password, rfc, facturas, certificadoB64, llaveB64)
' It checks the CFDI 3.3/4.0 it receives, seals it when it comes unsealed, stamps it (new UUID,
' TimbreFiscalDigital complement) and returns it with a printable PDF-like rendering. What it
' stamped and cancelled is kept in a file, so that it cancels only what it stamped, across restarts.
' Usage: mono PacServer.exe [port, default 8090] [state file, default timbrados.txt beside the exe]
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module Program

    ReadOnly Ws As XNamespace = "http://ws.pcc.vital.com/"
    ReadOnly Versiones As New Dictionary(Of String, String) From {{"http://www.sat.gob.mx/cfd/3", "3.3"}, {"http://www.sat.gob.mx/cfd/4", "4.0"}}
    ' The stand-in's own RFC and certificate number, written into what it seals and stamps.
    Const RfcPac As String = "AAA010101AAA"
    Const NoCertificado As String = "00001000000000000001"

    ' UUID -> {UUID, RFC of the issuer, Vigente | Cancelado}; the last line of a UUID in the file wins.
    ReadOnly Timbrados As New Dictionary(Of String, String())
    Dim archivoEstado As String

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8090)
        archivoEstado = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "timbrados.txt"))
        If File.Exists(archivoEstado) Then
            For Each linea In File.ReadAllLines(archivoEstado)
                Dim c = linea.Split(ControlChars.Tab)
                If c.Length = 3 Then Timbrados(c(0)) = c
            Next
        End If
        Dim listener As New HttpListener
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"PAC stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim ctx = listener.GetContext()
            Dim status = 200
            Dim respuesta As XElement
            Try
                Dim llamada = XDocument.Load(ctx.Request.InputStream).Root.Elements.Single(Function(e) e.Name.LocalName = "Body").Elements.First
                Dim p = Function(nombre As String) CStr(llamada.Elements.FirstOrDefault(Function(e) e.Name.LocalName = nombre))
                Dim servicio = ctx.Request.Url.AbsolutePath.TrimEnd("/"c)
                If servicio.EndsWith("/WSTimbradoRFCImpService") AndAlso llamada.Name = Ws + "timbrarComprobanteCorreo" Then
                    ' Only xml and infAdicional are read; ws_usuario, ws_password and correos are
                    ' ignored, so any credentials are accepted.
                    respuesta = Timbrar(p("xml"), p("infAdicional"))
                ElseIf servicio.EndsWith("/WSCancelacionesImpService") AndAlso llamada.Name = Ws + "cancelarComprobantes" Then
                    ' certificadoB64 and llaveB64 are ignored, and a cancellation is granted on
                    ' the RFC and UUID alone, whereas the SAT's cancellation service requires a
                    ' request signed with the issuer's certificate.
                    respuesta = Cancelar(p("rfc"), llamada.Elements.Where(Function(e) e.Name.LocalName = "facturas").Elements)
                Else
                    Throw New InvalidOperationException($"{llamada.Name.LocalName} no se atiende en {servicio}")
                End If
                respuesta = New XElement(Ws + (llamada.Name.LocalName & "Response"), New XAttribute(XNamespace.Xmlns + "ns2", Ws), respuesta)
            Catch ex As Exception
                status = 500
                respuesta = <soap:Fault xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><faultcode>soap:Client</faultcode><faultstring><%= ex.Message %></faultstring></soap:Fault>
            End Try
            Dim sobre = <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><%= respuesta %></soap:Body></soap:Envelope>
            Dim bytes = Encoding.UTF8.GetBytes(sobre.ToString(SaveOptions.DisableFormatting))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Function Timbrar(xml As String, infAdicional As String) As XElement
        Dim doc As XDocument
        Try
            doc = XDocument.Parse(xml)
        Catch ex As Exception
            Return Rechazo("301", "XML mal formado: " & ex.Message)
        End Try
        Dim comp = doc.Root
        Dim cfd = comp.Name.Namespace
        Dim version As String = Nothing
        If comp.Name.LocalName <> "Comprobante" OrElse Not Versiones.TryGetValue(cfd.NamespaceName, version) OrElse comp.@Version <> version Then
            Return Rechazo("301", "El documento no es un CFDI 3.3 ni 4.0")
        End If
        Dim v4 = version = "4.0"
        Dim emisor = comp.Element(cfd + "Emisor"), receptor = comp.Element(cfd + "Receptor")
        Dim conceptos = comp.Elements(cfd + "Conceptos").Elements(cfd + "Concepto").ToList
        If emisor Is Nothing OrElse receptor Is Nothing OrElse conceptos.Count = 0 Then
            Return Rechazo("301", "El CFDI debe tener Emisor, Receptor y al menos un Concepto")
        End If
        ' The attributes the SAT schema requires of each node (the seal ones are added here).
        Dim requeridos As New List(Of (Nodo As XElement, Atributos As String)) From {
            (comp, "Version Fecha SubTotal Moneda Total TipoDeComprobante LugarExpedicion" & If(v4, " Exportacion", "")),
            (emisor, "Rfc RegimenFiscal" & If(v4, " Nombre", "")),
            (receptor, "Rfc UsoCFDI" & If(v4, " Nombre DomicilioFiscalReceptor RegimenFiscalReceptor", ""))}
        requeridos.AddRange(conceptos.Select(Function(c) (c, "ClaveProdServ Cantidad ClaveUnidad Descripcion ValorUnitario Importe" & If(v4, " ObjetoImp", ""))))
        ' This checks only that these attributes are present and not blank. Their values, totals
        ' and catalogue keys are not checked, unlike the SAT schema and validation rules a real
        ' PAC applies.
        For Each r In requeridos
            For Each atributo In r.Atributos.Split(" "c)
                If String.IsNullOrWhiteSpace(r.Nodo.Attribute(atributo)?.Value) Then
                    Return Rechazo("301", $"Falta el atributo requerido {atributo} en {r.Nodo.Name.LocalName}")
                End If
            Next
        Next

        ' Seal (the library sends no certificate) and stamp.
        If String.IsNullOrEmpty(comp.@Sello) Then
            comp.SetAttributeValue("NoCertificado", NoCertificado)
            ' The seal is a Base64 SHA-256 digest of the node's XML text. Under the SAT standard
            ' it is an RSA signature of the CFDI original string made with the issuer's
            ' certificate, so this seal verifies against no certificate.
            comp.SetAttributeValue("Sello", Huella(comp.ToString(SaveOptions.DisableFormatting)))
        End If
        Dim uuid = Guid.NewGuid.ToString.ToUpper
        Dim fecha = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        Dim timbre = <tfd:TimbreFiscalDigital xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital" Version="1.1"
                         UUID=<%= uuid %> FechaTimbrado=<%= fecha %> RfcProvCertif=<%= RfcPac %> SelloCFD=<%= comp.@Sello %>
                         NoCertificadoSAT=<%= NoCertificado %> SelloSAT=<%= Huella(uuid & fecha & comp.@Sello) %>/>
        Dim complemento = comp.Element(cfd + "Complemento")
        If complemento Is Nothing Then
            complemento = New XElement(cfd + "Complemento")
            Dim addenda = comp.Element(cfd + "Addenda")
            If addenda Is Nothing Then comp.Add(complemento) Else addenda.AddBeforeSelf(complemento)
        End If
        complemento.Add(timbre)
        Recordar(uuid, emisor.@Rfc, "Vigente")

        Dim xmlTimbrado = "<?xml version=""1.0"" encoding=""UTF-8""?>" & comp.ToString(SaveOptions.DisableFormatting)
        Return <return>
                   <mensaje>Comprobante timbrado satisfactoriamente</mensaje>
                   <NError>0</NError>
                   <timbreBytes><%= Convert.ToBase64String(Pdf(comp, timbre, infAdicional)) %></timbreBytes>
                   <timbreString><%= timbre.ToString(SaveOptions.DisableFormatting) %></timbreString>
                   <uuid><%= uuid %></uuid>
                   <valido>true</valido>
                   <xmlString><%= xmlTimbrado %></xmlString>
               </return>
    End Function

    Function Rechazo(codigo As String, mensaje As String) As XElement
        Return <return><codigoError><%= codigo %></codigoError><mensaje><%= mensaje %></mensaje><NError><%= codigo %></NError><valido>false</valido></return>
    End Function

    Function Cancelar(rfc As String, facturas As IEnumerable(Of XElement)) As XElement
        Dim estatus As New List(Of XElement)
        Dim errores As New List(Of String)
        Dim fecha = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        For Each f In facturas
            Dim uuid = CStr(f.Element("uuid"))?.ToUpper
            Dim registro As String() = Nothing
            Dim codigo As String
            If uuid Is Nothing OrElse Not Timbrados.TryGetValue(uuid, registro) OrElse registro(1) <> rfc Then
                codigo = "205"
                errores.Add($"El UUID {uuid} no fue timbrado por este PAC para el RFC {rfc}")
            ElseIf registro(2) = "Cancelado" Then
                codigo = "202"
                errores.Add($"El UUID {uuid} ya estaba cancelado")
            Else
                codigo = "201"
                ' The cancellation takes effect at once, with no receiver acceptance step such as
                ' the SAT may require.
                Recordar(uuid, rfc, "Cancelado")
            End If
            Dim cancelado = codigo = "201"
            Dim acuse = <Acuse Fecha=<%= fecha %> RfcEmisor=<%= rfc %>><Folios><UUID><%= uuid %></UUID><EstatusUUID><%= codigo %></EstatusUUID></Folios></Acuse>
            Dim consulta = <Consulta UUID=<%= uuid %> Estado=<%= If(cancelado, "Cancelado", If(registro Is Nothing, "No Encontrado", registro(2))) %>/>
            estatus.Add(<estatusUuids>
                            <acuseCancela><%= If(cancelado, acuse.ToString(SaveOptions.DisableFormatting), Nothing) %></acuseCancela>
                            <acuseConsultaEstatus><%= consulta.ToString(SaveOptions.DisableFormatting) %></acuseConsultaEstatus>
                            <estado><%= consulta.@Estado %></estado>
                            <uuid><%= uuid %></uuid>
                            <nError><%= codigo %></nError>
                        </estatusUuids>)
        Next
        Dim valido = errores.Count = 0 AndAlso estatus.Count > 0
        Return <return>
                   <%= estatus %>
                   <mensaje><%= If(valido, "Solicitud de cancelación recibida", If(errores.Count > 0, String.Join("; ", errores), "No se indicó ningún UUID")) %></mensaje>
                   <valido><%= If(valido, "true", "false") %></valido>
               </return>
    End Function

    Sub Recordar(uuid As String, rfc As String, estado As String)
        Timbrados(uuid) = {uuid, rfc, estado}
        File.AppendAllText(archivoEstado, String.Join(ControlChars.Tab, uuid, rfc, estado) & Environment.NewLine)
    End Sub

    Function Huella(texto As String) As String
        Using sha = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(texto)))
        End Using
    End Function

    ''' <summary>The printed form: a minimal PDF whose page lists the invoice and its stamp.</summary>
    Function Pdf(comp As XElement, timbre As XElement, infAdicional As String) As Byte()
        Dim cfd = comp.Name.Namespace
        Dim emisor = comp.Element(cfd + "Emisor"), receptor = comp.Element(cfd + "Receptor")
        Dim lineas As New List(Of String) From {
            $"CFDI {comp.@Version} {comp.@Serie}{comp.@Folio} {comp.@Fecha}",
            $"Emisor: {emisor.@Rfc} {emisor.@Nombre}",
            $"Receptor: {receptor.@Rfc} {receptor.@Nombre}"}
        lineas.AddRange(comp.Elements(cfd + "Conceptos").Elements.Select(Function(c) $"{c.@Cantidad} x {c.@Descripcion} {c.@Importe}"))
        lineas.Add($"SubTotal {comp.@SubTotal} Descuento {comp.@Descuento} Total {comp.@Total} {comp.@Moneda}")
        lineas.Add($"UUID {timbre.@UUID} Fecha de timbrado {timbre.@FechaTimbrado}")
        Dim info = If(String.IsNullOrEmpty(infAdicional), Nothing, XElement.Parse(infAdicional).Element("DomicilioEmisor"))
        If info IsNot Nothing Then lineas.Add($"Expedido en: {info.@calle} {info.@noExterior}, {info.@colonia}, {info.@municipio}, {info.@estado} CP {info.@codigoPostal}")
        Dim texto = String.Join(" ", lineas.Select(Function(l, i) $"({l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)")}) Tj 0 -14 Td"))
        Dim contenido = $"BT /F1 9 Tf 40 800 Td {texto} ET"
        Dim objetos = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            $"<< /Length {Encoding.GetEncoding(1252).GetByteCount(contenido)} >>" & vbLf & "stream" & vbLf & contenido & vbLf & "endstream"}
        Dim pdfTexto As New StringBuilder("%PDF-1.4" & vbLf)
        Dim enc = Encoding.GetEncoding(1252)
        Dim posiciones As New List(Of Integer)
        For i = 0 To objetos.Length - 1
            posiciones.Add(enc.GetByteCount(pdfTexto.ToString))
            pdfTexto.Append($"{i + 1} 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref = enc.GetByteCount(pdfTexto.ToString)
        pdfTexto.Append($"xref" & vbLf & $"0 {objetos.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        For Each p In posiciones
            pdfTexto.Append(p.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        pdfTexto.Append($"trailer << /Size {objetos.Length + 1} /Root 1 0 R >>" & vbLf & $"startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return enc.GetBytes(pdfTexto.ToString)
    End Function

End Module
