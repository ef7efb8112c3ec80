Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Xunit.Abstractions

<Assembly: TestCollectionOrderer("AlraTec.PoS.Tests.CfdiAlFinal", "AlraTecPoS.Tests")>

''' <summary>
''' Runs the CFDI facade tests last: on Mono the SOAP proxies they build load System.Web, whose
''' configuration system then hides the test project's connection strings from the tests after them.
''' </summary>
Public Class CfdiAlFinal
    Implements ITestCollectionOrderer

    ''' <summary>
    ''' OrderBy on a Boolean key puts False before True, so every collection whose display name
    ''' contains CfdiTests moves to the end. OrderBy is stable, so the other collections keep the
    ''' order they arrived in.
    ''' </summary>
    Public Function OrderTestCollections(colecciones As IEnumerable(Of ITestCollection)) As IEnumerable(Of ITestCollection) Implements ITestCollectionOrderer.OrderTestCollections
        Return colecciones.OrderBy(Function(c) c.DisplayName.Contains(NameOf(CfdiTests)))
    End Function
End Class

''' <summary>
''' Starts the PAC stand-in (stubs/PacServer, copied beside the tests) on a free port, with its
''' own state file, and points the endpoint settings of both CFDI libraries at it.
''' </summary>
Public Class PacFixture
    Implements IDisposable

    ''' <summary>
    ''' A new folder per fixture, named with a 32-digit GUID. It holds the server's state file and
    ''' every XML and PDF the tests stamp. Dispose deletes it with all its contents.
    ''' </summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "cfdi-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly pac As Process

    Public Sub New()
        ' Binding port 0 lets the operating system choose a free loopback port. The listener is
        ' stopped at once so the server process can bind that same port.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim port = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        Directory.CreateDirectory(Carpeta)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PacServer.exe")
        Dim argumentos = $"{port} ""{Path.Combine(Carpeta, "timbrados.txt")}"""
        ' Under Mono the executable runs through the mono command, with its quoted path placed
        ' before the arguments. Elsewhere it starts directly with only the port and the state-file
        ' path.
        Dim enMono = Type.GetType("Mono.Runtime") IsNot Nothing
        pac = Process.Start(New ProcessStartInfo(If(enMono, "mono", exe), If(enMono, $"""{exe}"" ", "") & argumentos) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server writes its first line, so no test calls it before it listens.
        ' The read needs standard output redirected, as set above.
        pac.StandardOutput.ReadLine() ' "PAC stand-in listening on ..."
        For Each facade In {GetType(CFDI.CFDI), GetType(CFDI_v4.CFDI_v4)}
            ' Each library's settings class is reached by reflection through its shared Default
            ' property. Both endpoint keys are overwritten in memory, so the SOAP proxies built
            ' afterwards call the local port.
            Dim settings As System.Configuration.ApplicationSettingsBase = facade.Assembly.GetType(facade.Namespace & ".My.MySettings").GetProperty("Default").GetValue(Nothing)
            settings("AlraTec_PoS_CFDI_wsTimbrado_WSTimbradoRFCImpService") = $"http://127.0.0.1:{port}/WSTimbradoRFCImpService"
            settings("AlraTec_PoS_CFDI_wsCancelacion_WSCancelacionesImpService") = $"http://127.0.0.1:{port}/WSCancelacionesImpService"
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed and awaited before the recursive delete, so the folder is not
        ' removed while the server may still be writing its state file.
        pac.Kill()
        pac.WaitForExit()
        Directory.Delete(Carpeta, True)
    End Sub
End Class

''' <summary>
''' All tests of this class share one fixture, and so one folder and one server state. Each test
''' therefore passes its own file name (cfdi.A17, cfdi.B33, cfdi.A18) to Timbrar.
''' </summary>
Public Class CfdiTests
    Implements IClassFixture(Of PacFixture)

    ''' <summary>
    ''' The issuer RFC used inside the invoices, and passed again with the password to Timbrar and
    ''' Cancelar.
    ''' </summary>
    Private Const Rfc As String = "EKU9003173C9"
    ''' <summary>
    ''' Namespace of the stamp element the server adds to a stamped CFDI. Both the 3.3 and the 4.0
    ''' tests look for it.
    ''' </summary>
    Private ReadOnly Tfd As XNamespace = "http://www.sat.gob.mx/TimbreFiscalDigital"
    Private ReadOnly carpeta As String

    Public Sub New(pac As PacFixture)
        carpeta = pac.Carpeta
    End Sub

    ' As FacturaController.XMLComprobanteV4 fills it.
    Private Shared Function Factura40() As CFDI_v4.Comprobante
        ' The amounts agree with each other: one unit at 100.0000 with a 0.160000 rate gives
        ' 16.0000 tax, so a SubTotal of 100.00 plus 16.00 makes the Total of 116.00 that the
        ' cancellation test sends. Each call returns a new instance, so a test can change a field
        ' without touching the others.
        Return New CFDI_v4.Comprobante With {
            .Version = "4.0", .Serie = "A", .Folio = "17", .Fecha = "2024-05-02T10:00:00", .FormaPago = "01", .MetodoPago = "PUE",
            .Moneda = "MXN", .TipoDeComprobante = "I", .Exportacion = "01", .LugarExpedicion = "25000",
            .SubTotal = "100.00", .Descuento = "0.00", .Total = "116.00",
            .Emisor = New CFDI_v4.ComprobanteEmisor With {.Rfc = Rfc, .Nombre = "ESCUELA KEMPER URGATE", .RegimenFiscal = "601"},
            .Receptor = New CFDI_v4.ComprobanteReceptor With {.Rfc = "XAXX010101000", .Nombre = "PUBLICO EN GENERAL", .UsoCFDI = "S01", .DomicilioFiscalReceptor = "25000", .RegimenFiscalReceptor = "616"},
            .Conceptos = {New CFDI_v4.ComprobanteConcepto With {
                .ClaveProdServ = "50181900", .NoIdentificacion = "7501", .Cantidad = "1.0000", .ClaveUnidad = "H87", .Unidad = "PIEZA",
                .Descripcion = "PAN", .ValorUnitario = "100.0000", .Importe = "100.0000", .Descuento = "0.0000", .ObjetoImp = "02",
                .Impuestos = New CFDI_v4.ComprobanteConceptoImpuestos With {.Traslados = {New CFDI_v4.ComprobanteConceptoImpuestosTraslado With {
                    .Base = "100.0000", .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = "0.160000", .Importe = "16.0000"}}}}},
            .Impuestos = New CFDI_v4.ComprobanteImpuestos With {.TotalImpuestosTrasladados = "16.00", .Traslados = {New CFDI_v4.ComprobanteImpuestosTraslado With {
                .Base = "100.0000", .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = "0.160000", .Importe = "16.0000"}}}}
    End Function

    ''' <summary>
    ''' Extra data that travels beside the CFDI: the issuer's address, sale details, and the mail
    ''' recipient with its legend.
    ''' </summary>
    Private Shared Function Info40() As CFDI_v4.InfAdicional
        Return New CFDI_v4.InfAdicional With {
            .DomicilioEmisor = New CFDI_v4.InfAdicionalDomicilioEmisor With {.calle = "HIDALGO", .noExterior = "12", .colonia = "CENTRO", .municipio = "Saltillo", .estado = "Coahuila", .pais = "México", .codigoPostal = "25000"},
            .Venta = New CFDI_v4.InfAdicionalVenta With {.NoCliente = "1", .Idpdf = "PLS_I", .Vencimiento = "02/05/2024"},
            .Correos = New CFDI_v4.InfAdicionalCorreos With {.correos = "cliente@tienda.example", .Leyenda = "Su factura"}}
    End Function

    <Fact>
    Public Sub StampsA40InvoiceAndCancelsIt()
        ' Timbrar writes cfdi.A17.xml and cfdi.A17.pdf into the fixture folder, named after its
        ' fifth argument.
        Dim r = CFDI_v4.CFDI_v4.Timbrar(Factura40(), Info40(), carpeta, "cfdi.A17", Rfc, "pwd")

        ' The result's message is used as the assertion text, so a refusal shows its reason.
        Assert.True(r.Valido, r.Msg)
        Dim xml = XDocument.Load(Path.Combine(carpeta, "cfdi.A17.xml"))
        Assert.Equal("http://www.sat.gob.mx/cfd/4", xml.Root.Name.NamespaceName)
        ' The 4.0 CFDI keeps the six-decimal rate string exactly as it was given.
        Assert.Equal("0.160000", xml.Root.Descendants(xml.Root.Name.Namespace + "Traslado").First.@TasaOCuota)
        Dim timbre = xml.Descendants(Tfd + "TimbreFiscalDigital").Single
        Assert.Equal(r.UUID, timbre.@UUID)
        ' The stamp date in the result must equal the parsed attribute, and the seal in the result
        ' must be the root's Sello.
        Assert.Equal(r.FechaTimbrado, Date.Parse(timbre.@FechaTimbrado))
        Assert.Equal(xml.Root.@Sello, r.SelloCFD)
        ' The PDF is recognised only by its leading %PDF marker.
        Assert.StartsWith("%PDF", File.ReadAllText(Path.Combine(carpeta, "cfdi.A17.pdf")))

        ' Cancellation goes through the 3.3 library's Cancelar, using the UUID from the 4.0 stamp.
        ' The acknowledgement must contain that UUID.
        Dim c = CFDI.CFDI.Cancelar(New CFDI.FacturaPorCancelarModel With {.UUID = r.UUID, .RFCEmisor = Rfc, .RFCReceptor = "XAXX010101000", .Total = 116}, Rfc, "pwd")
        Assert.True(c.Valido, c.Msg)
        Assert.Contains(r.UUID, c.AcuseCancelacion)
        ' A second request for the same UUID, this time without the receiver's RFC, must not come
        ' back valid.
        Assert.False(CFDI.CFDI.Cancelar(New CFDI.FacturaPorCancelarModel With {.UUID = r.UUID, .RFCEmisor = Rfc, .Total = 116}, Rfc, "pwd").Valido)
    End Sub

    <Fact>
    Public Sub StampsA33InvoiceWithItsRelatedCfdi()
        ' A 3.3 invoice with no taxes, so SubTotal and Total are both 50.00. It is related to one
        ' earlier CFDI by that CFDI's UUID.
        Dim comp As New CFDI.Comprobante With {
            .Version = "3.3", .Serie = "B", .Folio = "33", .Fecha = "2024-05-02T10:00:00", .FormaPago = "01", .MetodoPago = "PUE",
            .Moneda = "MXN", .TipoDeComprobante = "I", .LugarExpedicion = "25000", .SubTotal = "50.00", .Total = "50.00",
            .CfdiRelacionados = New CFDI.ComprobanteCfdiRelacionados With {.TipoRelacion = "04", .CfdiRelacionado = {New CFDI.ComprobanteCfdiRelacionadosCfdiRelacionado With {.UUID = "5FB2822E-396D-4725-8521-CDC4BDD20CCF"}}},
            .Emisor = New CFDI.ComprobanteEmisor With {.Rfc = Rfc, .Nombre = "ESCUELA KEMPER URGATE", .RegimenFiscal = "601"},
            .Receptor = New CFDI.ComprobanteReceptor With {.Rfc = "XAXX010101000", .Nombre = "PUBLICO EN GENERAL", .UsoCFDI = "G03"},
            .Conceptos = {New CFDI.ComprobanteConcepto With {.ClaveProdServ = "01010101", .Cantidad = 1, .ClaveUnidad = "ACT", .Descripcion = "VENTA", .ValorUnitario = "50.0000", .Importe = "50.0000"}}}

        ' Only the mail legend of the extra data is filled; every other part stays Nothing.
        Dim r = CFDI.CFDI.Timbrar(comp, New CFDI.InfAdicional With {.Correos = New CFDI.InfAdicionalCorreos With {.Leyenda = "Su factura"}}, carpeta, "cfdi.B33", Rfc, "pwd")

        Assert.True(r.Valido, r.Msg)
        Dim xml = XDocument.Load(Path.Combine(carpeta, "cfdi.B33.xml"))
        Dim cfd As XNamespace = "http://www.sat.gob.mx/cfd/3"
        ' The 3.3 CFDI sits in the cfd/3 namespace and keeps the related UUID under
        ' CfdiRelacionados.
        Assert.Equal(cfd + "Comprobante", xml.Root.Name)
        Assert.Equal("5FB2822E-396D-4725-8521-CDC4BDD20CCF", xml.Root.Element(cfd + "CfdiRelacionados").Element(cfd + "CfdiRelacionado").@UUID)
        Assert.Equal(r.UUID, xml.Descendants(Tfd + "TimbreFiscalDigital").Single.@UUID)
    End Sub

    <Fact>
    Public Sub RefusesAnInvoiceMissingARequiredField()
        Dim comp = Factura40()
        ' Only this one field is cleared from an otherwise complete invoice, so the refusal can be
        ' pinned to it.
        comp.Receptor.RegimenFiscalReceptor = Nothing

        Dim r = CFDI_v4.CFDI_v4.Timbrar(comp, Info40(), carpeta, "cfdi.A18", Rfc, "pwd")

        Assert.False(r.Valido)
        Assert.Contains("RegimenFiscalReceptor", r.Msg)
        ' A refused invoice must leave no XML in the folder.
        Assert.False(File.Exists(Path.Combine(carpeta, "cfdi.A18.xml")))
    End Sub

    <Fact>
    Public Sub RefusesToCancelAnUnknownUuid()
        ' A new random GUID, upper-cased, that the server has never stamped.
        Dim c = CFDI.CFDI.Cancelar(New CFDI.FacturaPorCancelarModel With {.UUID = Guid.NewGuid.ToString.ToUpper, .RFCEmisor = Rfc, .RFCReceptor = "XAXX010101000", .Total = 10}, Rfc, "pwd")

        Assert.False(c.Valido)
        ' The refusal must carry a message that is not empty.
        Assert.False(String.IsNullOrEmpty(c.Msg))
    End Sub
End Class
