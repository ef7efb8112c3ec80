Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket

Namespace Controllers
    Partial Public Class VentaController
        Inherits ApiController

        ''' <summary>
        ''' Reverses the loyalty points of a sale. For each points movement on its ticket, a mirror
        ''' row is added with a "-C" folio and negated points. The user's balance is then rebuilt
        ''' from all of their movements. If no web user is found, nothing happens.
        ''' </summary>
        Private Sub cancelarVentaPuntos(venta As Venta)
            Dim usuario As UsuarioWeb = _dbEntities.UsuarioWeb.Where(Function(v) v.IdUsuario = venta.IdUsuarioWeb).SingleOrDefault
            If usuario IsNot Nothing Then
                ' The list is loaded in full before the loop, so the reversal rows added inside it
                ' are not iterated.
                Dim movsPuntos As List(Of VentaPuntos) = _dbEntities.VentaPuntos.Where(Function(vp) vp.Ticket = venta.Ticket).ToList
                For Each movPunto As VentaPuntos In movsPuntos
                    ' A movement with PuntosAcumulados 20 and PuntosCanjeados 5 gets a reversal of
                    ' -20 and -5, so the two rows net to zero.
                    Dim puntos As VentaPuntos = New VentaPuntos() With {
                        .Folio = String.Concat(movPunto.Folio, "-C"),
                        .Fecha = MexicoTime(Now),
                        .Ticket = movPunto.Ticket,
                        .IdSucursal = movPunto.IdSucursal,
                        .IdProducto = movPunto.IdProducto,
                        .CodigoProducto = movPunto.CodigoProducto,
                        .Cantidad = movPunto.Cantidad,
                        .PrecioPublico = movPunto.PrecioPublico,
                        .Subtotal = movPunto.Subtotal,
                        .IdUsuarioWeb = movPunto.IdUsuarioWeb,
                        .FolioUsuarioWeb = movPunto.FolioUsuarioWeb,
                        .PuntosAcumulados = movPunto.PuntosAcumulados * -1,
                        .PuntosCanjeados = movPunto.PuntosCanjeados * -1,
                        .AbonoDirecto = False,
                        .Observaciones = "Ticket Cancelado",
                        .IdTipoVenta = movPunto.IdTipoVenta,
                        .FechaCreacion = MexicoTime(Now),
                        .UsuarioCreacion = venta.UsuarioCreacion,
                        .FechaEdicion = MexicoTime(Now)
                    }
                    _dbEntities.VentaPuntos.Add(puntos)
                    _dbEntities.SaveChanges()
                Next
                ' The balance is recalculated over every movement of the user's folio instead of
                ' being adjusted. Sum gives Nothing when there are no rows, and this becomes 0
                ' below. For example, 120 accumulated and 30 redeemed give 90.
                Dim totalPuntosAcumulados As Integer? = _dbEntities.VentaPuntos.Where(Function(s) s.FolioUsuarioWeb = usuario.Folio).Sum(Function(s) s.PuntosAcumulados)
                Dim totalPuntosCanjeados As Integer? = _dbEntities.VentaPuntos.Where(Function(s) s.FolioUsuarioWeb = usuario.Folio).Sum(Function(s) s.PuntosCanjeados)
                usuario.PuntosTotales = If(totalPuntosAcumulados, 0) - If(totalPuntosCanjeados, 0)
                usuario.FechaEdicion = MexicoTime(Now)
                _dbEntities.SaveChanges()
            End If
        End Sub

        ''' <summary>
        ''' Rewrites the pre-tax subtotal and tax amounts of every sale line from its stored
        ''' Subtotal and rates. It then rebuilds each sale's totals from those lines.
        ''' </summary>
        <HttpGet>
        <Route("venta/recalcular")>
        Public Function recalcularImpuestos() As String
            Dim ventasProductos As List(Of VentaProducto) = _dbEntities.VentaProducto.OrderBy(Function(v) v.IdVentaProducto).Select(Function(v) v).ToList
            For Each vp As VentaProducto In ventasProductos
                ' When IEPS applies, both rates come out of the subtotal together. For example, a
                ' Subtotal of 124 with IEPS 8 and IVA 16 gives 124 / 1.24 = 100, so IEPS is 8 and
                ' IVA is 16. With IVA 16 alone, 116 gives 100. When neither rate is positive, the
                ' stored pre-tax value is kept and both amounts become 0.
                If vp.IEPSPorcentaje > 0 Then
                    vp.SubtotalAntesDeImpuestos = Math.Round(vp.Subtotal / (1 + ((vp.IEPSPorcentaje + vp.IVAPorcentaje) / 100)), 6)
                ElseIf vp.IVAPorcentaje > 0 Then
                    vp.SubtotalAntesDeImpuestos = Math.Round(vp.Subtotal / (1 + (vp.IVAPorcentaje / 100)), 6)
                End If
                vp.IVAMonto = Math.Round(vp.SubtotalAntesDeImpuestos * (vp.IVAPorcentaje / 100), 6)
                vp.IEPSMonto = Math.Round(vp.SubtotalAntesDeImpuestos * (vp.IEPSPorcentaje / 100), 6)
            Next
            _dbEntities.SaveChanges()
            ' The sums read the in-memory line objects that were just updated. A sale with no
            ' lines gets 0 in each total.
            Dim ventas As List(Of Venta) = _dbEntities.Venta.OrderBy(Function(v) v.IdVenta).Select(Function(v) v).ToList
            For Each venta As Venta In ventas
                venta.IEPSMonto = ventasProductos.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p.IEPSMonto).Sum()
                venta.IVAMonto = ventasProductos.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p.IVAMonto).Sum()
                venta.SubtotalAntesDeImpuestos = ventasProductos.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p.SubtotalAntesDeImpuestos).Sum()
                venta.Total = ventasProductos.Where(Function(p) p.IdVenta = venta.IdVenta).Select(Function(p) p.Subtotal).Sum()
            Next
            _dbEntities.SaveChanges()
            Return "OK"
        End Function

    End Class
End Namespace
