Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web

Namespace Controllers
    Partial Public Class TraspasoController
        Inherits ApiController

        ''' <summary>
        ''' Shared context used for the user's branch lookup and for the CheckIn, CV and
        ''' between-branch queries, so those always read the default connection; only the PrepTag
        ''' query switches to AlraTecAlmacenCnx on the central server.
        ''' </summary>
        Private ReadOnly _dbEntities As New AlraTecPoSEntities

        'Trae el listado de los traspasos filtrados por sucursal. Incluye todas sus sucursales
        <Route("traspaso/getAllTraspasos/{idSucursal}/{idStatus}/{pedido}/{sapDocNum}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        <HttpGet>
        Public Function getAllTraspasos(<FromUri> ByVal idSucursal As String, <FromUri> ByVal idStatus As String, <FromUri> ByVal pedido As String,
                                        <FromUri> ByVal sapDocNum As String, <FromUri> ByVal fechaInicioTxt As String, <FromUri> ByVal fechaFinTxt As String,
                                        <FromUri> ByVal token As String) As HttpResponseMessage

            ' Rebuilt from the incoming values only so the Unauthorized error can report which URL
            ' was called.
            Dim routeTemplate As String = "traspaso/getAllTraspasos/" & idSucursal & "/" & idStatus & "/" & pedido & "/" & sapDocNum & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress

            ' The same validation is run a second time further down to read IdUsuario when the
            ' branch filter depends on the user.
            Dim validacionToken = GlobalFunctions.ValidateToken(token, True, ip)
            If validacionToken.Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, routeTemplate, "El token es inválido"))
            End If

            ' "-" means "no filter" for every route value. When all six are "-", a default date
            ' window replaces the two date values, so the date clause is still added to each
            ' query. Example: if the Mexico date is day D, the range is D-1 to D+1, and both ends
            ' are inclusive, so three calendar days are returned.
            If idSucursal = "-" AndAlso idStatus = "-" AndAlso pedido = "-" AndAlso sapDocNum = "-" AndAlso fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                Dim fechaHoraOffset As New DateTime
                fechaHoraOffset = GlobalFunctions.MexicoTime(Now)
                fechaHoraOffset = fechaHoraOffset.AddDays(-1)
                fechaInicioTxt = fechaHoraOffset.ToString("yyyy-MM-dd")

                fechaHoraOffset = GlobalFunctions.MexicoTime(Now)
                fechaHoraOffset = fechaHoraOffset.AddDays(1)
                fechaFinTxt = fechaHoraOffset.ToString("yyyy-MM-dd")
            End If

            ' These four fragments stay empty when the user may see every branch ("000" in the
            ' list) or has no Sucursales value, and then no branch restriction is applied at all.
            Dim sqlWherePedidos As String = String.Empty
            Dim sqlWhereTraspasosPT As String = String.Empty
            Dim sqlWhereTraspasosCV As String = String.Empty
            Dim sqlWhereTraspasosSuc As String = String.Empty
            Dim sucursalesParametro As String() = Nothing

            ' "-" and "000" both mean "every branch this user may see". Single throws unless
            ' exactly one Usuario row matches the token's user.
            If idSucursal = "-" Or idSucursal = "000" Then
                Dim id_usuario As Integer = GlobalFunctions.ValidateToken(token, True, ip).IdUsuario
                Dim sucursalesUsuario = _dbEntities.Usuario.Where(Function(u) u.IdUsuario = id_usuario).Select(Function(u) u.Sucursales).Single

                ' The list is comma separated. Any "000" entry grants all branches and skips the
                ' restriction.
                If sucursalesUsuario IsNot Nothing AndAlso Not sucursalesUsuario.Split(","c).Contains("000") Then
                    ' Kept so crearParametros can add one @sucN value per entry, in the same order
                    ' as the names written into the SQL below.
                    sucursalesParametro = sucursalesUsuario.Split(",")
                    Dim indiceSuc As Integer

                    ' The leading 'x-x' element lets every branch be appended with a leading comma
                    ' and keeps the IN list valid. Example: Sucursales "001,002" gives " AND
                    ' p.IdSucursal IN ('x-x',@suc0,@suc1) ".
                    sqlWherePedidos = " AND p.IdSucursal IN ('x-x'"
                    indiceSuc = 0
                    For Each s In sucursalesUsuario.Split(",")
                        sqlWherePedidos &= ",@suc" & indiceSuc
                        indiceSuc += 1
                    Next
                    sqlWherePedidos &= ") "

                    ' Each query gets its own fragment because the column alias differs. All of
                    ' them reuse the same @sucN names, since every query receives the same
                    ' parameter set.
                    sqlWhereTraspasosPT = " AND t.IdSucursal IN ('x-x'"
                    indiceSuc = 0
                    For Each s In sucursalesUsuario.Split(",")
                        sqlWhereTraspasosPT &= ",@suc" & indiceSuc
                        indiceSuc += 1
                    Next
                    sqlWhereTraspasosPT &= ") "

                    sqlWhereTraspasosCV = " AND t.IdSucursal IN ('x-x'"
                    indiceSuc = 0
                    For Each s In sucursalesUsuario.Split(",")
                        sqlWhereTraspasosCV &= ",@suc" & indiceSuc
                        indiceSuc += 1
                    Next
                    sqlWhereTraspasosCV &= ") "

                    ' A between-branch transfer matches when either its origin or its destination
                    ' is one of the user's branches. The same @sucN names appear twice, bound to
                    ' one value each.
                    sqlWhereTraspasosSuc = " AND (t.IdSucursalOrigen IN ('x-x'"
                    indiceSuc = 0
                    For Each s In sucursalesUsuario.Split(",")
                        sqlWhereTraspasosSuc &= ",@suc" & indiceSuc
                        indiceSuc += 1
                    Next
                    sqlWhereTraspasosSuc &= ") OR t.IdSucursalDestino IN ('x-x'"
                    indiceSuc = 0
                    For Each s In sucursalesUsuario.Split(",")
                        sqlWhereTraspasosSuc &= ",@suc" & indiceSuc
                        indiceSuc += 1
                    Next
                    sqlWhereTraspasosSuc &= ")) "
                End If
            Else
                ' A specific branch is passed through unchanged as the single @idSucursal value.
                sqlWherePedidos = " AND p.IdSucursal IN (@idSucursal) " & vbCrLf
                sqlWhereTraspasosPT = " AND t.IdSucursal IN (@idSucursal) " & vbCrLf
                sqlWhereTraspasosCV = " AND t.IdSucursal IN (@idSucursal) " & vbCrLf
                sqlWhereTraspasosSuc = " AND (t.IdSucursalOrigen IN (@idSucursal) OR " & vbCrLf &
                                              "t.IdSucursalDestino IN (@idSucursal))" & vbCrLf
            End If

            ' A factory instead of one array: each query needs a fresh set of SqlParameter
            ' objects, because ADO.NET rejects a parameter that already belongs to another
            ' command's collection. Every query receives all parameters, including ones its text
            ' does not reference.
            Dim crearParametros As Func(Of Object()) = Function()
                                                            Dim parametros As New List(Of Object) From {
                                                                New SqlParameter("@idSucursal", idSucursal),
                                                                New SqlParameter("@idStatus", idStatus),
                                                                New SqlParameter("@pedido", pedido),
                                                                New SqlParameter("@sapDocNum", sapDocNum),
                                                                New SqlParameter("@fechaInicio", fechaInicioTxt),
                                                                New SqlParameter("@fechaFin", fechaFinTxt)
                                                            }
                                                            ' The @sucN values are added only when the
                                                            ' restriction fragments were built. Their index must
                                                            ' match the numbering used in the loops above.
                                                            If sucursalesParametro IsNot Nothing Then
                                                                For indice As Integer = 0 To sucursalesParametro.Length - 1
                                                                    parametros.Add(New SqlParameter("@suc" & indice, sucursalesParametro(indice)))
                                                                Next
                                                            End If
                                                            Return parametros.ToArray()
                                                        End Function

            'Traspasos por PrepTag
            Dim sql As String = "SELECT CONVERT(datetime, CONVERT(varchar, p.FechaEnvio, 101)) as Fecha, " & vbCrLf &
                                "       p.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, " & vbCrLf &
                                "       t.IdAlmacenOrigen, t.IdAlmacenDestino," & vbCrLf &
                                "       p.IdPedido, p.folio as PedidoTxt, p.IdStatus," & vbCrLf &
                                "       t.SAPStockTransferDocNum" & vbCrLf &
                                "FROM pedido p" & vbCrLf &
                                "       JOIN tag t ON t.IdPedido = p.IdPedido" & vbCrLf &
                                "       JOIN Sucursal suc ON p.IdSucursal = suc.IdSucursal" & vbCrLf &
                                "WHERE p.idStatus IN ('ENV', 'EN_REC', 'REC') " & vbCrLf &
                                "       AND t.IdTipoProceso = 'TRA' " & vbCrLf &
                                "       AND t.IdStatus <> 'CAN'" & vbCrLf &
                                "       AND t.SAPStockTransfer = 1 " & vbCrLf &
                                "       AND p.FechaEnvio > '2020-09-01' -- Trae traspasos del Sep 2020 para adelante " & vbCrLf &
                                sqlWherePedidos &
                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (CONVERT(datetime, CONVERT(varchar, p.FechaEnvio, 101)) >= @fechaInicio " & vbCrLf &
                                                                                  "       AND CONVERT(datetime, CONVERT(varchar, p.FechaEnvio, 101)) <= @fechaFin) " & vbCrLf, "") &
                                IIf(pedido <> "-", " AND p.folio LIKE '%' + @pedido + '%' " & vbCrLf, "") &
                                IIf(idStatus <> "-" AndAlso idStatus <> "all", " AND p.idStatus = @idStatus " & vbCrLf, "") &
                                IIf(sapDocNum <> "-", " AND t.SAPStockTransferDocNum LIKE '%' + @sapDocNum + '%' " & vbCrLf, "") &
                                "GROUP BY CONVERT(datetime, CONVERT(varchar, p.FechaEnvio, 101)), " & vbCrLf &
                                "       p.IdSucursal, suc.IdAlmacen, suc.Nombre, " & vbCrLf &
                                "       t.IdAlmacenOrigen, t.IdAlmacenDestino," & vbCrLf &
                                "       p.IdPedido, p.folio, p.IdStatus," & vbCrLf &
                                "       t.SAPStockTransferDocNum, suc.Orden" & vbCrLf &
                                "ORDER BY CONVERT(datetime, CONVERT(varchar, p.FechaEnvio, 101)) DESC, suc.Orden"
            ' Only this PrepTag query (pedido joined to tag) follows the ServidorCentral setting.
            ' The Using block disposes whichever context ends up in ce.
            Dim ce As New AlraTecPoSEntities
            If My.Settings.ServidorCentral = True Then
                ce.Dispose()
                ce = New AlraTecPoSEntities("AlraTecAlmacenCnx")
            End If
            Dim rs As List(Of TraspasoModel)
            Using ce
                ' Grouping by day, branch, warehouses, order and SAP document gives one row per
                ' distinct combination, so an order whose tags carry two SAP document numbers
                ' appears twice. The 101-style varchar round trip drops the time, so the date
                ' range compares whole days. The pedido filter is a substring match on the order
                ' folio.
                rs = ce.Database.SqlQuery(Of TraspasoModel)(sql, crearParametros()).ToList()
            End Using
            ' Exactly one of the four flags is set, so a caller can tell which of the four sources
            ' each merged row came from. Both display dates are derived from the day-only Fecha.
            For Each fac As TraspasoModel In rs
                fac.TraspasoPT = True
                fac.TraspasoPTSinPedido = False
                fac.TraspasoCV = False
                fac.TraspasoSuc = False
                fac.FechaTxt = GlobalFunctions.DateToWebApp(fac.Fecha)
                fac.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(fac.Fecha)
            Next


            'Traspasos por CheckIn
            Dim sql2 As String = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, " & vbCrLf &
                                "        t.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, " & vbCrLf &
                                "        t.IdAlmacenOrigen, t.IdAlmacenOrigen + ' - ' + a1.Nombre as AlmacenOrigenTxt," & vbCrLf &
                                "        t.IdAlmacenDestino, t.IdAlmacenDestino + ' - ' + a2.Nombre as AlmacenDestinoTxt," & vbCrLf &
                                "        t.IdTraspasoPT, t.IdStatus," & vbCrLf &
                                "        t.SAPStockTransferDocNum" & vbCrLf &
                                "FROM traspasoPT t" & vbCrLf &
                                "        JOIN Sucursal suc ON t.IdSucursal = suc.IdSucursal" & vbCrLf &
                                "        JOIN Almacen a1 ON t.IdAlmacenOrigen = a1.IdAlmacen" & vbCrLf &
                                "        JOIN Almacen a2 ON t.IdAlmacenDestino = a2.IdAlmacen" & vbCrLf &
                                "WHERE t.idStatus IN ('ENV', 'EN_REC', 'REC') " & vbCrLf &
                                "        AND t.IdStatus <> 'CAN'" & vbCrLf &
                                "        AND t.FechaTraspaso > '2020-09-01' -- Trae traspasos del Sep 2020 para adelante " & vbCrLf &
                                sqlWhereTraspasosPT &
                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (convert(date, t.FechaTraspaso) >= @fechaInicio AND convert(date, t.FechaTraspaso) <= @fechaFin) " & vbCrLf, "") &
                                IIf(pedido <> "-", " AND t.SAPStockTransferDocNum LIKE '%' + @pedido + '%' " & vbCrLf, "") &
                                IIf(idStatus <> "-" AndAlso idStatus <> "all", " AND t.idStatus = @idStatus " & vbCrLf, "") &
                                IIf(sapDocNum <> "-", " AND t.SAPStockTransferDocNum LIKE '%' + @sapDocNum + '%' " & vbCrLf, "") &
                                "
                                ORDER BY CONVERT(date, t.FechaTraspaso) DESC, suc.Orden"
            ' CheckIn transfers from traspasoPT have no order folio, so the pedido filter matches
            ' SAPStockTransferDocNum here. If both pedido and sapDocNum are given, both must occur
            ' in the document number.
            Dim rs2 As List(Of TraspasoModel) = _dbEntities.Database.SqlQuery(Of TraspasoModel)(sql2, crearParametros()).ToList()
            For Each fac As TraspasoModel In rs2
                fac.TraspasoPT = False
                fac.TraspasoPTSinPedido = True
                fac.TraspasoCV = False
                fac.TraspasoSuc = False
                fac.FechaTxt = GlobalFunctions.DateToWebApp(fac.Fecha)
                fac.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(fac.Fecha)
            Next
            ' Rows are appended after the PrepTag rows. The per-query ORDER BY is superseded by
            ' the final sort below.
            rs.AddRange(rs2)


            'Traspasos por CV
            Dim sql2B As String = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, " & vbCrLf &
                                "        t.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, " & vbCrLf &
                                "        t.IdAlmacenOrigen, t.IdAlmacenDestino," & vbCrLf &
                                "        t.IdTraspasoCV, t.IdStatus," & vbCrLf &
                                "        t.SAPStockTransferDocNum" & vbCrLf &
                                "FROM traspasoCV t" & vbCrLf &
                                "        JOIN Sucursal suc ON t.IdSucursal = suc.IdSucursal" & vbCrLf &
                                "WHERE t.idStatus IN ('ENV', 'EN_REC', 'REC') " & vbCrLf &
                                "        AND t.IdStatus <> 'CAN'" & vbCrLf &
                                "        AND t.FechaTraspaso > '2020-09-01' -- Trae traspasos del Sep 2020 para adelante " & vbCrLf &
                                sqlWhereTraspasosCV &
                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (convert(date, t.FechaTraspaso) >= @fechaInicio AND convert(date, t.FechaTraspaso) <= @fechaFin) " & vbCrLf, "") &
                                IIf(pedido <> "-", " AND t.SAPStockTransferDocNum LIKE '%' + @pedido + '%' " & vbCrLf, "") &
                                IIf(idStatus <> "-" AndAlso idStatus <> "all", " AND t.idStatus = @idStatus " & vbCrLf, "") &
                                IIf(sapDocNum <> "-", " AND t.SAPStockTransferDocNum LIKE '%' + @sapDocNum + '%' " & vbCrLf, "") &
                                "
                                ORDER BY CONVERT(date, t.FechaTraspaso) DESC, suc.Orden"
            ' CV transfers from traspasoCV use the same filters as the CheckIn query, including
            ' pedido matching the SAP document number.
            Dim rs2B As List(Of TraspasoModel) = _dbEntities.Database.SqlQuery(Of TraspasoModel)(sql2B, crearParametros()).ToList()
            For Each fac As TraspasoModel In rs2B
                fac.TraspasoPT = False
                fac.TraspasoPTSinPedido = False
                fac.TraspasoCV = True
                fac.TraspasoSuc = False
                fac.FechaTxt = GlobalFunctions.DateToWebApp(fac.Fecha)
                fac.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(fac.Fecha)
            Next
            ' CV rows follow the CheckIn rows in the merged list.
            rs.AddRange(rs2B)


            'Traspasos entre sucursales
            Dim sql3 As String = "SELECT CONVERT(date, t.FechaTraspaso) as Fecha, " & vbCrLf &
                                "        t.IdSucursalOrigen, suc1.IdAlmacen + ' - ' + suc1.Nombre as SucursalOrigenTxt, " & vbCrLf &
                                "        t.IdSucursalDestino, suc2.IdAlmacen + ' - ' + suc2.Nombre as SucursalDestinoTxt, " & vbCrLf &
                                "        t.IdConcesion, conc.Nombre as ConcesionTxt, " & vbCrLf &
                                "        t.IdTraspasoSucursal, t.Folio, t.IdStatus, t.sync" & vbCrLf &
                                "FROM traspasoSucursal t" & vbCrLf &
                                "        JOIN Sucursal suc1 ON t.IdSucursalOrigen = suc1.IdSucursal" & vbCrLf &
                                "        JOIN Sucursal suc2 ON t.IdSucursalDestino = suc2.IdSucursal" & vbCrLf &
                                "        JOIN Concesion conc ON t.IdConcesion = conc.IdConcesion" & vbCrLf &
                                "WHERE t.IdStatus IN ('CAN', 'ENV', 'EN_REC', 'REC') " & vbCrLf &
                                "        AND t.FechaTraspaso > '2020-09-01' -- Trae traspasos del Sep 2020 para adelante " & vbCrLf &
                                sqlWhereTraspasosSuc &
                                IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (convert(date, t.FechaTraspaso) >= @fechaInicio AND convert(date, t.FechaTraspaso) <= @fechaFin) " & vbCrLf, "") &
                                IIf(pedido <> "-", " AND t.IdStatus = 'xxx' " & vbCrLf, "") &
                                IIf(idStatus <> "-" AndAlso idStatus <> "all", " AND t.idStatus = @idStatus " & vbCrLf, "") &
                                IIf(sapDocNum <> "-", " AND t.IdStatus = 'xxx' " & vbCrLf, "") &
                                "
                                ORDER BY CONVERT(date, t.FechaTraspaso) DESC, suc1.Orden, suc2.Orden"
            ' Between-branch transfers also include 'CAN' status. Any pedido or sapDocNum filter
            ' adds IdStatus = 'xxx', which no status in the IN list can satisfy, so either filter
            ' removes every row of this source.
            Dim rs3 As List(Of TraspasoModel) = _dbEntities.Database.SqlQuery(Of TraspasoModel)(sql3, crearParametros()).ToList()
            For Each fac As TraspasoModel In rs3
                fac.TraspasoPT = False
                fac.TraspasoPTSinPedido = False
                fac.TraspasoCV = False
                fac.TraspasoSuc = True
                fac.FechaTxt = GlobalFunctions.DateToWebApp(fac.Fecha)
                fac.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(fac.Fecha)
            Next
            ' Between-branch rows are appended last, so they come last among rows that tie on
            ' every key of the final sort.
            rs.AddRange(rs3)

            ' The final order is date descending, then IdTraspasoSucursal descending, then SAP
            ' document descending. The branch Orden used inside each query no longer decides the
            ' order. LINQ ordering is stable, so rows equal on all three keys keep their appended
            ' order: PrepTag, CheckIn, CV, then between-branch.
            rs = rs.OrderByDescending(Function(a) a.Fecha).ThenByDescending(Function(a) a.IdTraspasoSucursal).ThenByDescending(Function(a) a.SAPStockTransferDocNum).Select(Function(a) a).ToList()

            ' The merged list is returned with 200 OK even when every query found nothing.
            Return Request.CreateResponse(HttpStatusCode.OK, rs)
        End Function

    End Class
End Namespace
