' Rebuilds the links between an invoice and its sales, then copies the platform-commission figures
' from the branch model onto each stored sale and its line items. It first deletes every existing
' FacturaVenta row for the invoice and inserts one numbered row per sale in allVentas. It then
' looks up each sale of facturaSucursal.AllVentas by Ticket and each of its partidas by id, and
' overwrites their commission and tax amounts. All stages share the _dbEntities context and save
' separately, so a failure in a later stage leaves the earlier ones committed.
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports SKIA.PrintTicket
Imports System.Linq
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Net.Http.Formatting
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.FuncionesComunes.v14
Imports System.Net.Mail

Namespace Controllers
    Partial Public Class FacturaController
        Inherits System.Web.Http.ApiController

        Private Sub saveFacturaPlataformasVentas(newFactura As Factura, allVentas As List(Of Venta), facturaSucursal As VentaPorSucursalModel)
            'remueve las ventas amarradas a la factura
            Dim fvRemove = (From v In Me._dbEntities.FacturaVenta
                            Where v.IdFactura = newFactura.IdFactura
                            Select v).ToList

            Me._dbEntities.FacturaVenta.RemoveRange(fvRemove)
            ' Saving the deletes before any inserts lets the new rows reuse the same IdFactura-NNN
            ' keys without clashing with the old ones.
            Me._dbEntities.SaveChanges()

            'todas las ventas se agregan a FacturaVenta
            Dim fvNo As Integer = 1
            For Each venta In allVentas
                Dim newFacturaVenta As New FacturaVenta
                ' For example, IdFactura "F10" and the third sale give "F10-003"; PadLeft only
                ' pads, so a thousandth sale yields a four-digit suffix.
                newFacturaVenta.IdFacturaVenta = (newFactura.IdFactura & "-" & fvNo.ToString.PadLeft(3, "0"c))
                newFacturaVenta.IdFactura = newFactura.IdFactura
                newFacturaVenta.IdVenta = venta.IdVenta
                newFacturaVenta.Ticket = venta.Ticket
                newFacturaVenta.Sync = Nothing
                newFacturaVenta.FechaSync = Nothing
                newFacturaVenta.IdTipoPagoFiltro = "all"

                Me._dbEntities.FacturaVenta.Add(newFacturaVenta)
                fvNo += 1
            Next
            Me._dbEntities.SaveChanges()

            'actualiza las comisiones de plataformas en las ventas y partidas
            For Each v In facturaSucursal.AllVentas
                ' Single throws if no sale, or more than one, has this Ticket.
                Dim venta = Me._dbEntities.Venta.Single(Function(x) x.Ticket = v.Ticket)
                venta.ComisionPT = newFactura.ComisionPT
                venta.ComisionCV = newFactura.ComisionCV

                venta.SubTotalConComisiones = v.SubtotalAntesDeImpuestosFacPlataforma
                venta.DescuentoConComisiones = v.DescuentoMontoFacPlataforma
                venta.IVAImporteConComisiones = v.IVAMontoFacPlataforma
                venta.IEPSImporteConComisiones = v.IEPSMontoFacPlataforma
                ' Transferred taxes are IVA plus IEPS, e.g. 16 + 8 = 24.
                venta.TotalImpuestosTrasladadosConComisiones = v.IVAMontoFacPlataforma + v.IEPSMontoFacPlataforma
                venta.TotalConComisiones = v.TotalFacPlataforma

                Me._dbEntities.SaveChanges()

                For Each p In v.AllPartidas
                    Dim partida = Me._dbEntities.VentaProducto.Single(Function(x) x.IdVentaProducto = p.IdVentaProducto)
                    partida.ComisionPT = newFactura.ComisionPT
                    partida.ComisionCV = newFactura.ComisionCV
                    partida.SubTotalConComisiones = p.SubtotalAntesDeImpuestosFacPlataforma
                    partida.IVAImporteConComisiones = p.IVAMontoFacPlataforma
                    partida.IEPSImporteConComisiones = p.IEPSMontoFacPlataforma
                    partida.TotalConComisiones = p.SubtotalFacPlataforma
                Next
                ' Each sale's partida changes are saved in one call after its loop.
                Me._dbEntities.SaveChanges()
            Next
        End Sub

    End Class
End Namespace
