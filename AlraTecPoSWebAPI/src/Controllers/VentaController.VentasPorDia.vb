' Builds a daily sales report for one branch, a set of branches or a branch type, optionally
' narrowed by payment type and a date range, and returns it as an HTTP response. The endpoint
' checks the token, resolves the branch selector into an IN clause, then runs seven raw SQL
' queries that all share one growing parameter dictionary. The first query yields the day rows
' that are returned; the other six are merged into those rows by date, adding app-sales totals,
' invoiced and pending totals, and pastry counts.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class VentaController
        Inherits System.Web.Http.ApiController

#Region "Reportes"
        ''' <summary>
        ''' All five route segments are required, so callers send "-" to mean "not given" for the
        ''' branch, payment type or dates.
        ''' </summary>
        <Web.Http.HttpGet>
        <Web.Http.Route("venta/getAllVentasPorDia/{idSucursal}/{idTipoPago}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        Public Function getAllVentasPorDia(<FromUri> idSucursal As String, <FromUri> idTipoPago As String, <FromUri> fechaInicioTxt As String, <FromUri> fechaFinTxt As String, <FromUri> token As String) As HttpResponseMessage
            ' The client address goes to both token checks, and metodo identifies the request in
            ' the Unauthorized error body.
            Dim IP As String = HttpContext.Current.Request.UserHostAddress
            Dim metodo = "venta/getAllVentasPorDia/" & idSucursal & "/" & idTipoPago & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token

            If ValidateToken(token, True, IP).Valido = False Then
                Return Me.Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo,
                                                                                        "El token es inválido"))
            End If

            ' With both dates as "-", the window runs from one month back to tomorrow in Mexico
            ' time. On the 15th, the start is the 15th of the previous month and the end is the
            ' 16th; AddMonths clamps the day, so the 31st maps to the previous month's last day.
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                Dim fechaFin As Date = MexicoTime(Now)
                fechaFin = fechaFin.AddMonths(-1)
                fechaInicioTxt = fechaFin.ToString("yyyy-MM-dd")

                fechaFin = MexicoTime(Now)
                fechaFin = fechaFin.AddDays(1)
                fechaFinTxt = fechaFin.ToString("yyyy-MM-dd")
            End If

            ' The same token check is repeated to read the user id, which limits the "-"/"000"
            ' branch list and feeds the active-branch lookups.
            Dim id As Short = ValidateToken(token, True, IP).IdUsuario
            Dim where As String = String.Empty
            Dim parametros As New Dictionary(Of String, Object)
            ' Adds a value to the shared dictionary under the next sequential name and returns
            ' that name for splicing into SQL. For example, branch "S01" and payment "EF" become
            ' @p0 and @p1, and the dates become @p2 and @p3. A Nothing value is stored as an empty
            ' string.
            Dim agregarParametro = Function(valor As String) As String
                                       Dim nombre As String = "@p" & parametros.Count
                                       parametros.Add(nombre, If(valor, String.Empty))
                                       Return nombre
                                   End Function
            ' Builds new SqlParameter objects on every call, because one SqlParameter cannot
            ' belong to two command parameter collections. Each query receives the full set,
            ' including names it does not use.
            Dim crearParametros = Function() parametros.Select(Function(kv) CObj(New SqlParameter(kv.Key, kv.Value))).ToArray()

            ' "-" or "000" selects the user's own branches. When the user's Sucursales value is
            ' Nothing or contains "000", no branch condition is added. Single throws unless
            ' exactly one user row matches.
            If idSucursal = "-" Or idSucursal = "000" Then
                Dim sucursales As String = (From u In _dbEntities.Usuario Where u.IdUsuario = id Select listaIds = u.Sucursales).Single
                If sucursales IsNot Nothing AndAlso sucursales.Split(","c).Contains("000") = False Then
                    ' The literal first element means each comma-separated item can be appended
                    ' with a leading comma. Items are passed on untrimmed.
                    where = " AND v.IdSucursal IN ('x-x'"
                    For Each item In sucursales.Split(",")
                        where = where & "," & agregarParametro(item)
                    Next
                    where = where & ") "
                End If

            ElseIf idSucursal = "PLS" Then
                ' Only active branches returned for this user whose type is "PLS" are used.
                Dim sucursalController As New SucursalController()
                Dim listaSucursales = sucursalController.getAllSucursalesActivas2(id)
                Dim listaSucursalesPLS = (From s In listaSucursales Where s.IdTipoSucursal = "PLS" Select s).ToList()
                Dim sucursales As String = ""
                For Each itemSucursal In listaSucursalesPLS
                    If sucursales.Length > 0 Then sucursales = sucursales & ","
                    sucursales = sucursales & agregarParametro(itemSucursal.IdSucursal)
                Next
                ' When no branch qualifies, the literal keeps the IN list non-empty, because SQL
                ' Server rejects an empty IN ().
                where = " AND v.IdSucursal IN (" & If(sucursales.Length > 0, sucursales, "'x-x'") & ") "
            ElseIf idSucursal.Contains("C:") Then
                ' The branch type is the text after the first colon: "C:XYZ" gives "XYZ". Contains
                ' matches anywhere, so "AC:B" yields "B". The literal fallback below works as in
                ' the PLS branch.
                Dim CadenaSeleccionada = idSucursal.Split(":")(1)
                Dim sucursalController As New SucursalController()
                Dim listaSucursales = (From s In sucursalController.getAllSucursalesActivas2(id)
                                       Where s.IdTipoSucursal = CadenaSeleccionada Select s).ToList()
                Dim sucursales As String = ""
                For Each itemSucursal In listaSucursales
                    If sucursales.Length > 0 Then sucursales = sucursales & ","
                    sucursales = sucursales & agregarParametro(itemSucursal.IdSucursal)
                Next
                where = " AND v.IdSucursal IN (" & If(sucursales.Length > 0, sucursales, "'x-x'") & ") "
            Else
                ' Any other value is treated as one branch id.
                where = " AND v.IdSucursal IN (" & agregarParametro(idSucursal) & ") "
            End If

            Dim join As String = String.Empty
            Dim pago As String = String.Empty
            ' "-" and "all" both mean every payment type. Otherwise the join and the condition are
            ' added to the sales and pastry queries, but not to the three invoicing queries.
            If idTipoPago <> "-" AndAlso idTipoPago <> "all" Then
                join = " JOIN ventaPago vpg ON v.IdVenta = vpg.IdVenta "
                pago = " AND vpg.IdTipoPago = " & agregarParametro(idTipoPago) & " "
            End If

            ' These names are allocated after all branch and payment names, so their position
            ' depends on how many parameters came before.
            Dim paramFechaInicio As String = agregarParametro(fechaInicioTxt)
            Dim paramFechaFin As String = agregarParametro(fechaFinTxt)

            ' Sums non-app sales (uber, didi and rappi all 0) per calendar day, newest first.
            ' subtotal adds the discount back to the pre-tax subtotal, and the discount is negated
            ' so it reads as a deduction. The date condition is added only when neither date text
            ' is "-".
            Dim ventasPorDia As String = "SELECT convert(date, v.fecha) as Fecha, 
		                                    sum(v.SubtotalAntesDeImpuestos + v.DescuentoMonto) as subtotal,
                                            sum(v.DescuentoMonto) * (-1) as DescuentoMonto,
		                                    sum(v.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                                            sum(v.IEPSMonto) as IEPSMonto,
                                            sum(v.IVAMonto) as IVAMonto,
                                            sum(v.Total) as Total, 
                                            sum(v.Cantidad) as Cantidad
                                        FROM venta v
                                            " & join & "
                                        WHERE v.IdStatus = 'A' 
                                            AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 " & where & pago &
                                          IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                              " AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                          AND convert(date, v.fecha) <= " & paramFechaFin & " ", "") & "
                                GROUP BY convert(date, v.fecha)
                                ORDER BY convert(date, v.fecha) DESC"
            ' This list supplies the day rows; a day missing here is absent from the response,
            ' even if other queries have data for it.
            Dim ventas As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(ventasPorDia, crearParametros()).ToList()

            ' Uses the same shape and filters for sales where any app flag is 1. Only Total is
            ' read later, as TotalApps.
            Dim ventasAppsPorDia As String = "SELECT convert(date, v.fecha) as Fecha, 
		                                    sum(v.SubtotalAntesDeImpuestos + v.DescuentoMonto) as subtotal,
                                            sum(v.DescuentoMonto) * (-1) as DescuentoMonto,
		                                    sum(v.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                                            sum(v.IEPSMonto) as IEPSMonto,
                                            sum(v.IVAMonto) as IVAMonto,
                                            sum(v.Total) as Total, 
                                            sum(v.Cantidad) as Cantidad
                                        FROM venta v
                                            " & join & "
                                        WHERE v.IdStatus = 'A' 
                                            AND (v.uber = 1 OR v.didi = 1 OR v.rappi = 1) " & where & pago &
                                              IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                                  " AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                  AND convert(date, v.fecha) <= " & paramFechaFin & " ", "") & "
                                        GROUP BY convert(date, v.fecha)
                                        ORDER BY convert(date, v.fecha) DESC"
            Dim ventasApps As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(ventasAppsPorDia, crearParametros()).ToList()

            ' Calcular total facturacion cliente
            Dim facturasCliente As String = "SELECT convert(date, v.fecha) as Fecha, 
                                                ISNULL(SUM(v.total), 0) as Total
											FROM Venta v
											WHERE v.Ticket IN (SELECT fv.Ticket 
		                                                            FROM FacturaVenta fv
			                                                            JOIN factura f ON f.IdFactura = fv.IdFactura
		                                                            WHERE f.IdStatus = 'A'
                                                                        AND f.IdTipoFactura = 'CLI') 
												AND v.IdStatus = 'A'
												AND (v.uber = 0 AND v.Rappi = 0 AND v.Didi = 0) " & where & "
                                                AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                AND convert(date, v.fecha) <= " & paramFechaFin & "
                                            GROUP BY convert(date, v.fecha)"
            Dim ventasFacturadas As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(facturasCliente, crearParametros()).ToList
            ' Calcular total facturacion global
            Dim facturasGlobal As String = "SELECT convert(date, v.fecha) as Fecha, 
                                                ISNULL(SUM(v.total), 0) as Total
											FROM Venta v
											WHERE v.Ticket IN (SELECT fv.Ticket 
		                                                            FROM FacturaVenta fv
			                                                            JOIN factura f ON f.IdFactura = fv.IdFactura
		                                                            WHERE f.IdStatus = 'A'
                                                                        AND f.IdTipoFactura = 'GLO') 
												AND v.IdStatus = 'A'
												AND (v.uber = 0 AND v.Rappi = 0 AND v.Didi = 0) " & where & "
                                                AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                AND convert(date, v.fecha) <= " & paramFechaFin & "
                                            GROUP BY convert(date, v.fecha)"
            Dim ventasGlobal As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(facturasGlobal, crearParametros()).ToList
            ' Calcular total por facturar
            Dim porFacturar As String = "SELECT convert(date, v.fecha) as Fecha, 
                                                ISNULL(SUM(v.total), 0) as Total
											FROM Venta v
											WHERE v.Ticket NOT IN (SELECT fv.Ticket 
		                                                            FROM FacturaVenta fv
			                                                            JOIN factura f ON f.IdFactura = fv.IdFactura
		                                                            WHERE f.IdStatus = 'A') 
												AND v.IdStatus = 'A'
												AND (v.uber = 0 AND v.Rappi = 0 AND v.Didi = 0) " & where & "
                                                AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                AND convert(date, v.fecha) <= " & paramFechaFin & "
                                            GROUP BY convert(date, v.fecha)"
            Dim ventasPorFacturar As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(porFacturar, crearParametros()).ToList

            ' Counts units sold per day in category 'PAST'. Without an app-flag condition, app
            ' sales are included here too.
            Dim masVendidosPasteles As String = "SELECT convert(date, v.fecha) as Fecha, 
                                            convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                        FROM venta v
                                            JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                            JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                            " & join & "
                                        WHERE v.IdStatus = 'A' 
                                            AND p.IdCategoria IN ('PAST')" & where & pago &
                                              IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                                  " AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                  AND convert(date, v.fecha) <= " & paramFechaFin & " ", "") & "
                                        GROUP BY convert(date, v.fecha)
                                        ORDER BY convert(date, v.fecha) DESC"
            Dim pasteles As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(masVendidosPasteles, crearParametros()).ToList()
            ' Works like the pastry count, but for category 'PAY'.
            Dim masVendidosPays As String = "SELECT convert(date, v.fecha) as Fecha, 
                                            convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                        FROM venta v
                                            JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                            JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                            " & join & "
                                        WHERE v.IdStatus = 'A' 
                                            AND p.IdCategoria IN ('PAY')" & where & pago &
                                              IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-",
                                                  " AND convert(date, v.fecha) >= " & paramFechaInicio & " 
                                                  AND convert(date, v.fecha) <= " & paramFechaFin & " ", "") & "
                                        GROUP BY convert(date, v.fecha)
                                        ORDER BY convert(date, v.fecha) DESC"
            Dim pays As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(masVendidosPays, crearParametros()).ToList()

            ' Rounds amounts to two decimals with halves away from zero (10.125 becomes 10.13) and
            ' attaches a readable date text.
            For Each item In ventas
                item.FechaTxt = FechaMayusculasMinusculas(item.Fecha)
                item.Subtotal = Math.Round(item.Subtotal, 2, MidpointRounding.AwayFromZero)
                item.DescuentoMonto = Math.Round(item.DescuentoMonto, 2, MidpointRounding.AwayFromZero)
                item.SubtotalAntesDeImpuestos = Math.Round(item.SubtotalAntesDeImpuestos, 2, MidpointRounding.AwayFromZero)
                item.IEPSMonto = Math.Round(item.IEPSMonto, 2, MidpointRounding.AwayFromZero)
                item.IVAMonto = Math.Round(item.IVAMonto, 2, MidpointRounding.AwayFromZero)
                item.Total = Math.Round(item.Total, 2, MidpointRounding.AwayFromZero)
                ' Every secondary query groups by the same converted date, so each has at most one
                ' row per day and SingleOrDefault cannot find duplicates. A day with no matching
                ' row gets the type's default value.
                item.TotalApps = (From c In ventasApps Where c.Fecha = item.Fecha Select c.Total).SingleOrDefault
                item.CantidadPasteles = (From c In pasteles Where c.Fecha = item.Fecha Select c.Cantidad).SingleOrDefault
                item.CantidadPays = (From c In pays Where c.Fecha = item.Fecha Select c.Cantidad).SingleOrDefault
                item.TotalFacturacionCliente = (From f In ventasFacturadas Where f.Fecha = item.Fecha Select f.Total).SingleOrDefault()
                item.TotalFacturacionGlobal = (From f In ventasGlobal Where f.Fecha = item.Fecha Select f.Total).SingleOrDefault()
                item.TotalFacturacionPendiente = (From f In ventasPorFacturar Where f.Fecha = item.Fecha Select f.Total).SingleOrDefault()
            Next

            ' Web API serializes the enriched list, with one entry per day that has non-app sales.
            Return Me.Request.CreateResponse(HttpStatusCode.OK, ventas)
        End Function

#End Region

    End Class
End Namespace
