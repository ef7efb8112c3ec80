Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers

    ''' <summary>
    ''' Web API controller with two GET endpoints: one returns a per-day series for a chart, the
    ''' other returns per-branch totals with coordinates for a map. Both endpoints validate the
    ''' token, turn the branch list into plain branch ids, and pick a private builder by a type
    ''' string. That builder writes a parameterised SQL aggregate over sales lines that are not
    ''' cancelled and runs it on the shared entity context.
    ''' </summary>
    Public Class ChartController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Shared by all eight builders and by the stored-branch lookup in both endpoints; every
        ''' query in this class goes through this context.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        ''' <summary>
        ''' Every route segment is required, so callers send "-" for an unused text filter and 0 for
        ''' an unused numeric one; the builders read those values as "no filter".
        ''' </summary>
        <HttpGet>
        <Route("chart/getAllDatosParaChart/{tipoChart}/{sucursalesTxt}/{idCategoria}/{idProducto}/{fechaInicialTxt}/{fechaFinalTxt}/{idPromocion}/{ventaConImpuestos}/{token}")>
        Public Function getAllDatosParaChart(<FromUri> tipoChart As String, <FromUri> sucursalesTxt As String, <FromUri> idCategoria As String, <FromUri> idProducto As Integer, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idPromocion As Integer, <FromUri> ventaConImpuestos As Integer, <FromUri> token As String) As HttpResponseMessage

            ' Rebuilt path used only to identify the request in the Unauthorized error body.
            Dim requestTxt As String = "chart/getAllDatosParaChart/" & tipoChart & "/" & sucursalesTxt & "/" & idCategoria & "/" & idProducto & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & idPromocion & "/" & ventaConImpuestos & "/" & token
            Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
            ' An invalid token returns 401 at once, before any branch lookup or sales query runs.
            If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, requestTxt, "El token es inválido"))
            Else
                ' Validation runs a second time only to read the user id; it gets the same token
                ' and ip as the check above.
                Dim idUsuario As Integer = GlobalFunctions.ValidateToken(token, True, ip).IdUsuario

                ' "-" or any "000" substring makes the stored branch list of the current user
                ' replace the caller's list. Single throws unless exactly one Usuario row matches
                ' idUsuario.
                If sucursalesTxt = "-" Or sucursalesTxt.Contains("000") Then
                    sucursalesTxt = (From u In _dbEntities.Usuario
                                    Where u.IdUsuario = idUsuario
                                    Select u.Sucursales).Single
                    ' A null stored list, or one with an exact "000" entry, becomes "-" and so
                    ' disables branch filtering downstream. Example: stored "000,5" gives "-",
                    ' stored "5,8" gives "5,8". The test above matches "000" as a substring; this
                    ' one matches whole entries only.
                    If sucursalesTxt Is Nothing OrElse sucursalesTxt.Split(","c).Contains("000") Then
                        sucursalesTxt = "-"
                    End If
                End If

                ' Every "PLS" substring becomes the comma-joined ids of this user's active
                ' branches whose IdTipoSucursal is "PLS". Example: "PLS,7" with such branches 3
                ' and 4 becomes "3,4,7"; with none it becomes ",7", which leaves an empty entry.
                If sucursalesTxt.Contains("PLS") Then
                    Dim ssc As New SucursalController
                    Dim listSuc = ssc.getAllSucursalesActivas2(idUsuario)

                    Dim sucursales = (From s In listSuc
                                      Where s.IdTipoSucursal = "PLS"
                                                Select s).ToList

                    ' Joined by hand, with a comma before every id except the first.
                    Dim sucursalesTxtTmp As String = ""
                    For Each suc In sucursales
                        If sucursalesTxtTmp.Length > 0 Then
                            sucursalesTxtTmp &= ","
                        End If
                        sucursalesTxtTmp &= suc.IdSucursal
                    Next
                    sucursalesTxt = sucursalesTxt.Replace("PLS", sucursalesTxtTmp)
                End If

                ' Each "C:<id>" entry is replaced by the ids of this user's active branches whose
                ' IdConcesion equals <id>. The For Each walks the split taken when the loop
                ' starts, and each pass rewrites only the entry exactly equal to valor. Example:
                ' "C:5,9" with branches 10 and 11 in concession 5 becomes "10,11,9".
                If sucursalesTxt.Contains("C:") Then
                    For Each valor As String In sucursalesTxt.Split(",")
                        If valor.Contains("C:") Then
                            ' Text after the first colon; an entry with no text after "C:" yields
                            ' an empty concession id.
                            Dim _idConcesion As String = valor.Split(":")(1)

                            Dim ssc As New SucursalController
                            ' Active branches are fetched again for every "C:" entry, not shared
                            ' between entries.
                            Dim listSuc = ssc.getAllSucursalesActivas2(idUsuario)

                            Dim sucursales = (From s In listSuc
                                              Where s.IdConcesion = _idConcesion
                                                Select s).ToList

                            Dim sucursalesTxtTmp As String = ""
                            For Each suc In sucursales
                                If sucursalesTxtTmp.Length > 0 Then
                                    sucursalesTxtTmp &= ","
                                End If
                                sucursalesTxtTmp &= suc.IdSucursal
                            Next
                            ' Re-splits the current string so that earlier replacements stay in
                            ' place and only entries equal to valor change.
                            sucursalesTxt = String.Join(",", sucursalesTxt.Split(",").Select(Function(x) If(x = valor, sucursalesTxtTmp, x)))
                        End If
                    Next
                End If

                ' An unrecognised tipoChart matches no Case, so this freshly constructed model
                ' comes back unchanged with status 200.
                Dim model As New ChartDataModel
                Select Case tipoChart
                    Case "VentaDinero"
                        model = getAllChartDataVentaDinero(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "VentaPiezas"
                        model = getAllChartDataVentaPiezas(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "VentaPesoEnKilos"
                        model = getAllChartDataVentaPesoEnKilos(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "DescDinero"
                        model = getAllChartDataDescDinero(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                End Select

                Return Request.CreateResponse(HttpStatusCode.OK, model)
            End If
        End Function

        ''' <summary>
        ''' Builds one "Venta" dataset with a point per calendar day, giving the summed sale amount
        ''' rounded to two decimals. All eight builders share the filter steps below; they differ
        ''' only in the summed expression, the grouping and how rows become points.
        ''' </summary>
        Private Function getAllChartDataVentaDinero(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As ChartDataModel
            Dim model As New ChartDataModel
            model.datasets = New List(Of ChartDatasetModel)

            Dim newDataset As New ChartDatasetModel
            newDataset.label = "Venta"
            newDataset.backgroundColor = "rgba(0,136,0,0.6)"
            newDataset.borderColor = "#008800"
            newDataset.borderWidth = 1
            newDataset.data = New List(Of ChartPointModel)

            ' The dataset is attached before it is filled, and the points added later through
            ' newDataset land in this model.
            model.datasets.Add(newDataset)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)
            ' The default range applies only when both bounds are "-": from MexicoTime today minus
            ' 30 days through today, as yyyy-MM-dd, which is 31 inclusive days.
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' The 'x-x' literal starts the IN list, so each parameter can be appended with a
            ' leading comma. Names come from parametros.Count, which is still 0 here, so they are
            ' unique. Example: "12,15" gives " AND v.IdSucursal IN ('x-x',@suc0,@suc1) " with
            ' values "12" and "15".
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            ' "PyP" selects the two fixed categories, "-" adds no category filter, and any other
            ' value is matched as one parameter.
            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            ' For an Integer, Nothing is 0, so the product filter applies to any non-zero id,
            ' written into the SQL as a number.
            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            ' Promotion codes: a positive id keeps lines of that promotion that carry a discount,
            ' -1 keeps any discounted line, -2 keeps only undiscounted lines, and 0 adds nothing.
            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            ' 0 sums the pre-tax subtotal and 1 sums the subtotal; the column name is placed
            ' directly inside SUM in the query.
            Dim campoDeVenta As String = ""
            If ventaConImpuestos = 0 Then
                campoDeVenta = "vp.subtotalAntesDeImpuestos"
            ElseIf ventaConImpuestos = 1 Then
                campoDeVenta = "vp.subtotal"
            End If

            Dim filtroFechas As String = ""
            ' After the defaulting above, this is skipped only when exactly one bound is "-", and
            ' then there is no date limit at all. Both bounds are inclusive and compare the date
            ' part only.
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' Cancelled sales (IdStatus 'CAN') are always excluded, and where begins with AND so
            ' it extends that fixed condition. Grouping by the date part gives one row per day
            ' that has matching lines, so days without sales produce no point; ORDER BY keeps the
            ' x values in time order.
            Dim sql As String = "SELECT convert(date, v.Fecha) as fecha, 
                                    SUM(" & campoDeVenta & ") as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY convert(date, v.Fecha)
                                ORDER BY convert(date, v.Fecha)"

            ' Result columns fecha and valor are mapped onto ChartModel by name.
            Dim chartData = _dbEntities.Database.SqlQuery(Of ChartModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                Dim newP As New ChartPointModel
                newP.x = row.Fecha.ToString("yyyy-MM-dd")
                ' Example: a day totalling 1234.567 is plotted as 1234.57.
                newP.y = Math.Round(row.Valor, 2)
                newDataset.data.Add(newP)
            Next

            Return model
        End Function

        ''' <summary>
        ''' Builds a "Piezas" dataset with the summed line quantity per day, using the same filters
        ''' as the amount series; ventaConImpuestos is accepted but not read here.
        ''' </summary>
        Private Function getAllChartDataVentaPiezas(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As ChartDataModel
            Dim model As New ChartDataModel
            model.datasets = New List(Of ChartDatasetModel)

            Dim newDataset As New ChartDatasetModel
            newDataset.label = "Piezas"
            newDataset.backgroundColor = "rgba(56,128,255,0.6)"
            newDataset.borderColor = "#183C6E"
            newDataset.borderWidth = 1
            newDataset.data = New List(Of ChartPointModel)

            model.datasets.Add(newDataset)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)
            ' Same 31-day default as the other builders, used only when both bounds are "-".
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Branch parameters are added first, so they are named from @suc0 upward.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            ' A zero product id means no product filter.
            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' SUM of vp.cantidad per day, with the same cancellation exclusion and chronological
            ' ordering as the amount series.
            Dim sql As String = "SELECT convert(date, v.Fecha) as fecha, 
                                    SUM(vp.cantidad) as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY convert(date, v.Fecha)
                                ORDER BY convert(date, v.Fecha)"

            Dim chartData = _dbEntities.Database.SqlQuery(Of ChartModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                Dim newP As New ChartPointModel
                newP.x = row.Fecha.ToString("yyyy-MM-dd")
                ' Quantities are passed through without rounding, unlike the amount, weight and
                ' discount series.
                newP.y = row.Valor
                newDataset.data.Add(newP)
            Next

            Return model
        End Function

        ''' <summary>
        ''' Builds a "Peso en Kg" dataset: total kilograms sold per day, worked out per product from
        ''' quantity times the product's PesoEnKilos.
        ''' </summary>
        Private Function getAllChartDataVentaPesoEnKilos(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As ChartDataModel
            Dim model As New ChartDataModel
            model.datasets = New List(Of ChartDatasetModel)

            Dim newDataset As New ChartDatasetModel
            newDataset.label = "Peso en Kg"
            newDataset.backgroundColor = "rgba(89, 14, 81, 0.6)"
            newDataset.borderColor = "#380732"
            newDataset.borderWidth = 1
            newDataset.data = New List(Of ChartPointModel)

            model.datasets.Add(newDataset)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)

            ' Same 31-day default window as the other builders.
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Same IN-list construction as in the other builders, with @suc0, @suc1 and so on
            ' bound in order.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            ' Category handling matches the other builders: "PyP", "-" or a single parameter.
            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            ' Promotion filters reach the inner query, so only matching lines count toward weight.
            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' The inner query groups by day and product so that each product's summed quantity is
            ' multiplied by its own weight; the outer query then adds the products for each day.
            ' Example: on one day, 3 units at 0.5 kg plus 2 units at 1.2 kg give 1.5 + 2.4 = 3.9.
            Dim sql As String = "SELECT
	                                tmp.fecha, sum(tmp.PesoTotal) as valor
                                FROM
	                                (
                                    SELECT convert(date, v.Fecha) as fecha, 
		                                p.idProducto, p.codigoProducto, 
		                                sum(vp.cantidad) as cantidad, p.PesoEnKilos, sum(vp.cantidad) * p.PesoEnKilos as PesoTotal
	                                FROM ventaProducto vp
		                                JOIN venta v ON v.IdVenta = vp.IdVenta
		                                JOIN producto p ON p.IdProducto = vp.IdProducto
	                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                    GROUP BY convert(date, v.Fecha), p.idProducto, p.codigoProducto, p.PesoEnKilos
	                                ) tmp
                                GROUP BY tmp.fecha
                                ORDER BY tmp.fecha"

            ' Each outer row supplies fecha and valor for one day's point.
            Dim chartData = _dbEntities.Database.SqlQuery(Of ChartModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                Dim newP As New ChartPointModel
                newP.x = row.Fecha.ToString("yyyy-MM-dd")
                ' Rounded to two decimals, as in the amount series.
                newP.y = Math.Round(row.Valor, 2)
                newDataset.data.Add(newP)
            Next

            Return model
        End Function

        ''' <summary>
        ''' Builds a "Descuento" dataset with the summed line discount amount per day;
        ''' ventaConImpuestos is accepted but not read here.
        ''' </summary>
        Private Function getAllChartDataDescDinero(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As ChartDataModel
            Dim model As New ChartDataModel
            model.datasets = New List(Of ChartDatasetModel)

            Dim newDataset As New ChartDatasetModel
            newDataset.label = "Descuento"
            newDataset.backgroundColor = "rgba(255,69,0,0.6)"
            newDataset.borderColor = "#FF4500"
            newDataset.borderWidth = 1
            newDataset.data = New List(Of ChartPointModel)

            model.datasets.Add(newDataset)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)

            ' Same 31-day default when both bounds are "-".
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Same branch IN list as the other builders.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            ' With -2 only undiscounted lines remain, so every daily sum here comes out as 0.
            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' Sums vp.descuentoMontoTotal per day, with the same exclusion of cancelled sales and
            ' the same ordering.
            Dim sql As String = "SELECT convert(date, v.Fecha) as fecha, 
                                    SUM(vp.descuentoMontoTotal) as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY convert(date, v.Fecha)
                                ORDER BY convert(date, v.Fecha)"

            Dim chartData = _dbEntities.Database.SqlQuery(Of ChartModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                Dim newP As New ChartPointModel
                newP.x = row.Fecha.ToString("yyyy-MM-dd")
                ' Discount totals are rounded to two decimals before plotting.
                newP.y = Math.Round(row.Valor, 2)
                newDataset.data.Add(newP)
            Next

            Return model
        End Function

        ''' <summary>
        ''' Map endpoint: the same token check and branch-list expansion as the chart endpoint,
        ''' followed by a dispatch on tipoMap to a builder that returns per-branch points instead of
        ''' per-day points.
        ''' </summary>
        <HttpGet>
        <Route("chart/getAllDatosParaMap/{tipoMap}/{sucursalesTxt}/{idCategoria}/{idProducto}/{fechaInicialTxt}/{fechaFinalTxt}/{idPromocion}/{ventaConImpuestos}/{token}")>
        Public Function getAllDatosParaMap(<FromUri> tipoMap As String, <FromUri> sucursalesTxt As String, <FromUri> idCategoria As String, <FromUri> idProducto As Integer, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> idPromocion As Integer, <FromUri> ventaConImpuestos As Integer, <FromUri> token As String) As HttpResponseMessage

            Dim requestTxt As String = "chart/getAllDatosParaMap/" & tipoMap & "/" & sucursalesTxt & "/" & idCategoria & "/" & idProducto & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & idPromocion & "/" & ventaConImpuestos & "/" & token
            Dim ip = System.Web.HttpContext.Current.Request.UserHostAddress
            ' An invalid token returns 401 before anything else runs.
            If Not GlobalFunctions.ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, requestTxt, "El token es inválido"))
            Else
                ' Second validation call, made only to read the user id.
                Dim idUsuario As Integer = GlobalFunctions.ValidateToken(token, True, ip).IdUsuario

                ' "-" or any "000" substring loads the user's stored branch list; Single throws
                ' unless exactly one user row matches.
                If sucursalesTxt = "-" Or sucursalesTxt.Contains("000") Then
                    sucursalesTxt = (From u In _dbEntities.Usuario
                                    Where u.IdUsuario = idUsuario
                                    Select u.Sucursales).Single
                    ' A null stored list or an exact "000" entry turns off branch filtering by
                    ' using "-".
                    If sucursalesTxt Is Nothing OrElse sucursalesTxt.Split(","c).Contains("000") Then
                        sucursalesTxt = "-"
                    End If
                End If

                ' Every "PLS" substring is replaced by the ids of this user's active branches of
                ' type "PLS".
                If sucursalesTxt.Contains("PLS") Then
                    Dim ssc As New SucursalController
                    Dim listSuc = ssc.getAllSucursalesActivas2(idUsuario)

                    Dim sucursales = (From s In listSuc
                                      Where s.IdTipoSucursal = "PLS"
                                                Select s).ToList

                    Dim sucursalesTxtTmp As String = ""
                    For Each suc In sucursales
                        If sucursalesTxtTmp.Length > 0 Then
                            sucursalesTxtTmp &= ","
                        End If
                        sucursalesTxtTmp &= suc.IdSucursal
                    Next
                    sucursalesTxt = sucursalesTxt.Replace("PLS", sucursalesTxtTmp)
                End If

                ' Each "C:<id>" entry becomes the ids of the active branches in that concession;
                ' other entries are left as they are.
                If sucursalesTxt.Contains("C:") Then
                    For Each valor As String In sucursalesTxt.Split(",")
                        If valor.Contains("C:") Then
                            Dim _idConcesion As String = valor.Split(":")(1)
                            Dim ssc As New SucursalController

                            ' Active branches are queried again for every "C:" entry.
                            Dim sucursales = (From s In ssc.getAllSucursalesActivas2(idUsuario)
                                              Where s.IdConcesion = _idConcesion
                                              Select s).ToList

                            Dim sucursalesTxtTmp As String = ""
                            For Each suc In sucursales
                                If sucursalesTxtTmp.Length > 0 Then
                                    sucursalesTxtTmp &= ","
                                End If
                                sucursalesTxtTmp &= suc.IdSucursal
                            Next
                            ' Only entries exactly equal to valor are replaced.
                            sucursalesTxt = String.Join(",", sucursalesTxt.Split(",").Select(Function(x) If(x = valor, sucursalesTxtTmp, x)))
                        End If
                    Next
                End If

                ' An unknown tipoMap returns this newly constructed model with status 200.
                Dim model As New MapDataModel
                Select Case tipoMap
                    Case "VentaDinero"
                        model = getAllMapDataVentaDinero(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "VentaPiezas"
                        model = getAllMapDataVentaPiezas(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "VentaPesoEnKilos"
                        model = getAllMapDataVentaPesoEnKilos(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                    Case "DescDinero"
                        model = getAllMapDataDescDinero(sucursalesTxt, idCategoria, idProducto, fechaInicialTxt, fechaFinalTxt, idPromocion, ventaConImpuestos)
                End Select

                Return Request.CreateResponse(HttpStatusCode.OK, model)
            End If
        End Function

        ''' <summary>
        ''' Builds map points with the sale amount per branch (pre-tax for 0, subtotal for 1),
        ''' keeping only branches that have a positive total and both coordinates, and records the
        ''' largest kept value.
        ''' </summary>
        Private Function getAllMapDataVentaDinero(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As MapDataModel
            Dim model As New MapDataModel
            model.AllPoints = New List(Of MapDataPointModel)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)

            ' Default range of the last 31 days, by MexicoTime, when both bounds are "-".
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Branch parameters are named @suc0 onward, because parametros is empty until here.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            ' Product filter only for a non-zero id.
            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            ' Same promotion code meanings as in the chart builders: positive id, -1, -2, or 0 for
            ' none.
            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim campoDeVenta As String = ""
            If ventaConImpuestos = 0 Then
                campoDeVenta = "vp.subtotalAntesDeImpuestos"
            ElseIf ventaConImpuestos = 1 Then
                campoDeVenta = "vp.subtotal"
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-", leaving the query without any date
            ' limit.
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' One row per branch; every non-aggregated column (IdAlmacen, nombre, Lat, Lng) has to
            ' appear in GROUP BY as well. There is no ORDER BY, so the order of points is not
            ' fixed.
            Dim sql As String = "SELECT suc.IdSucursal, suc.IdAlmacen + ' - ' +  suc.nombre as SucursalTxt, 
									suc.Lat, suc.Lng,
                                    SUM(" & campoDeVenta & ") as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                    JOIN sucursal suc ON suc.IdSucursal = v.IdSucursal
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY suc.IdSucursal, suc.IdAlmacen, suc.nombre, suc.Lat, suc.Lng"

            ' Rows are mapped onto MapDataPointModel by column name: IdSucursal, SucursalTxt, Lat,
            ' Lng and valor.
            Dim chartData = _dbEntities.Database.SqlQuery(Of MapDataPointModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                ' A branch whose total is zero or negative, or whose Lat or Lng is null, is
                ' dropped from the map and from MaxValue.
                If row.Valor > 0 Then
                    If row.Lat IsNot Nothing AndAlso row.Lng IsNot Nothing Then
                        ' Currency text with two decimals in the current culture's format.
                        row.ValorTxt = FormatCurrency(row.Valor, 2, TriState.True, TriState.True, TriState.True)
                        model.AllPoints.Add(row)
                    End If
                End If
            Next

            ' DefaultIfEmpty makes an empty point list give the default value of Valor's type
            ' instead of an exception from Max.
            model.MaxValue = model.AllPoints.Select(Function(d) d.Valor).DefaultIfEmpty().Max()
            Return model
        End Function

        ''' <summary>
        ''' Builds map points with the pieces sold per branch; ventaConImpuestos is accepted but not
        ''' read here.
        ''' </summary>
        Private Function getAllMapDataVentaPiezas(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As MapDataModel
            Dim model As New MapDataModel
            model.AllPoints = New List(Of MapDataPointModel)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)
            ' Same 31-day default window.
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Branch parameters are built as in the other builders.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            ' A zero product id adds no product filter.
            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' Sums vp.cantidad per branch, excluding cancelled sales, with the same grouping
            ' columns as the amount map.
            Dim sql As String = "SELECT suc.IdSucursal, suc.IdAlmacen + ' - ' +  suc.nombre as SucursalTxt, 
                                    suc.Lat, suc.Lng,
                                    SUM(vp.cantidad) as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                    JOIN sucursal suc ON suc.IdSucursal = v.IdSucursal
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY suc.IdSucursal, suc.IdAlmacen, suc.nombre, suc.Lat, suc.Lng"

            Dim chartData = _dbEntities.Database.SqlQuery(Of MapDataPointModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                ' Only branches with positive quantity and both coordinates are kept.
                If row.Valor > 0 Then
                    If row.Lat IsNot Nothing AndAlso row.Lng IsNot Nothing Then
                        ' Whole number with digit grouping plus the unit; for example, 1250 reads
                        ' "1,250 Piezas" in a culture that groups with commas.
                        row.ValorTxt = FormatNumber(row.Valor, 0, TriState.True, TriState.True, TriState.True) & " Piezas"
                        model.AllPoints.Add(row)
                    End If
                End If
            Next

            ' MaxValue covers only the kept points; it is the default value when none are kept.
            model.MaxValue = model.AllPoints.Select(Function(d) d.Valor).DefaultIfEmpty().Max()
            Return model
        End Function

        ''' <summary>
        ''' Builds map points with kilograms sold per branch, worked out from the weight of each
        ''' product and then added per branch.
        ''' </summary>
        Private Function getAllMapDataVentaPesoEnKilos(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As MapDataModel
            Dim model As New MapDataModel
            model.AllPoints = New List(Of MapDataPointModel)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)

            ' Same 31-day default window.
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Same branch IN list with @suc parameters.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' The inner query groups by branch and product to multiply each product's summed
            ' quantity by its PesoEnKilos; the outer query adds the products per branch. Example:
            ' a branch selling 4 units at 0.25 kg and 1 unit at 2 kg totals 1 + 2 = 3 kg.
            Dim sql As String = "SELECT
	                                tmp.IdSucursal, tmp.SucursalTxt,
	                                tmp.Lat, tmp.Lng, sum(tmp.PesoTotal) as valor
                                FROM
	                                (
	                                SELECT suc.IdSucursal, suc.IdAlmacen + ' - ' +  suc.nombre as SucursalTxt, 
                                           suc.Lat, suc.Lng,
		                                    p.idProducto, p.codigoProducto, 
		                                    sum(vp.cantidad) as cantidad, p.PesoEnKilos, sum(vp.cantidad) * p.PesoEnKilos as PesoTotal
	                                FROM ventaProducto vp
		                                JOIN venta v ON v.IdVenta = vp.IdVenta
		                                JOIN producto p ON p.IdProducto = vp.IdProducto
		                                JOIN sucursal suc ON suc.IdSucursal = v.IdSucursal
	                                WHERE v.IdStatus <> 'CAN'  
                                    " & where & filtroFechas & "
                                    GROUP BY p.idProducto, p.codigoProducto, p.PesoEnKilos,
		                                   suc.IdSucursal, suc.IdAlmacen, suc.nombre, suc.Lat, suc.Lng
	                                ) tmp
                                GROUP BY tmp.IdSucursal, tmp.SucursalTxt, tmp.Lat, tmp.Lng"

            ' Outer rows carry the branch id, label, coordinates and total weight.
            Dim chartData = _dbEntities.Database.SqlQuery(Of MapDataPointModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                If row.Valor > 0 Then
                    If row.Lat IsNot Nothing AndAlso row.Lng IsNot Nothing Then
                        ' Rounded to two decimals before formatting, then given the " Kg" unit;
                        ' for example, 3.456 reads "3.46 Kg" in a culture that uses a decimal
                        ' point.
                        row.ValorTxt = FormatNumber(Math.Round(row.Valor, 2), 2, TriState.True, TriState.True, TriState.True) & " Kg"
                        model.AllPoints.Add(row)
                    End If
                End If
            Next

            ' Maximum of the kept weights, or the default value when none remain.
            model.MaxValue = model.AllPoints.Select(Function(d) d.Valor).DefaultIfEmpty().Max()
            Return model
        End Function

        ''' <summary>
        ''' Builds map points with the discount amount per branch; ventaConImpuestos is accepted but
        ''' not read here.
        ''' </summary>
        Private Function getAllMapDataDescDinero(sucursales As String, idCategoria As String, idProducto As Integer, fechaInicialTxt As String, fechaFinalTxt As String, idPromocion As Integer, ventaConImpuestos As Integer) As MapDataModel
            Dim model As New MapDataModel
            model.AllPoints = New List(Of MapDataPointModel)

            Dim where As String = String.Empty
            Dim parametros As New List(Of Object)
            ' Same 31-day default window.
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                fechaInicialTxt = MexicoTime(Now).AddDays(-30).ToString("yyyy-MM-dd")
                fechaFinalTxt = MexicoTime(Now).ToString("yyyy-MM-dd")
            End If

            ' Same branch IN list construction.
            If sucursales <> "-" Then
                where &= " AND v.IdSucursal IN ('x-x'"
                For Each suc In sucursales.Split(",")
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    where &= "," & nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, suc))
                Next
                where &= ") "
            End If

            If idCategoria = "PyP" Then
                where &= " AND p.IdCategoria IN ('PAST', 'PAY') "
            Else
                If idCategoria <> "-" Then
                    where &= " AND p.IdCategoria IN (@idCategoria) "
                    parametros.Add(New SqlParameter("@idCategoria", idCategoria))
                End If
            End If

            If idProducto <> Nothing Then
                where &= " AND p.IdProducto IN (" & idProducto & ") "
            End If

            ' A positive id keeps only discounted lines of that promotion.
            If idPromocion > 0 Then
                where &= " AND vp.IdPromocion IN ('" & idPromocion & "') AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -1 Then
                where &= " AND vp.DescuentoMontoTotal > 0 "
            End If

            If idPromocion = -2 Then
                where &= " AND vp.DescuentoMontoTotal = 0 "
            End If

            Dim filtroFechas As String = ""
            ' Skipped only when exactly one bound is "-".
            If fechaInicialTxt <> "-" And fechaFinalTxt <> "-" Then
                filtroFechas = " AND (convert(date, v.fecha) >= @fechaInicial AND convert(date, v.fecha) <= @fechaFinal) "
                parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
                parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            End If

            ' Sums vp.descuentoMontoTotal per branch, excluding cancelled sales.
            Dim sql As String = "SELECT suc.IdSucursal, suc.IdAlmacen + ' - ' +  suc.nombre as SucursalTxt, 
                                    suc.Lat, suc.Lng,
                                    SUM(vp.descuentoMontoTotal) as valor
                                FROM ventaProducto vp
	                                JOIN venta v ON v.IdVenta = vp.IdVenta
                                    JOIN producto p ON p.IdProducto = vp.IdProducto
                                    JOIN sucursal suc ON suc.IdSucursal = v.IdSucursal
                                WHERE v.IdStatus <> 'CAN' 
                                    " & where & filtroFechas & "
                                GROUP BY suc.IdSucursal, suc.IdAlmacen, suc.nombre, suc.Lat, suc.Lng"

            Dim chartData = _dbEntities.Database.SqlQuery(Of MapDataPointModel)(sql, parametros.ToArray()).ToList()
            For Each row In chartData
                ' With promotion -2 every total is 0, so no point is kept and MaxValue falls back
                ' to the default value.
                If row.Valor > 0 Then
                    If row.Lat IsNot Nothing AndAlso row.Lng IsNot Nothing Then
                        ' Formatted as currency in the same way as the sales amount map.
                        row.ValorTxt = FormatCurrency(row.Valor, 2, TriState.True, TriState.True, TriState.True)
                        model.AllPoints.Add(row)
                    End If
                End If
            Next

            ' Largest kept discount, used as the scale maximum alongside AllPoints.
            model.MaxValue = model.AllPoints.Select(Function(d) d.Valor).DefaultIfEmpty().Max()
            Return model
        End Function
    End Class

End Namespace
