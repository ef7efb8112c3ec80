' Creates, saves and returns a global invoice record. The folio comes from a year-prefixed
' counter, kept in configuration on the central server or on the branch row on a branch server.
' That counter is incremented and saved before the invoice is built. The remaining fields come
' from the request model, the supplied configuration list and the branch record. A second
' SaveChanges then inserts the invoice.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Linq
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports Newtonsoft.Json
Imports AlraTec.PoS.CFDI

Namespace Controllers
    Partial Public Class FacturaController
        Inherits ApiController

        Private Function SaveFacturaGlobal(factura As FacturaSaveModel, idSucActiva As String, allConfig As List(Of ConfiguracionModel), sync As Boolean?, token As String) As ClassLibrary.Factura


            Dim f As New ClassLibrary.Factura
            Dim s As New ClassLibrary.Sucursal

            If My.Settings.ServidorCentral Then

                Dim foliogInicial As ClassLibrary.Configuracion
                ' Single throws unless exactly one "FacturaFolioGlobal" row exists.
                foliogInicial = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "FacturaFolioGlobal").Select(Function(c) c).Single
                ' Counter format is two-digit year plus a four-digit sequence. In year 25, 250041
                ' becomes 250042, 240913 restarts at 250001, and 0 starts at 250001.
                If foliogInicial.Valor = 0 Then
                    foliogInicial.Valor = (GlobalFunctions.MexicoTime(Now)).ToString("yy") & "0001"
                Else
                    If foliogInicial.Valor.ToString.Substring(0, 2) = (GlobalFunctions.MexicoTime(Now)).ToString("yy") Then
                        foliogInicial.Valor = CStr(foliogInicial.Valor + 1)
                    Else
                        foliogInicial.Valor = (GlobalFunctions.MexicoTime(Now)).ToString("yy") & "0001"
                    End If
                End If
                ' The incremented counter is committed here, before the invoice exists, so the
                ' next call sees the new value.
                _dbEntities.SaveChanges()

                f.IdFactura = "PLS-FG" & foliogInicial.Valor
                s = _dbEntities.Sucursal.Where(Function(c) c.IdSucursal = factura.IdSucursal).Select(Function(c) c).Single()


                ' The series is the configured "FacturaSerie" value joined by a dash to the
                ' branch's ticket code.
                f.Serie = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaSerie").Select(Function(p) p.Valor).Single() & "-" & s.TicketCodigo

            ElseIf My.Settings.ServidorSucursal Then

                f.IdSucursal = idSucActiva
                s = _dbEntities.Sucursal.Where(Function(c) c.IdSucursal = idSucActiva).Select(Function(c) c).Single()

                ' Same year-prefixed rule as the central counter, but stored per branch in
                ' Sucursal.Factura.
                If s.Factura = 0 Then
                    s.Factura = (GlobalFunctions.MexicoTime(Now)).ToString("yy") & "0001"
                Else
                    If s.Factura.ToString.Substring(0, 2) = (GlobalFunctions.MexicoTime(Now)).ToString("yy") Then
                        s.Factura = s.Factura + 1
                    Else
                        s.Factura = (GlobalFunctions.MexicoTime(Now)).ToString("yy") & "0001"
                    End If
                End If

                _dbEntities.SaveChanges()

                ' Branch folios read as ticket code, "-F", then the counter, for example
                ' "ABC-F250042" for ticket code "ABC".
                f.IdFactura = s.TicketCodigo & "-F" & s.Factura
                f.Serie = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaSerie").Select(Function(p) p.Valor).Single() & "-" & s.TicketCodigo


            End If

            f.Folio = f.IdFactura
            f.IdTipoFactura = "GLO"
            ' Overwrites the branch set earlier in branch mode, so the stored branch is always the
            ' one in the request.
            f.IdSucursal = factura.IdSucursal
            f.IdTipoPagoFiltro = factura.IdTipoPagoFiltro


            f.FechaInicial = GlobalFunctions.DateFromWebApp(factura.FechaInicialTxt)
            f.FechaFinal = GlobalFunctions.DateFromWebApp(factura.FechaFinalTxt)


            'SE AGREGO 20220901
            If factura.Version Is Nothing Or factura.Version = "" Then
                Dim controllerc As New CatalogoSATController
                ' Without a version in the request, the version comes from the branch's
                ' global-invoice configuration.
                f.Version = controllerc.getAllConfigFacturaGlobal2(factura.IdSucursal).Version
            Else


                f.Version = factura.Version
            End If

            f.TipoDeComprobante = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaTipoComprobante").Select(Function(p) p.Valor).Single()
            f.IdMoneda = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaMoneda").Select(Function(p) p.Valor).Single()
            ' These three lookups match by suffix, and Single throws unless exactly one
            ' configuration key ends with each suffix.
            f.EmisorRazonSocial = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RazonSocial")).Select(Function(p) p.Valor).Single()
            f.EmisorRFC = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RFC")).Select(Function(p) p.Valor).Single()
            f.EmisorRegimenFiscal = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RegimenFiscal")).Select(Function(p) p.Valor).Single()
            f.LugarExpedicion = s.CodigoPostal
            ' A global invoice's receptor has its fiscal address where the invoice is issued.
            f.ReceptorCodigoPostal = s.CodigoPostal
            f.Fecha = GlobalFunctions.MexicoTime(Now)

            f.IdUsoCFDI = factura.IdUsoCFDI
            f.Periodicidad = factura.Periodicidad
            f.Meses = factura.Meses
            f.Año = factura.Año

            'pongo la razonsocial y el rfc global siempre en el receptor
            f.ReceptorRazonSocial = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("FacturaGlobalRazonSocial")).Select(Function(p) p.Valor).Single()
            ' The receptor name and RFC always come from the global-invoice configuration, never
            ' from the request.
            f.ReceptorRFC = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("FacturaGlobalRFC")).Select(Function(p) p.Valor).Single()

            f.ReceptorRegimenFiscal = factura.ReceptorRegimenFiscal
            f.ReceptorEmail = factura.ReceptorEmail
            f.ReceptorEmail2 = factura.ReceptorEmail2

            f.IdTipoPago = factura.IdTipoPago

            f.IdMetodoPago = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaMetodoDePago").Select(Function(p) p.Valor).Single()


            ' Payment form: branches of type "PLS" get "01", a "Mixto" filter gets "99", and
            ' otherwise it is the form mapped to the request's payment type.
            If s.IdTipoSucursal = "PLS" Then
                f.IdFormaPago = "01"
            ElseIf factura.IdTipoPagoFiltro = "Mixto" Then
                f.IdFormaPago = "99"
            Else
                f.IdFormaPago = _dbEntities.TipoPago.Where(Function(p) p.IdTipoPago = f.IdTipoPago).Select(Function(p) p.IdFormaPago).First
            End If


            ' The stored subtotal is already net of discount, for example 100 with a 10 discount
            ' is stored as 90 while Descuento keeps 10.
            f.SubTotal = factura.SubTotal - factura.Descuento
            f.Descuento = factura.Descuento
            f.Total = factura.Total
            ' Transferred taxes are the sum of IEPS and IVA amounts from the request.
            f.TotalImpuestosTrasladados = factura.IEPSImporte + factura.IVAImporte
            ' Rates arrive as percentages and are stored as fractions, for example 16 becomes
            ' 0.16.
            f.IVATasa = factura.IVATasa * 0.01
            f.IVAImporte = factura.IVAImporte
            f.IEPSTasa = factura.IEPSTasa * 0.01
            f.IEPSImporte = factura.IEPSImporte

            f.FechaCreacion = GlobalFunctions.MexicoTime(Date.Now)
            ' The creating user is the one returned by validating the caller's token.
            f.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            f.IdStatus = "A"
            f.Sync = sync

            _dbEntities.Factura.Add(f)
            ' After this save the returned entity carries every field set above.
            _dbEntities.SaveChanges()

            Return f
        End Function

    End Class
End Namespace
