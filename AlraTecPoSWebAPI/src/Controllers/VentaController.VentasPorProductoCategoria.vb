Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.CFDI.Addenda
Imports EpPlus = OfficeOpenXml
Imports System.Web
Imports System.Data.SqlClient

Namespace Controllers
Partial Public Class VentaController
    Inherits ApiController

    ''' <summary>
    ''' Returns per-product sales totals for a branch scope, payment type, product, category,
    ''' segment and date range. Every string segment uses "-" to mean no filter, and idProducto uses
    ''' 0 for the same purpose. Each optional filter appends an " AND ..." fragment to the SQL. Any
    ''' fragment that carries a placeholder also adds its SqlParameter to parametros, so fragments
    ''' and parameters must stay in step.
    ''' </summary>
    <HttpGet>
    <Route("venta/getAllVentasPorProducto/{idSucursal}/{idTipoPago}/{idProducto}/{idCategoria}/{idSegmento}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
    Public Function getAllVentasPorProducto(<FromUri> ByVal idSucursal As String, <FromUri> ByVal idTipoPago As String, <FromUri> ByVal idProducto As Integer, <FromUri> ByVal idCategoria As String, <FromUri> ByVal idSegmento As String, <FromUri> ByVal fechaInicioTxt As String, <FromUri> ByVal fechaFinTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage

        ' Used only as the URL in the unauthorized error body. It echoes the branch, payment and
        ' date segments and the token, but not the product, category or segment values.
        Dim metodo As String = "venta/getAllVentasPorProducto/" & idSucursal & "/" & idTipoPago & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
        Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
        ' ValidateToken accepts a token only on the Mexico-time calendar day it was issued and,
        ' with validarIP True, only from the IP recorded inside it. Any other token ends the
        ' request here with 401.
        If (Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido) Then

            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

        End If

        ' The range is defaulted only when both dates are "-", to today through tomorrow in Mexico
        ' time; because the filter uses <= on whole dates, tomorrow's sales are included. If only
        ' one date is "-", the date condition is left out of the SQL and every date is reported.
        If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then

            fechaInicioTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
            fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")

        End If

        ' The token was already checked above, so this second decryption is used only to read the
        ' user id stored in it.
        Dim idUsuario As Integer = GlobalFunctions.ValidateToken(token, True, ipAddress).IdUsuario

        Dim parametros As New List(Of Object)

        Dim whereSucursal As String = String.Empty
        ' "-" and "000" both mean every branch the user may see, taken from the user's
        ' comma-separated Sucursales column. A null value, or a list containing "000", adds no
        ' branch filter at all. Otherwise "S1,S2" gives " AND v.IdSucursal IN ('x-x','S1','S2') ".
        ' Single throws if the user row is missing.
        If (idSucursal = "-" Or idSucursal = "000") Then

            Dim permisoSucursal As String = (From u In _dbEntities.Usuario
                                             Where u.IdUsuario = idUsuario
                                             Select u.Sucursales).Single()

            If (Not (permisoSucursal Is Nothing)) Then
                If Not permisoSucursal.Split(","c).Contains("000") Then

                    ' The 'x-x' entry opens the IN list, so each real id can be appended with a
                    ' leading comma and the list is never empty.
                    whereSucursal &= " AND v.IdSucursal IN ('x-x'"

                    For Each suc In permisoSucursal.Split(","c)

                        whereSucursal &= ",'" & suc & "'"

                    Next
                    whereSucursal &= ") "

                End If
            End If

        ElseIf idSucursal = "PLS" Then

            ' "PLS" keeps the branches returned by getAllSucursalesActivas2 for this user whose
            ' IdTipoSucursal is "PLS". Their ids are quoted and joined with commas, and an empty
            ' result falls back to the lone 'x-x' entry.
            Dim controllerSucursal As New SucursalController()
            Dim listSucursal = controllerSucursal.getAllSucursalesActivas2(idUsuario).
                Where(Function(s) (s.IdTipoSucursal = "PLS")).Select(Function(s) s).ToList()

            Dim inString As String = ""
            For Each suc In listSucursal

                If (inString.Length > 0) Then
                    inString &= ","
                End If
                inString &= "'" & suc.IdSucursal & "'"
            Next

            whereSucursal = " AND v.IdSucursal IN (" & If(inString.Length > 0, inString, "'x-x'") & ") "

        ElseIf idSucursal.Contains("C:") Then

            ' For a value such as "C:12", the text after the colon is taken. Every branch from
            ' getAllSucursalesActivas2 whose IdSucursal contains that text as a substring is
            ' included.
            Dim centro As String = idSucursal.Split(":"c)(1)

            Dim controllerSucursal As New SucursalController()
            Dim listSucursal = controllerSucursal.getAllSucursalesActivas2(idUsuario).
                Where(Function(s) (s.IdSucursal.Contains(centro))).Select(Function(s) s).ToList()

            Dim inString As String = ""
            For Each suc In listSucursal

                If (inString.Length > 0) Then
                    inString &= ","
                End If
                inString &= "'" & suc.IdSucursal & "'"
            Next

            whereSucursal = " AND v.IdSucursal IN (" & If(inString.Length > 0, inString, "'x-x'") & ") "

        Else

            ' Any other value is treated as a single branch id and sent as the @idSucursal
            ' parameter.
            whereSucursal = " AND v.IdSucursal IN (@idSucursal) "
            parametros.Add(New SqlParameter("@idSucursal", idSucursal))

        End If

        Dim whereTipoPago As String = String.Empty
        Dim joinVentaPago As String = String.Empty
        ' "-" and "all" both mean any payment type. Otherwise the join to ventaPago yields one row
        ' per matching payment record, so a sale's product lines are summed once for each of its
        ' payments of that type.
        If (idTipoPago <> "-" AndAlso idTipoPago <> "all") Then

            joinVentaPago = " JOIN ventaPago vpg ON v.IdVenta = vpg.IdVenta "
            whereTipoPago &= " AND vpg.IdTipoPago = @idTipoPago "
            parametros.Add(New SqlParameter("@idTipoPago", idTipoPago))
        End If

        Dim whereCategoria As String = String.Empty
        ' "PyP" is the fixed pair of category codes PAST and PAY, written into the SQL directly.
        ' "-" adds no category filter, and any other value is a single category passed as
        ' @idCategoria.
        If idCategoria = "PyP" Then
            whereCategoria &= " AND p.IdCategoria IN ('PAST', 'PAY') "
        ElseIf idCategoria <> "-" Then
            whereCategoria &= " AND p.IdCategoria IN (@idCategoria) "
            parametros.Add(New SqlParameter("@idCategoria", idCategoria))
        End If

        Dim whereSegmento As String = String.Empty
        ' "-" means any segment; otherwise products must have exactly that IdTipoSegmento.
        If idSegmento <> "-" Then

            whereSegmento &= " AND p.IdTipoSegmento IN (@idSegmento) "
            parametros.Add(New SqlParameter("@idSegmento", idSegmento))
        End If

        Dim whereProducto As String = String.Empty
        If idProducto <> 0 Then

            ' idProducto is an Integer, so its text is inserted directly into the SQL; 0 means
            ' every product.
            whereProducto &= " AND p.IdProducto IN (" & idProducto & ") "
        End If

        ' Both date parameters are always added, even when the date condition below is omitted;
        ' parameters the text does not use are ignored by the query.
        parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
        parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))

        ' Produces one row per product code and name over sales with IdStatus 'A'. subtotal adds
        ' the discount back to the pre-tax amount, DescuentoMonto is negated so discounts show as
        ' negative, Total comes from the line Subtotal column, and Cantidad is cast to int.
        ' Ordering by length first keeps numeric-looking codes in natural order: "9" sorts before
        ' "10". Dates are compared as whole days, with both ends inclusive.
        Dim sql As String =
        "SELECT vp.CodigoProducto, p.nombre as ProductoTxt,
				count(vp.CodigoProducto) as count,
		        sum(vp.SubtotalAntesDeImpuestos + vp.DescuentoMontoTotal) as subtotal,
                sum(vp.DescuentoMontoTotal) * (-1) as DescuentoMonto,
		        sum(vp.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                sum(vp.IEPSMonto) as IEPSMonto,
                sum(vp.IVAMonto) as IVAMonto,
                sum(vp.Subtotal) as Total,
                cast(sum(vp.Cantidad) as int) as Cantidad
            FROM VentaProducto vp 
				JOIN Producto p ON vp.CodigoProducto = p.CodigoProducto
				JOIN venta v ON vp.IdVenta = v.IdVenta
                " & joinVentaPago & "
            WHERE v.IdStatus = 'A' " & whereSucursal & whereTipoPago & whereProducto & whereCategoria & whereSegmento & IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                          AND convert(date, v.fecha) <= @fechaFin ", "") & "
            GROUP BY vp.CodigoProducto, p.nombre
            ORDER BY len(vp.CodigoProducto), vp.CodigoProducto"

        ' SqlQuery fills each VentaReporteModel property from the column with the same name, so
        ' aliases must match property names. These amounts are returned without rounding.
        Dim ventasDiaTodas As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sql, parametros.ToArray()).ToList()

        Return Request.CreateResponse(HttpStatusCode.OK, ventasDiaTodas)

    End Function

    ''' <summary>
    ''' Applies the same branch, payment and date filters as getAllVentasPorProducto, with no
    ''' product, category or segment filter. Totals are grouped per product category, and the money
    ''' columns are rounded before returning.
    ''' </summary>
    <HttpGet>
    <Route("venta/getAllVentasPorCategoria/{idSucursal}/{idTipoPago}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
    Public Function getAllVentasPorCategoria(<FromUri> ByVal idSucursal As String, <FromUri> ByVal idTipoPago As String, <FromUri> ByVal fechaInicioTxt As String, <FromUri> ByVal fechaFinTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage

        Dim metodo As String = "venta/getAllVentasPorCategoria/" & idSucursal & "/" & idTipoPago & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
        Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
        If (Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido) Then

            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

        End If

        ' Same default as getAllVentasPorProducto: both "-" become today through tomorrow, while a
        ' single "-" drops the date filter.
        If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then

            fechaInicioTxt = GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd")
            fechaFinTxt = GlobalFunctions.MexicoTime(Now).AddDays(1).ToString("yyyy-MM-dd")

        End If

        Dim idUsuario As Integer = GlobalFunctions.ValidateToken(token, True, ipAddress).IdUsuario

        Dim parametros As New List(Of Object)

        Dim whereSucursal As String = String.Empty
        ' Branch scope follows the same rules as getAllVentasPorProducto. "-"/"000" use the user's
        ' Sucursales list, "PLS" the user's PLS-type branches, "C:x" branches whose id contains x,
        ' and anything else one parameterized id.
        If (idSucursal = "-" Or idSucursal = "000") Then

            Dim permisoSucursal As String = (From u In _dbEntities.Usuario
                                             Where u.IdUsuario = idUsuario
                                             Select u.Sucursales).Single()

            If (Not (permisoSucursal Is Nothing)) Then
                If Not permisoSucursal.Split(","c).Contains("000") Then

                    whereSucursal &= " AND v.IdSucursal IN ('x-x'"

                    For Each suc In permisoSucursal.Split(","c)

                        whereSucursal &= ",'" & suc & "'"

                    Next
                    whereSucursal &= ") "

                End If
            End If

        ElseIf idSucursal = "PLS" Then

            Dim controllerSucursal As New SucursalController()
            Dim listSucursal = controllerSucursal.getAllSucursalesActivas2(idUsuario).
                Where(Function(s) (s.IdTipoSucursal = "PLS")).Select(Function(s) s).ToList()

            Dim inString As String = ""
            For Each suc In listSucursal

                If (inString.Length > 0) Then
                    inString &= ","
                End If
                inString &= "'" & suc.IdSucursal & "'"

            Next

            whereSucursal = " AND v.IdSucursal IN (" & If(inString.Length > 0, inString, "'x-x'") & ") "

        ElseIf idSucursal.Contains("C:") Then

            Dim centro As String = idSucursal.Split(":"c)(1)

            Dim controllerSucursal As New SucursalController()
            Dim listSucursal = controllerSucursal.getAllSucursalesActivas2(idUsuario).
                Where(Function(s) (s.IdSucursal.Contains(centro))).Select(Function(s) s).ToList()

            Dim inString As String = ""
            For Each suc In listSucursal

                If (inString.Length > 0) Then
                    inString &= ","
                End If
                inString &= "'" & suc.IdSucursal & "'"
            Next

            whereSucursal = " AND v.IdSucursal IN (" & If(inString.Length > 0, inString, "'x-x'") & ") "

        Else

            whereSucursal = " AND v.IdSucursal IN (@idSucursal) "
            parametros.Add(New SqlParameter("@idSucursal", idSucursal))

        End If

        Dim whereTipoPago As String = String.Empty
        Dim joinVentaPago As String = String.Empty
        ' As above, a specific payment type multiplies each sale's product lines by its number of
        ' matching ventaPago rows.
        If (idTipoPago <> "-" AndAlso idTipoPago <> "all") Then

            joinVentaPago = " JOIN ventaPago vpg ON v.IdVenta = vpg.IdVenta "
            whereTipoPago &= " AND vpg.IdTipoPago = @idTipoPago "
            parametros.Add(New SqlParameter("@idTipoPago", idTipoPago))
        End If

        parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
        parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))

        ' Grouping also by c.orden lets the rows be ordered by the category's Orden column. The
        ' inner join to Sucursal adds no columns, but it drops sales whose branch has no Sucursal
        ' row.
        Dim sql As String =
        "SELECT p.IdCategoria, c.Nombre as CategoriaTxt,
				count(vp.CodigoProducto) as count,
		        sum(vp.SubtotalAntesDeImpuestos + vp.DescuentoMontoTotal) as subtotal,
                sum(vp.DescuentoMontoTotal) * (-1) as DescuentoMonto,
		        sum(vp.SubtotalAntesDeImpuestos) as SubtotalAntesDeImpuestos,
                sum(vp.IEPSMonto) as IEPSMonto,
                sum(vp.IVAMonto) as IVAMonto,
                sum(vp.Subtotal) as Total,
                cast(sum(vp.Cantidad) as int) as Cantidad
            FROM VentaProducto vp 
				JOIN Producto p ON vp.CodigoProducto = p.CodigoProducto
				JOIN Categoria c ON p.IdCategoria = c.IdCategoria
				JOIN Venta v ON vp.IdVenta = v.IdVenta
                JOIN Sucursal suc ON v.IdSucursal = suc.IdSucursal
                " & joinVentaPago & "
            WHERE v.IdStatus = 'A' " & whereSucursal & whereTipoPago & IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND convert(date, v.fecha) >= @fechaInicio 
                                          AND convert(date, v.fecha) <= @fechaFin ", "") & "
            GROUP BY p.IdCategoria, c.Nombre, c.orden
            ORDER BY c.Orden"

        Dim ventasDiaTodas As List(Of VentaReporteModel) = _dbEntities.Database.SqlQuery(Of VentaReporteModel)(sql, parametros.ToArray()).ToList()

        ' Each money column is rounded to two decimals with halves away from zero, so 10.125
        ' becomes 10.13 rather than the banker's 10.12. Cantidad and count stay as the query
        ' returned them.
        For Each ioVenta As VentaReporteModel In ventasDiaTodas
            ioVenta.Subtotal = Math.Round(ioVenta.Subtotal, 2, MidpointRounding.AwayFromZero)
            ioVenta.DescuentoMonto = Math.Round(ioVenta.DescuentoMonto, 2, MidpointRounding.AwayFromZero)
            ioVenta.SubtotalAntesDeImpuestos = Math.Round(ioVenta.SubtotalAntesDeImpuestos, 2, MidpointRounding.AwayFromZero)
            ioVenta.IEPSMonto = Math.Round(ioVenta.IEPSMonto, 2, MidpointRounding.AwayFromZero)
            ioVenta.IVAMonto = Math.Round(ioVenta.IVAMonto, 2, MidpointRounding.AwayFromZero)
            ioVenta.Total = Math.Round(ioVenta.Total, 2, MidpointRounding.AwayFromZero)
        Next

        Return Request.CreateResponse(HttpStatusCode.OK, ventasDiaTodas)

    End Function

End Class
End Namespace
