Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class VentaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Builds one summary row per branch from the sale header rows, leaving out sales flagged
        ''' uber, didi or rappi. Three more queries with the same filters give units of category
        ''' PAST, units of category PAY and kilograms sold per branch. Their results are merged into
        ''' the summary rows in memory by IdSucursal.
        ''' </summary>
        <Route("venta/getAllVentasPorSucursal/{idSucursal}/{idTipoPago}/{fechaInicioTxt}/{fechaFinTxt}/{token}"),
             HttpGet()>
        Public Function getAllVentasPorSucursal(<FromUri> ByVal idSucursal As String, <FromUri> ByVal idTipoPago As String, <FromUri()> ByVal fechaInicioTxt As String, <FromUri()> ByVal fechaFinTxt As String,
                                                <FromUri> ByVal token As String) As HttpResponseMessage
            Dim endpoint As String = "venta/getAllVentasPorSucursal/" & idSucursal & "/" & idTipoPago & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
            Dim ipAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, endpoint, "El token es inválido"))
            End If

            ' Only when both dates are "-" do they become today through tomorrow in Mexico time. A
            ' single "-" leaves the date condition out of all four queries.
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                fechaInicioTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
                fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")
            End If

            ' The token is already validated, so this second decryption only reads the user id
            ' stored in it.
            Dim userId As Integer = GlobalFunctions.ValidateToken(token, True, ipAddress).IdUsuario

            Dim filtroSucursal As String = String.Empty
            If idSucursal = "-" Or idSucursal = "000" Then
                Dim sucursalesUsuario As String = (From u In _dbEntities.Usuario Where u.IdUsuario = userId Select u.Sucursales).Single()
                ' A null list, or one containing "000", means the user is unrestricted, so no
                ' branch condition is added. Otherwise the user's comma-separated ids are quoted
                ' into an IN list: "S1,S2" becomes IN ('x-x','S1','S2').
                If sucursalesUsuario IsNot Nothing AndAlso Not sucursalesUsuario.Split(","c).Contains("000") Then
                    filtroSucursal = " AND v.IdSucursal IN ('x-x'" ' 'x-x' se agrega para evitar dejar un row en false y evitar que truene el query principal
                    Dim sucursalesArr() As String = sucursalesUsuario.Split(",")
                    For Each sucursal In sucursalesArr
                        filtroSucursal &= ",'" & sucursal & "'"
                    Next
                    filtroSucursal &= ") "
                End If
            Else
                If idSucursal = "PLS" Then
                    Dim sc As New SucursalController
                    ' Keeps the PLS-type branches among those getAllSucursalesActivas2 returns for
                    ' the user. An empty list leaves only the 'x-x' entry in the IN clause.
                    Dim lsucursales As List(Of SucursalModel) = sc.getAllSucursalesActivas2(userId).Where(Function(s) s.IdTipoSucursal = "PLS").Select(Function(s) s).ToList
                    Dim sucursales As String = ""
                    For Each sucursal As SucursalModel In lsucursales
                        If sucursales.Length > 0 Then sucursales &= ","
                        sucursales &= "'" & sucursal.IdSucursal & "'"
                    Next
                    filtroSucursal = " AND v.IdSucursal IN (" & If(sucursales.Length > 0, sucursales, "'x-x'") & ") "
                Else
                    If idSucursal.Contains("C:") Then
                        ' Unlike the per-product and per-category reports, "C:x" here keeps
                        ' branches whose IdConcesion equals x exactly, not those whose id merely
                        ' contains x.
                        Dim ciudad As String = idSucursal.Split(":")(1)
                        Dim sc As New SucursalController
                        Dim lsucursales As List(Of SucursalModel) = sc.getAllSucursalesActivas2(userId).Where(Function(s) s.IdConcesion = ciudad).Select(Function(s) s).ToList
                        Dim sucursales As String = ""
                        For Each sucursal As SucursalModel In lsucursales
                            If sucursales.Length > 0 Then sucursales &= ","
                            sucursales &= "'" & sucursal.IdSucursal & "'"
                        Next
                        filtroSucursal = " AND v.IdSucursal IN (" & If(sucursales.Length > 0, sucursales, "'x-x'") & ") "
                    Else
                        ' Any other value is a single branch id. Its @idSucursal value is always
                        ' supplied through parametrosSql, whichever branch of this If ran.
                        filtroSucursal = " AND v.IdSucursal IN (@idSucursal) "
                    End If
                End If

            End If

            Dim filtroJoinPagos As String = String.Empty
            Dim filtroPagos As String = String.Empty
            ' "-" and "all" mean any payment type. Otherwise the join gives one row per matching
            ' payment, so header sums and ticket counts repeat for each payment of that type.
            If idTipoPago <> "-" AndAlso idTipoPago <> "all" Then
                filtroJoinPagos = " JOIN ventaPago vpa ON v.IdVenta = vpa.IdVenta "
                filtroPagos = " AND vpa.IdTipoPago = @idTipoPago "
            End If

            ' A Func is used so every query gets a fresh array of SqlParameter objects. A
            ' SqlParameter cannot belong to two parameter collections, so sharing one array across
            ' the four SqlQuery calls would throw. All four parameters are always passed, whether
            ' or not the text uses them.
            Dim parametrosSql As Func(Of Object()) = Function() New Object() {New SqlParameter("@idSucursal", idSucursal),
                                                                              New SqlParameter("@idTipoPago", idTipoPago),
                                                                              New SqlParameter("@fechaInicio", fechaInicioTxt),
                                                                              New SqlParameter("@fechaFin", fechaFinTxt)}

            ' Sums come from the venta header rows, not from product lines. subtotal is the
            ' pre-tax amount before discount, DescuentoMonto is negated, and ClientesAtendidos
            ' counts rows with a non-null ticket. The label joins IdAlmacen and Nombre with " - ",
            ' and rows are ordered by IdAlmacen.
            Dim query As String = "SELECT v.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
		                            sum(v.SubtotalAntesDeImpuestos + v.DescuentoMonto) as subtotal,
                                    sum(v.DescuentoMonto) * (-1) as DescuentoMonto,
		                            sum(v.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                                    sum(v.IEPSMonto) as IEPSMonto,
                                    sum(v.IVAMonto) as IVAMonto,
                                    sum(v.Total) as Total,
                                    sum(v.Cantidad) as Cantidad,
                                    count(v.ticket) as ClientesAtendidos
                                FROM venta v
                                    JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                    " & filtroJoinPagos & "
                                WHERE v.IdStatus = 'A' 
                                    AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 " & filtroSucursal & filtroPagos &
                                    IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                          AND convert(date, v.fecha) <= @fechaFin ", "") &
                                "
                                GROUP BY v.IdSucursal, suc.IdAlmacen, suc.Nombre
                                ORDER BY suc.IdAlmacen, v.IdSucursal"
            Dim ventas = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(query, parametrosSql.Invoke()).ToList

            ' Counts units of category PAST per branch as an int. It uses the same payment join,
            ' branch, platform and date filters as the main query, so its rows line up with the
            ' summary rows.
            Dim queryPasteles As String = "SELECT v.IdSucursal,
		                                        convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                            FROM venta v
                                                JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                                " & filtroJoinPagos & "
                                            WHERE v.IdStatus = 'A' 
                                                AND p.IdCategoria IN ('PAST') 
                                                AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 " & filtroSucursal & filtroPagos &
                                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                                      AND convert(date, v.fecha) <= @fechaFin ", "") &
                                            "
                                            GROUP BY v.IdSucursal"
            Dim pasteles = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(queryPasteles, parametrosSql.Invoke()).ToList

            ' Same as the PAST query, but for category PAY.
            Dim queryPayas As String = "SELECT v.IdSucursal,
		                                        convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad
                                            FROM venta v
                                                JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                                " & filtroJoinPagos & "
                                            WHERE v.IdStatus = 'A' 
                                                AND p.IdCategoria IN ('PAY') 
                                                AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 " & filtroSucursal & filtroPagos &
                                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                                      AND convert(date, v.fecha) <= @fechaFin ", "") &
                                            "
                                            GROUP BY v.IdSucursal"
            Dim payas = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(queryPayas, parametrosSql.Invoke()).ToList

            ' The inner query totals quantity per branch and product, truncates it to int and
            ' multiplies it by the product's PesoEnKilos; the outer query sums those per branch.
            ' For example, 3 units of a 0.5 kg product and 2 of a 1.2 kg product give 1.5 + 2.4 =
            ' 3.9. Products with a weight of zero or less are excluded.
            Dim queryKilos As String = "SELECT tmp.IdSucursal, sum(tmp.kilos) as CantidadKilos
                                          FROM
                                            (
                                                SELECT v.IdSucursal, vp.CodigoProducto,
	                                                convert(int, isnull(sum(vp.Cantidad), 0)) as Cantidad,
	                                                p.PesoEnKilos, 
	                                                convert(int, isnull(sum(vp.Cantidad), 0)) * p.PesoEnKilos as Kilos
                                                FROM venta v
                                                    JOIN ventaProducto vp ON vp.IdVenta = v.IdVenta
                                                    JOIN producto p ON p.CodigoProducto = vp.CodigoProducto
                                                    JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                                                    " & filtroJoinPagos & "
                                                WHERE v.IdStatus = 'A' 
                                                    AND p.PesoEnKilos > 0 
                                                    AND v.uber = 0 AND v.didi = 0 AND v.rappi = 0 " & filtroSucursal & filtroPagos &
                                                    IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                                          AND convert(date, v.fecha) <= @fechaFin ", "") &
                                                "
                                                GROUP BY v.IdSucursal, vp.CodigoProducto, p.PesoEnKilos
                                            ) tmp
                                            GROUP BY tmp.IdSucursal"
            Dim kilos = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(queryKilos, parametrosSql.Invoke()).ToList

            ' Each grouped query returns a branch at most once, so the SingleOrDefault lookups
            ' below find one match or none. A branch missing from a list gets 0.
            For Each venta As VentaReporteModel In ventas
                ' The summary query selects no fecha column, so this text is built from whatever
                ' Fecha value the model holds by default.
                venta.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(venta.Fecha)
                venta.Subtotal = System.Math.Round(venta.Subtotal, 2, MidpointRounding.AwayFromZero)
                venta.DescuentoMonto = System.Math.Round(venta.DescuentoMonto, 2, MidpointRounding.AwayFromZero)
                venta.SubtotalAntesDeImpuestos = System.Math.Round(venta.SubtotalAntesDeImpuestos, 2, MidpointRounding.AwayFromZero)
                venta.IEPSMonto = System.Math.Round(venta.IEPSMonto, 2, MidpointRounding.AwayFromZero)
                venta.IVAMonto = System.Math.Round(venta.IVAMonto, 2, MidpointRounding.AwayFromZero)
                venta.Total = System.Math.Round(venta.Total, 2, MidpointRounding.AwayFromZero)
                venta.CantidadPasteles = pasteles.Where(Function(c) c.IdSucursal = venta.IdSucursal).Select(Function(c) c.Cantidad).SingleOrDefault
                venta.CantidadPays = payas.Where(Function(c) c.IdSucursal = venta.IdSucursal).Select(Function(c) c.Cantidad).SingleOrDefault
                venta.CantidadKilos = kilos.Where(Function(c) c.IdSucursal = venta.IdSucursal).Select(Function(c) c.CantidadKilos).SingleOrDefault

                ' Uses the Total already rounded above, then rounds again to two decimals: 1500.00
                ' over 40 tickets gives 37.50.
                venta.TicketPromedio = System.Math.Round(venta.Total / venta.ClientesAtendidos, 2, MidpointRounding.AwayFromZero)

            Next

            Return Request.CreateResponse(HttpStatusCode.OK, ventas)
        End Function
    End Class
End Namespace
