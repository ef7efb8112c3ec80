' Builds and stores an invoice record from a sale, its customer and a list of named configuration
' values, then returns it. The invoice number depends on server mode. The central server takes the
' highest existing id in a year-based series and adds one. A branch server increments a counter
' kept on its Sucursal row and saves that counter first. The rest copies issuer values from the
' configuration, receiver values from the customer, payment data from the sale's payments and
' amounts from the sale, then saves everything in one call.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Partial Public Class FacturaController
    Inherits System.Web.Http.ApiController

#Region "Metodos privados"

    ''' <summary>
    ''' Each configuration name read here must appear exactly once in allConfig, or Single throws.
    ''' The sale must have at least one VentaPago row, or First throws.
    ''' </summary>
    Private Function saveFactura(ByVal factura As FacturaSaveModel, ByVal cliente As ClassLibrary.Cliente, ByVal venta As Venta, ByVal idSucActiva As String, ByVal allConfig As List(Of ConfiguracionModel), ByVal token As String) As ClassLibrary.Factura

        Dim newFactura As New ClassLibrary.Factura
        Dim idFactura As Long
        Dim sucursalActiva As New ClassLibrary.Sucursal
        If My.Settings.ServidorCentral Then
            Dim Serie As String = "PLS-F" & GlobalFunctions.MexicoTime(Now).ToString("yy")

            ' Max compares strings, so it finds the latest number only while every suffix keeps
            ' the same zero-padded width.
            Dim lastFactura As String = ( _
                From c In _dbEntities.Factura _
                Where c.IdFactura.StartsWith(Serie) _
                Select IdFacturaMax = c.IdFactura).Max()

            If lastFactura Is Nothing Then
                newFactura.IdFactura = Serie & "0001"
            Else
                ' VB's + turns the leftover suffix into a number before adding. With last id Serie
                ' & "0012", the suffix "0012" becomes 13, stored as Serie & "0013".
                idFactura = Convert.ToInt64(lastFactura.Replace(Serie, "") + 1)
                newFactura.IdFactura = Serie & idFactura.ToString.PadLeft(4, "0"c)
            End If

            ' Single throws unless exactly one branch matches the request's IdSucursal.
            sucursalActiva = ( _
               From s In _dbEntities.Sucursal _
               Where s.IdSucursal = factura.IdSucursal _
               Select s).Single

            ' The series is the SerieFactura value, a hyphen, and the branch's TicketCodigo.
            newFactura.Serie = allConfig.Where(Function(x) x.Nombre = "SerieFactura").Select(Function(x) x.Valor).Single & "-" & sucursalActiva.TicketCodigo
        ElseIf My.Settings.ServidorSucursal Then
            ' This value is replaced further down by factura.IdSucursal.
            newFactura.IdSucursal = idSucActiva

            sucursalActiva = ( _
             From s In _dbEntities.Sucursal _
             Where s.IdSucursal = idSucActiva _
             Select s).Single
            ' The counter holds the two-digit year followed by a sequence, and zero means no
            ' invoice yet. With yy = 24, a counter of 240007 becomes 240008, and a counter from
            ' another year restarts at yy0001.
            If sucursalActiva.Factura = 0 Then
                sucursalActiva.Factura = String. _
                    Concat(GlobalFunctions.MexicoTime(Now).ToString("yy"), "0001")
            ElseIf sucursalActiva.Factura.ToString.Substring(0, 2) = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                sucursalActiva.Factura += 1
            Else
                sucursalActiva.Factura = String. _
                    Concat(GlobalFunctions.MexicoTime(Now).ToString("yy"), "0001")
            End If

            ' This commits the new counter value on its own, before the invoice itself is built
            ' and saved.
            _dbEntities.SaveChanges()
            ' With TicketCodigo "ABC" and counter 240008, the id is "ABC-F240008".
            newFactura.IdFactura = sucursalActiva.TicketCodigo & "-F" & sucursalActiva.Factura
            newFactura.Serie = allConfig.Where(Function(x) x.Nombre = "SerieFactura").Select(Function(x) x.Valor).Single & "-" & sucursalActiva.TicketCodigo
        End If

        newFactura.Folio = newFactura.IdFactura
        newFactura.IdSucursal = factura.IdSucursal
        newFactura.IdTipoFactura = "CLI"
        ' If the request gives no version, the branch's global invoice configuration supplies it.
        If factura.Version Is Nothing Or factura.Version = "" Then
            Dim catalogoSATCtrl As New CatalogoSATController()
            newFactura.Version = catalogoSATCtrl.getAllConfigFacturaGlobal2(factura.IdSucursal).Version
        Else
            newFactura.Version = factura.Version
        End If
        newFactura.TipoDeComprobante = allConfig.Where(Function(x) x.Nombre = "TipoComprobante").Select(Function(x) x.Valor).Single
        newFactura.IdMetodoPago = allConfig.Where(Function(x) x.Nombre = "MetodoPago").Select(Function(x) x.Valor).Single
        newFactura.IdMoneda = allConfig.Where(Function(x) x.Nombre = "IdMoneda").Select(Function(x) x.Valor).Single
        newFactura.EmisorRazonSocial = allConfig.Where(Function(x) x.Nombre = "RazonSocial").Select(Function(x) x.Valor).Single
        newFactura.EmisorRFC = allConfig.Where(Function(x) x.Nombre = "RFC").Select(Function(x) x.Valor).Single
        newFactura.EmisorRegimenFiscal = allConfig.Where(Function(x) x.Nombre = "RegimenFiscal").Select(Function(x) x.Valor).Single
        newFactura.LugarExpedicion = sucursalActiva.CodigoPostal
        newFactura.Fecha = GlobalFunctions.MexicoTime(Now)
        newFactura.IdUsoCFDI = factura.IdUsoCFDI
        newFactura.IdCliente = cliente.IdCliente
        newFactura.ReceptorRazonSocial = cliente.RazonSocial
        ' Trim is called directly, so the customer must have a non-null RFC.
        newFactura.ReceptorRFC = cliente.RFC.Trim
        newFactura.ReceptorRegimenFiscal = cliente.IdRegimenFiscal
        newFactura.ReceptorIdPais = cliente.IdPais
        newFactura.ReceptorIdEstado = cliente.IdEstado
        newFactura.ReceptorIdMunicipio = cliente.IdMunicipio
        newFactura.ReceptorDireccion = cliente.Direccion
        ' A missing exterior number is stored as "-".
        If (cliente.NumeroExterior Is Nothing) Then
            newFactura.ReceptorNumeroExterior = "-"
        Else
            newFactura.ReceptorNumeroExterior = cliente.NumeroExterior
        End If
        newFactura.ReceptorNumeroInterior = cliente.NumeroInterior
        newFactura.ReceptorIdColonia = cliente.IdColonia
        ' Without a catalogue id the free-text colonia is used. Otherwise the name must match both
        ' id and postal code, and is left empty if none does.
        If (cliente.IdColonia Is Nothing) Then
            newFactura.ReceptorColonia = cliente.Colonia
        Else
            Dim colonia = ( _
                From a In _dbEntities.Colonia _
                Where a.IdColonia = cliente.IdColonia _
                AndAlso a.CodigoPostal = cliente.CodigoPostal _
                Select a).FirstOrDefault

            newFactura.ReceptorColonia = colonia?.Nombre
        End If
        newFactura.ReceptorCodigoPostal = cliente.CodigoPostal
        newFactura.ReceptorEmail = cliente.Email
        newFactura.ReceptorEmail2 = cliente.Email2
        newFactura.ReceptorEmail3 = cliente.Email3
        newFactura.ReceptorEmail4 = cliente.Email4
        newFactura.ReceptorEmail5 = cliente.Email5
        ' The sale's largest payment decides the payment type. Equal amounts have no set tie
        ' order.
        newFactura.IdTipoPago = (
                    From p In _dbEntities.VentaPago
                    Where p.IdVenta = venta.IdVenta
                    Order By p.Monto Descending
                    Select p.IdTipoPago).First()
        ' The payment form comes from the TipoPago row for that payment type.
        newFactura.IdFormaPago = (
               From p In _dbEntities.TipoPago
               Where p.IdTipoPago = newFactura.IdTipoPago
               Select p.IdFormaPago).First()

        ' SubTotal is net of discount. A pre-tax subtotal of 100 with a 10 discount stores
        ' SubTotal 90 and Descuento 10.
        newFactura.SubTotal = venta.SubtotalAntesDeImpuestos - venta.DescuentoMonto
        newFactura.Descuento = venta.DescuentoMonto
        newFactura.Total = venta.Total
        newFactura.TotalImpuestosTrasladados = venta.IEPSMonto + venta.IVAMonto
        ' Sale rates are percentages, so 16 becomes a rate of 0.16. IEPS is converted the same
        ' way.
        newFactura.IVATasa = (venta.IVAPorcentaje * 0.01)
        newFactura.IVAImporte = venta.IVAMonto
        newFactura.IEPSTasa = (venta.IEPSPorcentaje * 0.01)
        newFactura.IEPSImporte = venta.IEPSMonto
        newFactura.FechaCreacion = GlobalFunctions.MexicoTime(DateTime.Now)
        ' The creating user is the one named in the validated request token.
        newFactura.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
        newFactura.IdStatus = "A"

        _dbEntities.Factura.Add(newFactura)

        ' One call saves the invoice and the colonia and payment lookups above. The entity is
        ' returned as tracked after that save.
        _dbEntities.SaveChanges()

        Return newFactura

    End Function

#End Region

End Class
End Namespace
