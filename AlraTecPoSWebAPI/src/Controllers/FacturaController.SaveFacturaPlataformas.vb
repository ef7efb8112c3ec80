' Builds and saves a platform invoice for one branch, using the branch's platform totals instead
' of sale lines. SaveFacturaPlataformas first reserves the next folio from a shared configuration
' row while holding a process-wide lock. It then fills issuer fields from the supplied
' configuration list, receiver fields from the platform configuration entries, and amounts with
' and without commissions from the branch summary. The folio counter and the invoice are saved by
' two separate SaveChanges calls on the controller's shared context.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http
Imports System.Data.Entity
Imports AlraTec.PoS.CFDI

Imports SKIA.PrintTicket
Imports SKIA.FuncionesComunes
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports AlraTec.PoS.CFDI_v4
Imports Flurl
Imports Flurl.Http
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Shared by all controller instances, so folio reservation is serialized only within this
        ''' process.
        ''' </summary>
        Private Shared ReadOnly _folioPlataformasLock As New Object()

        ''' <summary>
        ''' Throws through Single if the branch row, the folio row or any looked-up configuration
        ''' entry is missing or duplicated.
        ''' </summary>
        Private Function SaveFacturaPlataformas(ByVal factura As FacturaSaveModel, ByVal facturaSucursal As VentaPorSucursalModel, ByVal allConfig As List(Of ConfiguracionModel), ByVal token As String) As Factura

            'En caso de facturas plataformas se creara una nueva factura pero en lugar de venta, el detalle seran los eventos de factura - 2021-01-05'

            Dim sucursal = _dbEntities.Sucursal.Where(Function(s) s.IdSucursal = facturaSucursal.IdSucursal).Select(Function(s) s).Single()

            Dim nFactura As New Factura
            With nFactura

                'Consecutivo
                SyncLock _folioPlataformasLock
                Dim nConfiguracion = _dbEntities.Configuracion.Where(Function(c) c.IdConfiguracion = "FacturaPlataformasFolio").Select(Function(c) c).Single()
                ' The folio is a two-digit year followed by a four-digit sequence, and zero means
                ' the counter has never been used.
                If nConfiguracion.Valor = 0 Then
                    nConfiguracion.Valor = GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001"
                Else
                    ' In 2024, a stored value of 240007 keeps the prefix "24" and becomes 240008.
                    ' The first call in 2025 fails the prefix check and resets the value to
                    ' 250001.
                    If nConfiguracion.Valor.ToString.Substring(0, 2) = GlobalFunctions.MexicoTime(Now).ToString("yy") Then
                        nConfiguracion.Valor += 1
                    Else
                        nConfiguracion.Valor = GlobalFunctions.MexicoTime(Now).ToString("yy") & "0001"
                    End If
                End If
                ' The counter is saved inside the lock so the next caller reads the advanced
                ' value. The folio stays consumed even if the later invoice save throws.
                _dbEntities.SaveChanges()

                .IdFactura = "PLS-FP" & nConfiguracion.Valor
                End SyncLock
                .Serie = "PLS-FP"
                .IdTipoPlataforma = factura.IdPlataforma
                .IdEventoFactura = facturaSucursal.IdEventoFactura
                .Folio = .IdFactura
                .IdTipoFactura = "PLAT"
                .IdSucursal = facturaSucursal.IdSucursal
                .IdAlmacen = sucursal.IdAlmacen
                .IdTipoPagoFiltro = "all"
                .FechaInicial = GlobalFunctions.DateFromWebApp(factura.FechaInicialTxt)
                .FechaFinal = GlobalFunctions.DateFromWebApp(factura.FechaFinalTxt)

                Dim oCatalogoSATController As New CatalogoSATController
                ' The version comes from the branch's global-invoice configuration, not from
                ' allConfig.
                .Version = oCatalogoSATController.getAllConfigFacturaGlobal2(facturaSucursal.IdSucursal).Version
                .TipoDeComprobante = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaTipoComprobante").Select(Function(p) p.Valor).Single()
                .IdMoneda = allConfig.Where(Function(p) p.IdConfiguracion = "FacturaMoneda").Select(Function(p) p.Valor).Single()
                ' These suffixes include the underscore, so the receiver keys ending in
                ' "FacturaPlataformasRazonSocial" and "FacturaPlataformasRFC" do not also match
                ' them.
                .EmisorRazonSocial = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RazonSocial")).Select(Function(p) p.Valor).Single()
                .EmisorRFC = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RFC")).Select(Function(p) p.Valor).Single()
                .EmisorRegimenFiscal = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("_RegimenFiscal")).Select(Function(p) p.Valor).Single()
                .LugarExpedicion = sucursal.CodigoPostal

                .Fecha = GlobalFunctions.MexicoTime(Now)
                .IdUsoCFDI = factura.IdUsoCFDI
                .Periodicidad = factura.Periodicidad
                ' Month and year come from the start date, so a start date in March 2024 gives
                ' "03" and 2024.
                .Meses = GlobalFunctions.DateFromWebApp(factura.FechaInicialTxt).Month.ToString.PadLeft(2, "0"c)
                .Año = GlobalFunctions.DateFromWebApp(factura.FechaInicialTxt).Year

                .ReceptorRazonSocial = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("FacturaPlataformasRazonSocial")).Select(Function(p) p.Valor).Single()
                .ReceptorRFC = allConfig.Where(Function(p) p.IdConfiguracion.EndsWith("FacturaPlataformasRFC")).Select(Function(p) p.Valor).Single()
                .ReceptorEmail = factura.ReceptorEmail
                .ReceptorEmail2 = factura.ReceptorEmail2

                ' The payment type, method and form are fixed for every platform invoice, whatever
                ' the request contains.
                .IdTipoPago = "TRA"
                .IdMetodoPago = "PUE"
                .IdFormaPago = "03"
                ' SubTotal is stored net of discount, with the discount also kept separately. For
                ' example, 1000 before taxes with a 100 discount gives SubTotal 900 and Descuento
                ' 100.
                .SubTotal = facturaSucursal.SubtotalAntesDeImpuestosFacPlataforma - facturaSucursal.DescuentoMontoFacPlataforma
                .Descuento = facturaSucursal.DescuentoMontoFacPlataforma
                .IVAImporte = facturaSucursal.IVAMontoFacPlataforma
                .IEPSImporte = facturaSucursal.IEPSMontoFacPlataforma
                .TotalImpuestosTrasladados = facturaSucursal.IEPSMontoFacPlataforma + facturaSucursal.IVAMontoFacPlataforma
                .Total = facturaSucursal.TotalFacPlataforma
                ' Percentages are stored as rates, so 16 becomes 0.16.
                .IVATasa = facturaSucursal.IVAPorcentaje * 0.01
                .IEPSTasa = facturaSucursal.IEPSPorcentaje * 0.01
                .IdEventoFactura = facturaSucursal.IdEventoFactura

                .ReferenciaBancaria = factura.ReferenciaBancaria
                ' The transfer date is parsed only when supplied; otherwise the property keeps its
                ' default.
                If Not factura.FechaTransferenciaTxt Is Nothing Then
                    .FechaTransferencia = GlobalFunctions.DateFromWebApp(factura.FechaTransferenciaTxt)
                End If
                .ComisionPT = factura.ComisionPT
                .ComisionCV = factura.ComisionCV
                ' These fields repeat the amount calculation using the branch's totals without
                ' platform commissions, so both views are kept on the same invoice.
                .SubTotalSinComisiones = facturaSucursal.SubtotalAntesDeImpuestos - facturaSucursal.DescuentoMonto
                .DescuentoSinComisiones = facturaSucursal.DescuentoMonto
                .IVAImporteSinComisiones = facturaSucursal.IVAMonto
                .IEPSImporteSinComisiones = facturaSucursal.IEPSMonto
                .TotalImpuestosTrasladadosSinComisiones = facturaSucursal.IEPSMonto + facturaSucursal.IVAMonto
                .TotalSinComisiones = facturaSucursal.Total

                .FechaCreacion = GlobalFunctions.MexicoTime(Date.Now)
                ' The creating user is taken from the validated request token.
                .UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                .IdStatus = "A"

            End With
            _dbEntities.Factura.Add(nFactura)
            _dbEntities.SaveChanges()
            Return nFactura
        End Function

    End Class
End Namespace
