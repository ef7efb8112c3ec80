Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.SqlServer
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Cors
Imports System.Web.Mvc
Imports AlraTec.PoS.CFDI_v4
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models


Namespace Controllers
    Partial Public Class CajaCorteController
        Inherits ApiController

        ''' <summary>
        ''' Every query filters by idCajaApertura. When idCajaCorte is greater than zero, only sales
        ''' already assigned to that cut count. When it is zero or negative, only sales of the
        ''' opening with no cut yet (IdCajaCorte is null) count, which reports sales still pending a
        ''' cut.
        ''' </summary>
        Public Function getDatosCorte(ByVal idCajaCorte As Integer, ByVal idCajaApertura As Integer) As CajaCorteTotalModel

            ' Every query below builds its idCajaCorte filter with the same IIf expression, so
            ' changing how cuts are selected means changing each copy. Both IIf arguments are
            ' plain strings, so evaluating both branches has no side effect. Each section is a
            ' separate round trip to the database, run when its ToList is called, in the order
            ' written here.
            Dim CajaCorteTotal As New CajaCorteTotalModel


            ' Total por Categoria
            Dim qryTotalPorCategoria As String =
                "	SELECT  c.Orden, 'TOTAL POR CATEGORIA' as Seccion, v.IdCajaCorte, c.Nombre as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
										JOIN Categoria c ON p.IdCategoria = c.IdCategoria
									WHERE v.IdStatus NOT IN ('CAN') AND
										  v.Cobrado = 1 AND
										  v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY c.Orden, CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte, p.IdCategoria, c.Nombre 
									ORDER BY c.Orden"

            ' Each query groups by CONVERT(varchar, v.Fecha, 10), which formats the date as
            ' mm-dd-yy, and by v.IdSucursal. A session that spans midnight therefore returns one
            ' row per day for the same category. The join on both IdProducto and CodigoProducto
            ' drops sale lines whose code does not match the product row.
            Dim totalPorCategoria = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorCategoria).ToList()
            ' Rows follow ORDER BY c.Orden. When one category yields several rows for different
            ' days or branches, their order within that Orden is whatever the server returns.
            CajaCorteTotal.TotalPorCategoria = totalPorCategoria

            ' Total PT / Compra Venta
            Dim qryTotalPTCompraVenta As String =
                "SELECT  'TOTAL PT/COMPRA-VENTA', v.IdCajaCorte, 
										CASE 
										WHEN c.CompraVenta = 0 THEN 'Producto Terminado'
										WHEN c.CompraVenta = 1 THEN 'Compra Venta'
									END as Descripcion,
									SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
								FROM	Venta v
									JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
									JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									JOIN Categoria c ON p.IdCategoria = c.IdCategoria
								WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
										  v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, c.CompraVenta "

            ' CompraVenta 0 is labelled finished product and 1 resale. Any other value, including
            ' NULL, leaves Descripcion NULL, and those rows form their own group.
            Dim totalPT_CompraVenta = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPTCompraVenta).ToList()
            ' This query has no ORDER BY, so the finished-product and resale rows may come back in
            ' either order.
            CajaCorteTotal.TotalPTCompraVenta = totalPT_CompraVenta


            ' Total por Forma de Pago
            Dim qryTotalPorFormaDePago As String =
                "SELECT	'TOTAL POR FORMA DE PAGO', v.IdCajaCorte,
									tp.Nombre as Descripcion, 
									COUNT(vp.IdVentaPago) as Conteo, null as Precio, SUM(vp.Monto) as Total
								FROM	Venta v
									JOIN VentaPago vp ON v.IdVenta = vp.IdVenta
									JOIN TipoPago tp ON vp.IdTipoPago = tp.IdTipoPago
								WHERE v.IdStatus NOT IN ('CAN') AND
									  v.Cobrado = 1 AND
									  v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, tp.IdTipoPago, tp.Nombre "

            ' Conteo counts payment rows, not sales. A sale split between cash and card adds one
            ' to each payment type.
            Dim totalPorFormaDePago = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorFormaDePago).ToList()
            ' The rows are unsorted, so payment types are not guaranteed to appear in a fixed
            ' sequence.
            CajaCorteTotal.TotalPorFormaDePago = totalPorFormaDePago


            ' Total por Producto
            Dim qryTotalPorProducto As String =
                "SELECT 'TOTAL POR PRODUCTO', v.IdCajaCorte, vp.CodigoProducto + ' - ' + p.Nombre as Descripcion, 
										SUM(vp.Cantidad) as Cantidad, 
										vp.PrecioLista as Precio, 
										SUM(vp.DescuentoMontoTotal) * (-1) as Descuento, 
										SUM(vp.SubTotal) as Total
								FROM	Venta v
									JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
									JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
								WHERE v.IdStatus NOT IN ('CAN') AND
								      v.Cobrado = 1 AND
								      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
								GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, vp.CodigoProducto, p.Nombre, vp.PrecioLista 
								ORDER BY len(vp.CodigoProducto), vp.CodigoProducto"

            ' A product sold at two list prices yields two rows. Descuento is negated so discounts
            ' appear as negative amounts.
            Dim totalPorProducto = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorProducto).ToList()

            ' PrecioLista is both a group key and the Precio column, so each row's Precio is the
            ' one list price shared by every line it sums.
            CajaCorteTotal.TotalPorProducto = totalPorProducto


            ' Cancelacion por Producto
            Dim qryCancelacionesPorProducto As String =
                "SELECT 'TOTAL POR PRODUCTO', v.IdCajaCorte, vp.CodigoProducto + ' - ' + p.Nombre as Descripcion, 
										SUM(vp.Cantidad) as Cantidad, vp.PrecioLista as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									WHERE v.IdStatus IN ('CAN') AND
										  v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, vp.CodigoProducto, p.Nombre, vp.PrecioLista
									ORDER BY len(vp.CodigoProducto), vp.CodigoProducto"

            ' Cancelled sales count here whether or not Cobrado is set. Grouping by PrecioLista
            ' gives one row per product and list price.
            Dim cancelacionesPorProducto = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryCancelacionesPorProducto).ToList()

            ' A session with no cancelled sales gets one placeholder row with Total 0, so this
            ' section is never empty. The row's other fields keep their default values.
            If cancelacionesPorProducto.Count = 0 Then
                Dim cajaCorteDatos = New CajaCorteDatosModel()

                cajaCorteDatos.Descripcion = "No hay ventas canceladas"
                cajaCorteDatos.Total = 0
                cancelacionesPorProducto.Add(cajaCorteDatos)
            End If
            CajaCorteTotal.CancelacionesPorProducto = cancelacionesPorProducto

            ' Total por Promociones
            Dim qryTotalPorPromociones As String =
                "SELECT 'DESCUENTOS POR PROMOCION', v.IdCajaCorte, pr.Nombre as Descripcion, 
										CAST(COUNT(DISTINCT v.Ticket) as FLOAT) as Cantidad, 
										SUM(vp.DescuentoMontoTotal) * (-1) as Descuento
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Promocion pr ON pr.IdPromocion = vp.IdPromocion
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      vp.IdPromocion > 0 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, pr.Nombre
									ORDER BY pr.Nombre"

            ' Cantidad counts distinct tickets per promotion, so a ticket with three discounted
            ' lines counts once; the CAST turns that integer count into a float column. Lines with
            ' IdPromocion of zero or less are excluded.
            Dim totalPorPromociones = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorPromociones).ToList()
            ' Grouping is by pr.Nombre, not IdPromocion, so two promotions that share a name are
            ' summed into one row.
            CajaCorteTotal.TotalPromociones = totalPorPromociones

            ' The unaliased pr.Nombre column sits beside Descripcion, which holds code and product
            ' name. ORDER BY pr.Nombre keeps each promotion's rows together, then sorts them by
            ' code length and code.
            Dim qryTotalPorPromocionesPorProducto As String =
                "SELECT 'DESCUENTOS POR PROMOCION', v.IdCajaCorte, pr.Nombre, vp.CodigoProducto + ' - ' + p.Nombre as Descripcion, 
										SUM(vp.Cantidad) as Cantidad, vp.PrecioLista as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Promocion pr ON pr.IdPromocion = vp.IdPromocion
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									WHERE v.IdStatus NOT IN ('CAN') AND
									      vp.IdPromocion > 0 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") & "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte, pr.Nombre, vp.CodigoProducto, p.Nombre, vp.PrecioLista
									ORDER BY pr.Nombre, len(vp.CodigoProducto), vp.CodigoProducto"

            ' This detail omits the Cobrado filter used in the summary above, so uncharged sales
            ' with promotions are listed too. Within each promotion, rows are split by product and
            ' list price.
            Dim totalPorPromocionesPorProducto = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorPromocionesPorProducto).ToList()
            CajaCorteTotal.PromocionesPorProducto = totalPorPromocionesPorProducto


            ' Total Neto + Impuestos
            Dim qryTotalNetoEImpuestos = "SELECT	1 as Orden, 'TOTAL VENTA NETA E IMPUESTOS', v.IdCajaCorte, 'Venta Neta' as Descripcion, 
										null as Conteo, SUM(v.SubtotalAntesDeImpuestos) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT	2 as Orden, 'TOTAL VENTA NETA E IMPUESTOS', v.IdCajaCorte, 'Impuestos' as Descripcion, 
											null as Conteo, SUM(v.IEPSMonto + v.IVAMonto) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT	3 as Orden, 'TOTAL VENTA NETA E IMPUESTOS', v.IdCajaCorte, 'Total' as Descripcion, 
											null as Conteo, SUM(v.Total) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT	4 as Orden, 'TOTAL VENTA NETA E IMPUESTOS', v.IdCajaCorte, 'Descuentos' as Descripcion, 
											null as Conteo, SUM(v.DescuentoMonto) * (-1) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT	5 as Orden, 'TOTAL VENTA NETA E IMPUESTOS', v.IdCajaCorte, 'Clientes Atendidos' as Descripcion, 
											COUNT(v.Ticket) as Conteo, 0 as Total 
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte"

            ' Each UNION branch returns one line per day and branch, tagged Orden 1 to 5.
            ' Descuentos is negated. Clientes Atendidos carries its figure in Conteo and has Total
            ' 0. A session with no charged sales returns no rows.
            Dim totalNetoEImpuestos = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalNetoEImpuestos).ToList()
            ' The UNION has no ORDER BY, so the Orden column is the only dependable key for
            ' putting these rows in sequence.
            CajaCorteTotal.TotalNetoEImpuestos = totalNetoEImpuestos


            ' Total Final
            Dim qryTotalFinal = "SELECT  0 as Orden,  'TOTAL FINAL', v.IdCajaCorte, 'Sub-total' as Descripcion,
										null as Conteo, SUM(v.DescuentoMonto) + SUM(v.SubtotalAntesDeImpuestos) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  1 as Orden,  'TOTAL FINAL', v.IdCajaCorte, 'Descuentos' as Descripcion,
												null as Conteo, SUM(v.DescuentoMonto) * (-1) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  2 as Orden,  'TOTAL FINAL', v.IdCajaCorte, 'Sub-total antes de Imp' as Descripcion,
												null as Conteo, SUM(v.SubtotalAntesDeImpuestos) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  3 as Orden, 'TOTAL FINAL', v.IdCajaCorte, 'Impuesto IEPS' as Descripcion,
												null as Conteo, SUM(v.IEPSMonto) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  4 as Orden, 'TOTAL FINAL', v.IdCajaCorte, 'Impuesto IVA' as Descripcion,
												null as Conteo, SUM(v.IVAMonto) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  5 as Orden, 'TOTAL FINAL', v.IdCajaCorte, 'Total Final' as Descripcion,
												null as Conteo, SUM(v.Total) as Total
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Cobrado = 1 AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte	
									UNION ALL
									SELECT	6 as Orden, 'TOTAL FINAL', v.IdCajaCorte, 'Clientes Atendidos Sucursal' as Descripcion, 
											COUNT(v.Ticket) as Conteo, 0 as Total 
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      v.Didi = 0 AND v.Rappi = 0 AND v.Uber = 0 AND -- no considera a las apps de reparto
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT	7 as Orden, 'TOTAL FINAL', v.IdCajaCorte, 'Clientes Apps' as Descripcion, 
											COUNT(v.Ticket) as Conteo, 0 as Total 
									FROM	Venta v
									WHERE v.IdStatus NOT IN ('CAN') AND
									      (v.Didi = 1 OR v.Rappi = 1 OR v.Uber = 1) AND
									      v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, v.IdCajaCorte"

            ' Sub-total adds the discount back onto the pre-tax subtotal. For example,
            ' DescuentoMonto 20 and SubtotalAntesDeImpuestos 180 give Sub-total 200, Descuentos
            ' -20 and Sub-total antes de Imp 180. The two customer counts do not filter on
            ' Cobrado. Sucursal counts sales with none of the three app flags set; Apps counts
            ' sales with any of them set.
            Dim TotalFinal = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalFinal).ToList()
            ' As in the previous section, row order is not fixed by the query, so Orden 0 to 7
            ' must be used to lay the rows out.
            CajaCorteTotal.TotalFinal = TotalFinal

            ' This section joins VentaProducto but not Producto. Unlike the per-product app query
            ' below, it therefore keeps lines whose code does not match the product row. A sale
            ' with more than one app flag set is counted under each of those apps.
            Dim qryTotalAppReparto As String =
                "SELECT  0 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 'Uber Eats' as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Uber = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  1 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 'Rappi' as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Rappi = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte
									UNION ALL
									SELECT  2 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 'Didi Food' as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Didi = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte
									ORDER BY 1"

            ' Rows come back as Orden 0 Uber Eats, 1 Rappi and 2 Didi Food, sorted by that tag. An
            ' app with no sales in the session has no row. Cobrado is not filtered in this
            ' section.
            Dim TotalPorAppReparto = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalAppReparto).ToList()
            CajaCorteTotal.TotalPorAppReparto = TotalPorAppReparto


            ' The unnamed len(vp.CodigoProducto) column is there for ORDER BY 1, 4, 5: a UNION can
            ' only be sorted by its output columns. Rows sort by app, then code length, then code,
            ' so code "9" comes before "10".
            Dim qryTotalPorAppProducto As String =
                "SELECT  0 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 
									len(vp.CodigoProducto), vp.CodigoProducto + ' - ' + p.Nombre as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Uber = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte, vp.CodigoProducto, p.Nombre, vp.PrecioLista
									UNION ALL
									SELECT  1 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 
									len(vp.CodigoProducto), vp.CodigoProducto + ' - ' + p.Nombre as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Rappi = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte, vp.CodigoProducto, p.Nombre, vp.PrecioLista
									UNION ALL
									SELECT  2 as Orden, 'TOTAL APP REPARTO' as Seccion, v.IdCajaCorte, 
									len(vp.CodigoProducto), vp.CodigoProducto + ' - ' + p.Nombre as Descripcion,
										SUM(vp.Cantidad) as Cantidad, null as Precio, SUM(vp.SubTotal) as Total
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
									WHERE v.IdStatus NOT IN ('CAN') AND
										v.Didi = 1 AND
										v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
									GROUP BY CONVERT(varchar, v.Fecha, 10), v.IdSucursal, v.IdCajaCorte, vp.CodigoProducto, p.Nombre, vp.PrecioLista
									ORDER BY 1, 4, 5"

            ' Precio is null in every branch, yet PrecioLista is still a group key. A product sold
            ' at two list prices therefore gives two rows with the same Descripcion and no visible
            ' price.
            Dim TotalPorAppProducto = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorAppProducto).ToList()

            ' Orden 0, 1 and 2 in the query above tag Uber, Rappi and Didi rows. These filters
            ' split the single result by that tag, so the numbers here and in the SQL must change
            ' together.
            CajaCorteTotal.TotalUberPorProducto = (From a In TotalPorAppProducto
                                                   Where a.Orden = 0).Select(Function(a) a).ToList()

            CajaCorteTotal.TotalRappiPorProducto = (From a In TotalPorAppProducto
                                                    Where a.Orden = 1).Select(Function(a) a).ToList()

            CajaCorteTotal.TotalDidiPorProducto = (From a In TotalPorAppProducto
                                                   Where a.Orden = 2).Select(Function(a) a).ToList()


            Dim qryTotalPorFidelidad As String =
                "SELECT 'PRODUCTOS CANJEADOS POR FIDELIDAD', vp.CodigoProducto + ' - ' + p.Nombre as Descripcion, 
										SUM(vp.Cantidad) as Cantidad, vp.PrecioLista as Precio, SUM(vp.SubTotal) as Total,
										SUM(vp.DescuentoMontoTotal) * (-1) as Descuento, 
										SUM(vp.PuntosCanjeados) as PuntosCanjeados,
										u.Folio + ' - ' + u.Nombre as UsuarioTxt
									FROM	Venta v
										JOIN VentaProducto vp ON v.IdVenta = vp.IdVenta
										JOIN Producto p ON vp.IdProducto = p.IdProducto AND vp.CodigoProducto = p.CodigoProducto
										JOIN UsuarioWeb u ON u.Folio = vp.FolioUsuarioWeb
									WHERE v.IdStatus NOT IN ('CAN') 
										AND v.Cobrado = 1
										AND v.IdCajaApertura = " & idCajaApertura & IIf(idCajaCorte > 0, " AND v.IdCajaCorte = " & idCajaCorte, " AND v.IdCajaCorte is null ") &
                "
										AND vp.PuntosCanjeados > 0
									GROUP BY CONVERT(varchar, v.Fecha,10), v.IdSucursal, vp.CodigoProducto, p.Nombre, vp.PrecioLista, u.Folio, u.Nombre
									ORDER BY len(vp.CodigoProducto), vp.CodigoProducto"

            ' Only lines that redeemed points and whose FolioUsuarioWeb matches a UsuarioWeb row
            ' are listed. Rows are split by product, list price and user, so two users redeeming
            ' the same product give two rows. IdCajaCorte filters the rows but is neither grouped
            ' nor selected.
            Dim totalPorFidelidad = _dbEntities.Database.SqlQuery(Of CajaCorteDatosModel)(qryTotalPorFidelidad).ToList()
            CajaCorteTotal.TotalPorFidelidad = totalPorFidelidad


            ' Each section is a list that may be empty, except CancelacionesPorProducto, which
            ' always holds at least one row.
            Return CajaCorteTotal

        End Function

        ''' <summary>
        ''' The branch's cut for a whole day: the sections of getDatosCorte over every sale of
        ''' idSucursal dated that day, whatever its till opening or cut, with the same filters,
        ''' plus the day's invoices by type and the charged sales not yet invoiced
        ''' (TotalFacturacion).
        ''' </summary>
        Public Function getDatosCorteDiario(ByVal idSucursal As String, ByVal fecha As Date) As CajaCorteTotalModel
            ' The day is the half-open span from midnight of fecha to the next midnight, so any
            ' time part of fecha is ignored. A sale stamped exactly at the next midnight belongs
            ' to the following day. For example, fecha at 15:30 gives inicio at 00:00 of that day
            ' and final at 00:00 of the next.
            Dim inicio As Date = fecha.Date
            Dim final As Date = inicio.AddDays(1)
            Dim CajaCorteTotal As New CajaCorteTotalModel

            ' All of the branch's sales for the day are loaded once, cancelled and uncharged ones
            ' included, with no till opening or cut filter. Every later section filters this
            ' in-memory list through activa and cobrada instead of repeating the status tests in
            ' SQL.
            Dim ventas = _dbEntities.Venta.Where(Function(v) v.IdSucursal = idSucursal AndAlso v.Fecha >= inicio AndAlso v.Fecha < final).ToList()
            ' Lines and payments are fetched by the ids in this dictionary. The ventaDe lookups
            ' inside activa, cobrada and the app predicates therefore always find their sale.
            Dim ventaDe = ventas.ToDictionary(Function(v) v.IdVenta)
            Dim idsVenta = ventaDe.Keys.ToList()
            ' Mirrors IdStatus NOT IN ('CAN'). VB string comparison treats Nothing as an empty
            ' string, so a sale with no status counts as active here.
            Dim activa = Function(idVenta As Integer) ventaDe(idVenta).IdStatus <> "CAN"
            ' Charged means active and Cobrado set. This is the same pair of conditions the
            ' charged SQL sections of getDatosCorte apply.
            Dim cobrada = Function(idVenta As Integer) activa(idVenta) AndAlso ventaDe(idVenta).Cobrado

            ' As in getDatosCorte, a line counts only when its code matches its product's code.
            Dim partidas = _dbEntities.VentaProducto.Where(Function(vp) idsVenta.Contains(vp.IdVenta)).ToList()
            ' Only the products these lines reference are fetched, one entry per distinct
            ' IdProducto.
            Dim idsProducto = partidas.Select(Function(vp) vp.IdProducto).Distinct().ToList()
            ' Include loads each product's Categoria in the same query, so the category sections
            ' below read it without further queries. The dictionary is keyed by IdProducto, the
            ' key every later lookup uses.
            Dim productos = _dbEntities.Producto.Include("Categoria").Where(Function(p) idsProducto.Contains(p.IdProducto)).ToDictionary(Function(p) p.IdProducto)
            ' After this step every remaining line has an entry in productos whose CodigoProducto
            ' equals the line's code, which are the same lines the SQL join on IdProducto and
            ' CodigoProducto keeps. The productos(...) lookups below and inside totalesPorProducto
            ' depend on this. A line that skipped this filter would raise KeyNotFoundException
            ' there.
            partidas = partidas.Where(Function(vp) productos.ContainsKey(vp.IdProducto) AndAlso productos(vp.IdProducto).CodigoProducto = vp.CodigoProducto).ToList()
            ' Lines of charged sales feed these sections: category, finished product, product,
            ' promotion summary and loyalty. Cancellations, promotion detail and the app sections
            ' start from partidas instead.
            Dim partidasCobradas = partidas.Where(Function(vp) cobrada(vp.IdVenta)).ToList()

            ' Lines whose product has no category are dropped, as the inner join to Categoria
            ' does. Grouping is by the Categoria object, and products loaded through one context
            ' share one instance per category, so each category forms one group. For example,
            ' lines with Cantidad 2 and 3 and Subtotal 40 and 60 in one category give Cantidad 5
            ' and Total 100. The date and branch are fixed, so there is no per-day split.
            CajaCorteTotal.TotalPorCategoria = partidasCobradas.Where(Function(vp) productos(vp.IdProducto).Categoria IsNot Nothing).
                GroupBy(Function(vp) productos(vp.IdProducto).Categoria).OrderBy(Function(g) g.Key.Orden).
                Select(Function(g) New CajaCorteDatosModel With {.Orden = g.Key.Orden, .Seccion = "TOTAL POR CATEGORIA", .Descripcion = g.Key.Nombre,
                                                                 .Cantidad = g.Sum(Function(vp) vp.Cantidad), .Total = g.Sum(Function(vp) vp.Subtotal)}).ToList()

            ' CompraVenta True is labelled Compra Venta, False Producto Terminado, and Nothing
            ' leaves Descripcion Nothing, matching the SQL CASE. With no OrderBy, groups come out
            ' in the order their first line appears in partidasCobradas.
            CajaCorteTotal.TotalPTCompraVenta = partidasCobradas.Where(Function(vp) productos(vp.IdProducto).Categoria IsNot Nothing).
                GroupBy(Function(vp) productos(vp.IdProducto).Categoria.CompraVenta).
                Select(Function(g) New CajaCorteDatosModel With {.Seccion = "TOTAL PT/COMPRA-VENTA",
                                                                 .Descripcion = If(g.Key.HasValue, If(g.Key.Value, "Compra Venta", "Producto Terminado"), Nothing),
                                                                 .Cantidad = g.Sum(Function(vp) vp.Cantidad), .Total = g.Sum(Function(vp) vp.Subtotal)}).ToList()

            ' Only the sale id, amount and payment type name are fetched, and the TipoPago
            ' navigation becomes a join in the generated SQL. Payments of every sale of the day
            ' are read, and the charged ones are picked in memory next.
            Dim pagos = (From vp In _dbEntities.VentaPago
                         Where idsVenta.Contains(vp.IdVenta)
                         Select vp.IdVenta, vp.Monto, vp.TipoPago.Nombre).ToList()
            ' Grouping is by the payment type name alone, so two types sharing a Nombre form one
            ' row. Conteo is the number of payment records in the group. No ordering is applied.
            CajaCorteTotal.TotalPorFormaDePago = pagos.Where(Function(p) cobrada(p.IdVenta)).GroupBy(Function(p) p.Nombre).
                Select(Function(g) New CajaCorteDatosModel With {.Seccion = "TOTAL POR FORMA DE PAGO", .Descripcion = g.Key,
                                                                 .Conteo = g.Count(), .Total = g.Sum(Function(p) p.Monto)}).ToList()

            ' Same shape as the SQL product section: one row per code, product name and list
            ' price, built from charged lines only.
            CajaCorteTotal.TotalPorProducto = totalesPorProducto(partidasCobradas, productos)

            ' Cancelled lines are taken from partidas whether or not the sale was charged, as in
            ' the SQL cancellations query. Not activa selects the sales whose IdStatus is CAN.
            CajaCorteTotal.CancelacionesPorProducto = totalesPorProducto(partidas.Where(Function(vp) Not activa(vp.IdVenta)), productos)
            If CajaCorteTotal.CancelacionesPorProducto.Count = 0 Then
                CajaCorteTotal.CancelacionesPorProducto.Add(New CajaCorteDatosModel With {.Descripcion = "No hay ventas canceladas", .Total = 0})
            End If

            ' Every promotion's id and name are read. ToList runs the projection in SQL before the
            ' dictionary is built in memory.
            Dim promociones = _dbEntities.Promocion.Select(Function(p) New With {p.IdPromocion, p.Nombre}).ToList().ToDictionary(Function(p) p.IdPromocion, Function(p) p.Nombre)
            ' A line counts as promoted when its IdPromocion has a value that exists in the
            ' promotion table, which stands in for the SQL join to Promocion. There is no separate
            ' greater-than-zero test.
            Dim conPromocion As Func(Of VentaProducto, Boolean) = Function(vp) vp.IdPromocion.HasValue AndAlso promociones.ContainsKey(vp.IdPromocion.Value)
            ' Groups are by promotion name, so promotions sharing a name merge, and they are
            ' sorted by that name. Cantidad is the number of distinct sales, not lines: one sale
            ' with three lines under the same promotion adds 1. Descuento is the negated sum of
            ' the lines' discount amounts.
            CajaCorteTotal.TotalPromociones = partidasCobradas.Where(conPromocion).GroupBy(Function(vp) promociones(vp.IdPromocion.Value)).OrderBy(Function(g) g.Key).
                Select(Function(g) New CajaCorteDatosModel With {.Seccion = "DESCUENTOS POR PROMOCION", .Descripcion = g.Key,
                                                                 .Cantidad = g.Select(Function(vp) vp.IdVenta).Distinct().Count(),
                                                                 .Descuento = g.Sum(Function(vp) vp.DescuentoMontoTotal) * -1}).ToList()
            ' The promotion detail uses active lines whether charged or not, like its SQL
            ' counterpart. Each promotion's lines go through totalesPorProducto, and SelectMany
            ' flattens the groups in name order, so rows keep promotion order, then code order.
            ' The rows carry no promotion name, and their Seccion is TOTAL POR PRODUCTO.
            CajaCorteTotal.PromocionesPorProducto = partidas.Where(Function(vp) activa(vp.IdVenta) AndAlso conPromocion(vp)).
                GroupBy(Function(vp) promociones(vp.IdPromocion.Value)).OrderBy(Function(g) g.Key).
                SelectMany(Function(g) totalesPorProducto(g, productos)).ToList()

            ' Sales of the day that were charged, as the SQL sections of getDatosCorte take them.
            Dim cobradas = ventas.Where(Function(v) cobrada(v.IdVenta)).ToList()
            ' Customer counts look at active sales whether charged or not. Or evaluates all three
            ' flags. A sale with none set counts for the branch, and one with any set counts for
            ' the apps, so each active sale falls in exactly one of the two lists.
            Dim sucursal = ventas.Where(Function(v) activa(v.IdVenta) AndAlso Not (v.Uber Or v.Rappi Or v.Didi)).ToList()
            Dim apps = ventas.Where(Function(v) activa(v.IdVenta) AndAlso (v.Uber Or v.Rappi Or v.Didi)).ToList()
            ' Both lists are created before the check below, so they are empty rather than Nothing
            ' when there are no charged sales.
            CajaCorteTotal.TotalNetoEImpuestos = New List(Of CajaCorteDatosModel)
            CajaCorteTotal.TotalFinal = New List(Of CajaCorteDatosModel)
            ' With no charged sales the money rows are left out, just as the SQL returns no rows
            ' in that case. The customer rows below may still be added.
            If cobradas.Count > 0 Then
                ' Each figure is summed once over the charged sales and reused by both sections,
                ' so the matching rows in TotalNetoEImpuestos and TotalFinal always agree.
                Dim descuentos As Double = cobradas.Sum(Function(v) v.DescuentoMonto)
                Dim subtotal As Double = cobradas.Sum(Function(v) v.SubtotalAntesDeImpuestos)
                Dim ieps As Double = cobradas.Sum(Function(v) v.IEPSMonto)
                Dim iva As Double = cobradas.Sum(Function(v) v.IVAMonto)
                Dim total As Double = cobradas.Sum(Function(v) v.Total)
                With CajaCorteTotal.TotalNetoEImpuestos
                    .Add(New CajaCorteDatosModel With {.Orden = 1, .Seccion = "TOTAL VENTA NETA E IMPUESTOS", .Descripcion = "Venta Neta", .Total = subtotal})
                    .Add(New CajaCorteDatosModel With {.Orden = 2, .Seccion = "TOTAL VENTA NETA E IMPUESTOS", .Descripcion = "Impuestos", .Total = ieps + iva})
                    .Add(New CajaCorteDatosModel With {.Orden = 3, .Seccion = "TOTAL VENTA NETA E IMPUESTOS", .Descripcion = "Total", .Total = total})
                    .Add(New CajaCorteDatosModel With {.Orden = 4, .Seccion = "TOTAL VENTA NETA E IMPUESTOS", .Descripcion = "Descuentos", .Total = descuentos * -1})
                    ' Clientes Atendidos is the number of charged sales in the list, one per sale.
                    .Add(New CajaCorteDatosModel With {.Orden = 5, .Seccion = "TOTAL VENTA NETA E IMPUESTOS", .Descripcion = "Clientes Atendidos", .Conteo = cobradas.Count, .Total = 0})
                End With
                With CajaCorteTotal.TotalFinal
                    ' Sub-total puts the discount back on top of the pre-tax subtotal, the same
                    ' arithmetic as the SQL version.
                    .Add(New CajaCorteDatosModel With {.Orden = 0, .Seccion = "TOTAL FINAL", .Descripcion = "Sub-total", .Total = descuentos + subtotal})
                    .Add(New CajaCorteDatosModel With {.Orden = 1, .Seccion = "TOTAL FINAL", .Descripcion = "Descuentos", .Total = descuentos * -1})
                    .Add(New CajaCorteDatosModel With {.Orden = 2, .Seccion = "TOTAL FINAL", .Descripcion = "Sub-total antes de Imp", .Total = subtotal})
                    .Add(New CajaCorteDatosModel With {.Orden = 3, .Seccion = "TOTAL FINAL", .Descripcion = "Impuesto IEPS", .Total = ieps})
                    .Add(New CajaCorteDatosModel With {.Orden = 4, .Seccion = "TOTAL FINAL", .Descripcion = "Impuesto IVA", .Total = iva})
                    .Add(New CajaCorteDatosModel With {.Orden = 5, .Seccion = "TOTAL FINAL", .Descripcion = "Total Final", .Total = total})
                End With
            End If
            ' Orden 6 and 7 follow the money rows. Each is added only when its count is above
            ' zero, just as the SQL yields no row for an empty group. When nothing was charged,
            ' TotalFinal can therefore hold only these rows.
            If sucursal.Count > 0 Then
                CajaCorteTotal.TotalFinal.Add(New CajaCorteDatosModel With {.Orden = 6, .Seccion = "TOTAL FINAL", .Descripcion = "Clientes Atendidos Sucursal", .Conteo = sucursal.Count, .Total = 0})
            End If
            If apps.Count > 0 Then
                CajaCorteTotal.TotalFinal.Add(New CajaCorteDatosModel With {.Orden = 7, .Seccion = "TOTAL FINAL", .Descripcion = "Clientes Apps", .Conteo = apps.Count, .Total = 0})
            End If

            ' Delivery apps in the order Uber Eats, Rappi, Didi Food (Orden 0, 1, 2).
            Dim nombresApp = {"Uber Eats", "Rappi", "Didi Food"}
            ' Index i ties together four things: the label in nombresApp, the flag tested here,
            ' the Orden of the summary row and partidasApp(i). The two arrays must keep the same
            ' order.
            Dim esApp As Func(Of Venta, Boolean)() = {Function(v) v.Uber, Function(v) v.Rappi, Function(v) v.Didi}
            ' For each app, these are the active lines of sales with that flag, charged or not.
            ' Since partidas was already filtered by product code, mismatched lines are left out
            ' of both the summary and the per-product lists. A sale with two flags set appears
            ' under both apps.
            Dim partidasApp = esApp.Select(Function(esDeApp) partidas.Where(Function(vp) activa(vp.IdVenta) AndAlso esDeApp(ventaDe(vp.IdVenta))).ToList()).ToList()
            CajaCorteTotal.TotalPorAppReparto = New List(Of CajaCorteDatosModel)
            For i As Integer = 0 To nombresApp.Length - 1
                ' An app with no lines gets no summary row, so Orden values can skip; for example,
                ' only 0 and 2 may be present.
                If partidasApp(i).Count > 0 Then
                    CajaCorteTotal.TotalPorAppReparto.Add(New CajaCorteDatosModel With {.Orden = i, .Seccion = "TOTAL APP REPARTO", .Descripcion = nombresApp(i),
                                                                                        .Cantidad = partidasApp(i).Sum(Function(vp) vp.Cantidad), .Total = partidasApp(i).Sum(Function(vp) vp.Subtotal)})
                End If
            Next
            ' Indexes 0, 1 and 2 follow esApp, so they select the Uber, Rappi and Didi lines in
            ' that order.
            CajaCorteTotal.TotalUberPorProducto = totalesPorProducto(partidasApp(0), productos)
            CajaCorteTotal.TotalRappiPorProducto = totalesPorProducto(partidasApp(1), productos)
            CajaCorteTotal.TotalDidiPorProducto = totalesPorProducto(partidasApp(2), productos)

            ' Lines that redeemed points, per loyalty user (UsuarioWeb by folio).
            Dim folios = partidasCobradas.Where(Function(vp) If(vp.PuntosCanjeados, 0) > 0 AndAlso vp.FolioUsuarioWeb IsNot Nothing).Select(Function(vp) vp.FolioUsuarioWeb).Distinct().ToList()
            ' folios holds each distinct FolioUsuarioWeb of charged lines that redeemed points.
            ' If(..., 0) treats a missing PuntosCanjeados as zero. The matching users are then
            ' read in one query by folio.
            Dim usuariosWeb = _dbEntities.UsuarioWeb.Where(Function(u) folios.Contains(u.Folio)).ToList()
            CajaCorteTotal.TotalPorFidelidad = New List(Of CajaCorteDatosModel)
            ' Each user found gets one block of rows. A folio with no UsuarioWeb row gives no
            ' rows, as the inner join in the SQL version does. Users come in the order the query
            ' returns them, and within a user, rows sort by code length and code.
            For Each usuarioWeb In usuariosWeb
                ' The lambda below compares each line's FolioUsuarioWeb with this folio, so only
                ' this user's redeeming lines are summed.
                Dim folio As String = usuarioWeb.Folio
                ' The helper sets Seccion to TOTAL POR PRODUCTO, so it is overwritten here.
                ' PuntosCanjeados is already summed inside the helper.
                For Each item In totalesPorProducto(partidasCobradas.Where(Function(vp) If(vp.PuntosCanjeados, 0) > 0 AndAlso vp.FolioUsuarioWeb = folio), productos)
                    item.Seccion = "PRODUCTOS CANJEADOS POR FIDELIDAD"
                    item.UsuarioTxt = usuarioWeb.Folio & " - " & usuarioWeb.Nombre
                    CajaCorteTotal.TotalPorFidelidad.Add(item)
                Next
            Next

            ' These are the branch's non-cancelled invoices for the same day window. The join to
            ' TipoFactura supplies the type's Orden and Nombre, and an invoice with no matching
            ' type is left out.
            Dim facturas = (From f In _dbEntities.Factura
                            Join t In _dbEntities.TipoFactura On f.IdTipoFactura Equals t.IdTipoFactura
                            Where f.IdSucursal = idSucursal AndAlso f.Fecha >= inicio AndAlso f.Fecha < final AndAlso f.IdStatus <> "CAN"
                            Select t.Orden, t.Nombre, f.Total).ToList()
            ' The Key modifier makes the anonymous type compare by Orden and Nombre, so each
            ' invoice type forms one group. Cantidad is the number of invoices and Total their
            ' summed amounts. Rows follow the type's Orden.
            CajaCorteTotal.TotalFacturacion = facturas.GroupBy(Function(f) New With {Key f.Orden, Key f.Nombre}).OrderBy(Function(g) g.Key.Orden).
                Select(Function(g) New CajaCorteDatosModel With {.Seccion = "FACTURACION", .Descripcion = g.Key.Nombre,
                                                                 .Cantidad = g.Count(), .Total = g.Sum(Function(f) f.Total)}).ToList()
            ' The Sin facturar row is always appended, even with Total 0, so TotalFacturacion is
            ' never empty. It adds up Total for charged sales whose Facturado flag is not set.
            CajaCorteTotal.TotalFacturacion.Add(New CajaCorteDatosModel With {.Seccion = "FACTURACION", .Descripcion = "Sin facturar",
                                                                               .Total = cobradas.Where(Function(v) Not v.Facturado).Sum(Function(v) v.Total)})

            ' Every section list is set and non-null. CancelacionesPorProducto and
            ' TotalFacturacion hold at least one row, and the others may be empty.
            Return CajaCorteTotal
        End Function

        ''' <summary>
        ''' One row per product and list price, like the product sections of getDatosCorte, sorted
        ''' by code length and code; Descuento is negated.
        ''' </summary>
        Private Function totalesPorProducto(ByVal partidas As IEnumerable(Of VentaProducto), ByVal productos As Dictionary(Of Integer, Producto)) As List(Of CajaCorteDatosModel)
            ' Each group is one code, product name and list price. Key makes the anonymous type's
            ' equality use all three. Every line's IdProducto must be a key of productos, which
            ' the filtering in getDatosCorteDiario ensures. Sorting by code length before code
            ' puts "9" ahead of "10", as ORDER BY len(...) does in the SQL. Lines whose
            ' PuntosCanjeados is Nothing add nothing to that sum. An empty input gives an empty
            ' list.
            Return partidas.GroupBy(Function(vp) New With {Key vp.CodigoProducto, Key productos(vp.IdProducto).Nombre, Key vp.PrecioLista}).
                OrderBy(Function(g) g.Key.CodigoProducto.Length).ThenBy(Function(g) g.Key.CodigoProducto).
                Select(Function(g) New CajaCorteDatosModel With {.Seccion = "TOTAL POR PRODUCTO", .Descripcion = g.Key.CodigoProducto & " - " & g.Key.Nombre,
                                                                 .Cantidad = g.Sum(Function(vp) vp.Cantidad), .Precio = g.Key.PrecioLista,
                                                                 .Descuento = g.Sum(Function(vp) vp.DescuentoMontoTotal) * -1,
                                                                 .PuntosCanjeados = g.Sum(Function(vp) vp.PuntosCanjeados),
                                                                 .Total = g.Sum(Function(vp) vp.Subtotal)}).ToList()
        End Function

    End Class
End Namespace
