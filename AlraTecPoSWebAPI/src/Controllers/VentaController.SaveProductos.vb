Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket
Imports System.Data.Entity
Imports System.Web.Http.Cors
Imports Flurl.Http

Namespace Controllers
    Partial Public Class VentaController
        Inherits ApiController

#Region "Fields"
#End Region

        ''' <summary>
        ''' Replaces the sale's lines. When editing, the existing rows are deleted first. Then one
        ''' row is inserted for each incoming line, linked to newVenta.IdVenta, so newVenta must
        ''' already be saved. Promotion codes used on the lines are marked as used. The incoming
        ''' list is returned as it was received, not the saved rows.
        ''' </summary>
        Private Function saveProductos(venta As VentaSaveModel, newVenta As Venta, token As String) As List(Of ProductoVentaModel)
            ' An IdVenta above 0 means an edit. A new sale has no rows to delete.
            If venta.IdVenta > 0 Then
                Dim productos = (From p In _dbEntities.VentaProducto Where p.IdVenta = venta.IdVenta Select p).ToList
                _dbEntities.VentaProducto.RemoveRange(productos)

                _dbEntities.SaveChanges()
            End If

            For Each VentaProducto In venta.AllPartidas
                Dim newProducto As New VentaProducto With {
                        .IdVenta = newVenta.IdVenta,
                        .NumeroPartida = VentaProducto.NumeroPartida,
                        .IdProducto = VentaProducto.IdProducto,
                        .CodigoProducto = VentaProducto.CodigoProducto,
                        .Kit = VentaProducto.Kit,
                        .IdClaveProdServicio = VentaProducto.IdClaveProdServicio,
                        .IdClaveUnidad = VentaProducto.IdClaveUnidad,
                        .Cantidad = VentaProducto.Cantidad,
                        .IdListaPrecio = VentaProducto.IdListaPrecio,
                        .PrecioLista = VentaProducto.PrecioLista,
                        .PrecioPublico = VentaProducto.PrecioPublico,
                        .DescuentoPorcentaje = VentaProducto.DescuentoPorcentaje,
                        .DescuentoMontoUnitario = VentaProducto.DescuentoMontoUnitario,
                        .DescuentoMontoTotal = VentaProducto.DescuentoMontoTotal
                    }
                ' An IdPromocion of 0 or less leaves the line without a promotion.
                If VentaProducto.IdPromocion > 0 Then
                    newProducto.IdPromocion = VentaProducto.IdPromocion
                End If
                If VentaProducto.CodigoPromocion IsNot Nothing AndAlso VentaProducto.CodigoPromocion <> "" Then
                    newProducto.CodigoPromocion = VentaProducto.CodigoPromocion

                    ' The code is looked up by promotion and text. SingleOrDefault throws on
                    ' duplicates. An unknown code is still stored on the line, but nothing is
                    ' marked as used.
                    Dim codigo = (From c In _dbEntities.PromocionCodigo Where c.IdPromocion = VentaProducto.IdPromocion AndAlso c.Codigo = VentaProducto.CodigoPromocion Select c).SingleOrDefault
                    If codigo IsNot Nothing Then
                        codigo.IdSucursal = newVenta.IdSucursal
                        codigo.Usado = True
                        codigo.FechaUso = MexicoTime(Now)
                        codigo.UsuarioUso = ValidateToken(token, False, "").Usuario
                        codigo.FechaEdicion = MexicoTime(Now)
                        codigo.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                        codigo.Sync = Nothing

                        _dbEntities.SaveChanges()
                    End If
                End If
                newProducto.IEPSMonto = VentaProducto.IEPSMonto
                newProducto.IEPSPorcentaje = VentaProducto.IEPSPorcentaje
                newProducto.IVAMonto = VentaProducto.IVAMonto
                newProducto.IVAPorcentaje = VentaProducto.IVAPorcentaje
                newProducto.SubtotalAntesDeImpuestos = VentaProducto.SubtotalAntesDeImpuestos
                newProducto.Subtotal = VentaProducto.Subtotal
                newProducto.IVAMontoPrecioLista = VentaProducto.IVAMontoPrecioLista
                newProducto.IEPSMontoPrecioLista = VentaProducto.IEPSMontoPrecioLista
                newProducto.SubtotalAntesDeImpuestosPrecioLista = VentaProducto.SubtotalAntesDeImpuestosPrecioLista
                newProducto.SubtotalPrecioLista = VentaProducto.SubtotalPrecioLista
                ' The web user and folio come from the sale header, so every line carries the same
                ' ones.
                newProducto.IdUsuarioWeb = venta.IdUsuarioWeb
                newProducto.FolioUsuarioWeb = venta.FolioUsuarioWeb
                ' The model's PuntosAcumulables is stored as PuntosAcumulados.
                newProducto.PuntosAcumulados = VentaProducto.PuntosAcumulables
                newProducto.PuntosCanjeados = VentaProducto.PuntosCanjeados
                ' Uber and Didi override each line's transfer warehouse with the same fixed codes
                ' that saveVenta puts on the header.
                If venta.Uber Then
                    newProducto.IdAlmacenTraspaso = "093"
                ElseIf venta.Didi Then
                    newProducto.IdAlmacenTraspaso = "094"
                Else
                    newProducto.IdAlmacenTraspaso = VentaProducto.IdAlmacenTraspaso
                End If

                _dbEntities.VentaProducto.Add(newProducto)
                ' Each line is saved on its own, so a failure partway through leaves the earlier
                ' lines stored.
                _dbEntities.SaveChanges()
            Next
            Return venta.AllPartidas
        End Function
        ''' <summary>
        ''' Replaces the sale's payment rows. A positive cash amount gives one EFE row, and each
        ''' card gives one row typed by its IdTipoTarjeta. Models of the saved rows are returned
        ''' with their generated ids.
        ''' </summary>
        Private Function savePagos(venta As VentaSaveModel, newVenta As Venta) As List(Of VentaPagoModel)
            Dim guardados As New List(Of VentaPagoModel)
            If venta.IdVenta > 0 Then
                Dim pagos = (From p In _dbEntities.VentaPago Where p.IdVenta = venta.IdVenta Select p).ToList
                _dbEntities.VentaPago.RemoveRange(pagos)

                _dbEntities.SaveChanges()
            End If

            ' Cash is recorded only when positive, together with the amount received and the
            ' change. For example, Efectivo 80 with EfectivoRecibido 100 and Cambio 20.
            If venta.Pago.Efectivo > 0 Then
                Dim newPago As New VentaPago With {
                        .IdVenta = newVenta.IdVenta,
                        .IdTipoPago = "EFE",
                        .Monto = venta.Pago.Efectivo,
                        .EfectivoRecibido = venta.Pago.EfectivoRecibido,
                        .Cambio = venta.Pago.Cambio
                    }

                _dbEntities.VentaPago.Add(newPago)
                ' The save comes before the model is built, so IdVentaPago holds the generated
                ' key.
                _dbEntities.SaveChanges()
                guardados.Add(New VentaPagoModel With {.IdVentaPago = newPago.IdVentaPago, .IdTipoPago = newPago.IdTipoPago, .Monto = newPago.Monto})
            End If

            ' The check is on the card total. When the total is positive, every card gets a row,
            ' including one with a zero amount.
            If venta.Pago.AllTarjetas.Sum(Function(t) t.Monto) > 0 Then
                For Each tarjeta In venta.Pago.AllTarjetas
                    Dim newPago As New VentaPago With {
                            .IdVenta = newVenta.IdVenta,
                            .IdTipoPago = tarjeta.IdTipoTarjeta,
                            .Monto = tarjeta.Monto,
                            .Terminacion = tarjeta.Terminacion,
                            .Aprobacion = tarjeta.Aprobacion
                        }

                    _dbEntities.VentaPago.Add(newPago)
                    _dbEntities.SaveChanges()
                    guardados.Add(New VentaPagoModel With {.IdVentaPago = newPago.IdVentaPago, .IdTipoPago = newPago.IdTipoPago, .Monto = newPago.Monto})
                Next
            End If

            Return guardados
        End Function
        ''' <summary>
        ''' Rebuilds the stock outflow rows for the sale. All existing movements for
        ''' newVenta.IdVenta are deleted, then one negative-quantity row is added for each sold
        ''' product, or for each component of a kit. The additions are stored with one save at the
        ''' end.
        ''' </summary>
        Private Sub saveSucursalMovimiento(venta As VentaSaveModel, newVenta As Venta)
            Dim movimientos = (From m In _dbEntities.SucursalMovimiento Where m.IdVenta = newVenta.IdVenta Select m).ToList
            _dbEntities.SucursalMovimiento.RemoveRange(movimientos)
            _dbEntities.SaveChanges()

            For Each VentaProducto In venta.AllPartidas
                ' Lines with a quantity of 0 or less produce no movement.
                If VentaProducto.Cantidad > 0 Then
                    If VentaProducto.Kit Then
                        ' A kit is broken down into the products listed for it in ProductoKit.
                        Dim incluidos = (From a In _dbEntities.ProductoKit Where a.IdProductoCompra = VentaProducto.IdProducto Order By a.IdProductoCompra Select a).ToList
                        For Each incluido In incluidos
                            ' The quantity is the kit count times the component count. For
                            ' example, 2 kits that each include 3 units give -6. The purchased
                            ' kit's id and code are recorded as well.
                            Dim newMovimiento As New SucursalMovimiento With {
                                    .Fecha = MexicoTime(Now).Date,
                                    .IdTipoProceso = "VEN",
                                    .IdTipoMovimiento = "S",
                                    .IdSucursal = newVenta.IdSucursal,
                                    .IdAlmacenOrigen = newVenta.IdAlmacenOrigen,
                                    .IdVenta = newVenta.IdVenta,
                                    .IdProducto = incluido.IdProductoIncluido,
                                    .CodigoProducto = incluido.CodigoProductoIncluido,
                                    .Kit = True,
                                    .IdProductoCompra = incluido.IdProductoCompra,
                                    .CodigoProductoCompra = incluido.CodigoProductoCompra,
                                    .Cantidad = -1 * VentaProducto.Cantidad * incluido.Cantidad,
                                    .FechaCreacion = MexicoTime(Now),
                                    .UsuarioCreacion = venta.Usuario.Usuario
                                }

                            _dbEntities.SucursalMovimiento.Add(newMovimiento)
                        Next
                    Else
                        ' A plain product gives a single movement of minus its quantity, so
                        ' selling 4 records -4.
                        Dim newMovimiento As New SucursalMovimiento With {
                                .Fecha = MexicoTime(Now).Date,
                                .IdTipoProceso = "VEN",
                                .IdTipoMovimiento = "S",
                                .IdSucursal = newVenta.IdSucursal,
                                .IdAlmacenOrigen = newVenta.IdAlmacenOrigen,
                                .IdVenta = newVenta.IdVenta,
                                .IdProducto = VentaProducto.IdProducto,
                                .CodigoProducto = VentaProducto.CodigoProducto,
                                .Cantidad = -1 * VentaProducto.Cantidad,
                                .FechaCreacion = MexicoTime(Now),
                                .UsuarioCreacion = venta.Usuario.Usuario
                            }

                        _dbEntities.SucursalMovimiento.Add(newMovimiento)
                    End If
                End If
            Next

            _dbEntities.SaveChanges()
        End Sub
    End Class

End Namespace
