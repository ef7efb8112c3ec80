' Serves a GET endpoint that returns promotions filtered by branch, promotion type, date range,
' text and status, as a list of PromocionModel. It first checks the token, then marks as inactive
' every active promotion whose end date has passed, and records each such change on the
' "Promociones" Sync row. Next it turns the branch and type arguments into SQL fragments and
' splices them into one raw query on the context's database. Each returned row is then given
' display text for its dates, days, hours and branches, using a single extra query for all branch
' links.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports System.Data.SqlClient
Imports AlraTec.PoS.CFDI

Namespace Controllers
Partial Public Class PromocionController
    Inherits ApiController

    <HttpGet()>
    <Route("promocion/getAllPromociones/{idSucursal}/{idTipoPromocion}/{texto}/{fechaInicioTxt}/{fechaFinTxt}/{idStatus}/{incluirCumple}/{token}")>
    Public Function getAllPromociones(<FromUri> idSucursal As String, <FromUri> idTipoPromocion As String, <FromUri> texto As String, <FromUri> fechaInicioTxt As String, <FromUri> fechaFinTxt As String, <FromUri> idStatus As String, <FromUri> incluirCumple As Boolean, <FromUri> token As String) As HttpResponseMessage

        ' Rebuilds the called route from the arguments so the error payload can name the request
        ' that failed.
        Dim metodoNombre As String = "promocion/getAllPromociones/" & idSucursal & "/" & idTipoPromocion & "/" & texto & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & idStatus & "/" & incluirCumple & "/" & token
        Dim IPAddress As String = HttpContext.Current.Request.UserHostAddress

        ' Every later step depends on this check; an invalid token stops the request before any
        ' data is changed.
        If Not GlobalFunctions.ValidateToken(token, True, IPAddress).Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodoNombre, "El token es inválido"))
        End If

        'Actualizar el status a inactivo
        Dim listActivas As List(Of Promocion) = (From p In _dbEntities.Promocion
                                                 Where p.IdStatus = "A"
                                                 Select p).ToList
        ' Runs on every call before filtering, so expired promotions are inactive before the
        ' status filter below applies. A promotion is expired only if FechaFinal is strictly
        ' before today, so one ending today stays active.
        For Each item In listActivas
            If item.FechaFinal < Today Then
                item.IdStatus = "I"
                item.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                item.FechaEdicion = GlobalFunctions.MexicoTime(Now)

                ' Saves once per expired promotion, not once per batch. The Sync row update is
                ' also saved each time.
                _dbEntities.SaveChanges()

                ' Single throws if there is no Sync row with IdSync "Promociones" or if there is
                ' more than one, so this row must exist exactly once.
                Dim syncPromociones As Sync = _dbEntities.Sync.Where(Function(a) a.IdSync = "Promociones").Single
                syncPromociones.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                syncPromociones.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                _dbEntities.SaveChanges()
            End If
        Next

        ' On a branch-server install, the caller's branch argument is replaced by the configured
        ' active branch. The branching below then works on that value.
        If My.Settings.ServidorSucursal Then
            idSucursal = _dbEntities.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault()
        End If

        Dim idUsuario As Integer = GlobalFunctions.ValidateToken(token, True, IPAddress).IdUsuario
        Dim Sucursales As String = String.Empty


        ' "all" expands to a quoted, comma-separated list of every active branch, for example
        ' 'S1','S2'. This list is spliced into the IN clause.
        If idSucursal = "all" Then

            Dim listSucursales As List(Of SucursalModel) = (From s In _dbEntities.Sucursal
                                                            Where s.IdStatus = "A"
                                                            Select New SucursalModel With {
                                                                .IdSucursal = s.IdSucursal
                                                            }).ToList

            For Each item In listSucursales
                Sucursales = Sucursales & "'" & item.IdSucursal & "',"
            Next

            ' Drops the trailing comma the loop leaves, so 'S1','S2', becomes 'S1','S2'.
            If Sucursales.ElementAt(Sucursales.Length - 1) = "," Then
                Sucursales = Sucursales.Remove(Sucursales.Length - 1)
            End If

        Else

            ' "PLS" limits the list to the active branches returned by
            ' SucursalController.getAllSucursalesActivas2 for this user.
            If idSucursal = "PLS" Then

                Dim sucCtl As New SucursalController
                Dim lisSucursales As List(Of SucursalModel) = (sucCtl.getAllSucursalesActivas2(idUsuario)).
                                                                Where(Function(c) c.IdStatus = "A").
                                                                Select(Function(s) s).ToList

                'Iteramos las sucursales recuperadas del controlador
                Dim bld As String = ""
                For Each suc As SucursalModel In lisSucursales
                    'Agregamos la coma divisora de filtro
                    If bld.Length > 0 Then
                        bld += ","
                    End If
                    'Agregamos la nueva sucursal al filtro
                    bld += "'" & suc.IdSucursal & "'"
                Next

                ' Stays empty when the user has no active branches. The empty-result check below
                ' then handles it.
                Sucursales = bld

            Else

                ' An argument such as "C:7" selects the branches whose IdConcesion equals the text
                ' after the colon.
                If idSucursal.Contains("C:") Then

                    Dim idCadena As String = idSucursal.Split(":")(1)

                    Dim sucCtl As New SucursalController
                    Dim lisSucursales As List(Of SucursalModel) = (sucCtl.getAllSucursalesActivas2(idUsuario)).
                                                                Where(Function(c) c.IdConcesion = idCadena).
                                                                Select(Function(s) s).ToList

                    'Iteramos las sucursales recuperadas del controlador
                    Dim bld As String = ""
                    For Each suc As SucursalModel In lisSucursales
                        'Agregamos la coma divisora de filtro
                        If bld.Length > 0 Then
                            bld += ","
                        End If
                        'Agregamos la nueva sucursal al filtro
                        bld += "'" & suc.IdSucursal & "'"
                    Next

                    Sucursales = bld

                Else

                    ' Any other value is treated as a single branch id. It goes into the IN clause
                    ' as the @idSucursal parameter instead of as literal text.
                    Sucursales = "@idSucursal"

                End If

            End If

        End If

        ' An empty branch list would produce "IN ()", which is not valid SQL. An empty result is
        ' returned instead of running the query.
        If Sucursales.Length = 0 Then
            Return Request.CreateResponse(HttpStatusCode.OK, New List(Of PromocionModel))
        End If

        Dim tipo As String = String.Empty

        ' Builds the WHERE condition for the type. "all" becomes an IN list of every TipoPromocion
        ' code, with no status filter on the types.
        If idTipoPromocion = "all" Then

            tipo = " p.IdTipoPromocion IN ("

            Dim listTipoPromocion As List(Of TipoPromocionModel) = (From tp In _dbEntities.TipoPromocion
                                                                    Select New TipoPromocionModel With {
                                                                                                        .IdTipoPromocion = tp.IdTipoPromocion
                                                                                                        }).ToList

            For Each item In listTipoPromocion
                tipo = tipo & "'" & item.IdTipoPromocion & "',"
            Next

            If tipo.ElementAt(tipo.Length - 1) = "," Then
                tipo = tipo.Remove(tipo.Length - 1)
            End If

            tipo = tipo & ")"

        Else

            ' The keywords are compared after ToLower, so "Caja" and "CAJA" behave the same.
            ' "caja" matches on either the promotion type or the public type.
            If idTipoPromocion.ToLower = "caja" Then
                tipo = " (p.IdTipoPromocion IN ('CUPON', 'CUMPL') OR p.IdTipoPublico IN ('CUPON', 'VEMPR'))"
            Else
                If idTipoPromocion.ToLower = "vempr" Then
                    tipo = " p.IdTipoPublico IN ('VEMPR')"
                Else
                    If idTipoPromocion.ToLower = "cupon" Then
                        tipo = " (p.IdTipoPublico IN ('CUPON') OR p.IdTipoPromocion IN ('CUPON'))"
                    Else
                        ' Any other value is passed as the @idTipoPromocion parameter. Only this
                        ' branch adds 'CUMPL' when incluirCumple is true; the keywords above
                        ' ignore that flag.
                        tipo = " p.IdTipoPromocion IN (@idTipoPromocion"

                        If incluirCumple Then
                            tipo = tipo & ", 'CUMPL'"
                        End If

                        tipo = tipo & ")"
                    End If
                End If
            End If

        End If


        ' DISTINCT is needed because the PromocionSucursal join yields one row per matching
        ' branch. A promotion linked to three requested branches would otherwise appear three
        ' times.
        Dim query As String = "SELECT	DISTINCT p.IdPromocion, 
                                        p.IdTipoPromocion, tp.Nombre as TipoPromocionTxt, 
                                        p.IdTipoPublico, pu.Nombre as TipoPublicoTxt, 
                                        p.AplicaProductoMenorPrecio,
                                        p.IdTipoCatProdSegCompra, p.IdTipoCatProdSegDescuento, 
                                        p.Nombre, p.Texto, 
                                        p.IdStatus, sts.Nombre as StatusTxt,
                                        p.FechaInicial, p.FechaFinal,
                                        p.HoraInicial, p.HoraFinal,
		                                p.Domingo, p.Lunes, p.Martes, p.Miercoles, p.Jueves, p.Viernes, p.Sabado, 
                                        p.UrlImagenPoS, p.UrlImagenWeb, 
                                        p.IdArchivoImagenPoS, p.IdArchivoImagenWeb, p.PoS, p.Web,
                                        p.Monto, p.Porcentaje,
                                        p.TodasSucursales, tp.orden,
                                        p.GenerarCodigos, p.CantidadCodigos,
                                        p.IdCliente, c.RazonSocial as ClienteTxt,
                                        p.IdAlmacenTraspaso, pu.Orden, tp.Orden
                                    FROM Promocion p
	                                    JOIN PromocionSucursal ps ON p.IdPromocion = ps.IdPromocion 
                                            AND ps.IdSucursal IN (" & Sucursales & ") 
                                        JOIN TipoPromocion tp ON p.IdTipoPromocion = tp.IdTipoPromocion
                                        JOIN TipoPublico pu ON pu.IdTipoPublico = p.IdTipoPublico
                                        JOIN Status sts ON sts.IdStatus = p.IdStatus
                                        LEFT JOIN Cliente c ON p.IdCliente = c.IdCliente
                                    WHERE " & tipo
        ' "-" stands for an omitted date, and both dates are required for the filter. The
        ' promotion's range must cover the whole requested range: one running from the 1st to the
        ' 31st matches a request for the 5th–10th, but not one for the 25th of this month to the
        ' 5th of the next.
        query = query & IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (p.FechaInicial <= @fechaInicio AND p.FechaFinal >= @fechaFin) ", "")
        ' Matches the text anywhere in Nombre or Texto. Both an empty string and "-" disable this
        ' filter.
        query = query & IIf(texto <> "" And texto <> "-", " AND ( p.Nombre LIKE '%' + @texto + '%' OR p.Texto LIKE '%' + @texto + '%') ", "")
        query = query & IIf(idStatus <> "all", " AND p.idStatus = @idStatus", "")
        ' Orders by the public type's Orden column, then by name. The "caja" case re-sorts
        ' afterwards.
        query = query & " ORDER BY pu.Orden, p.nombre"

        ' SqlQuery maps result columns to PromocionModel properties by name. All six parameters
        ' are always supplied, whether or not the built text refers to them.
        Dim listPromocion As List(Of PromocionModel) = (_dbEntities.Database.SqlQuery(Of PromocionModel)(query,
                                                            New SqlParameter("@idSucursal", idSucursal),
                                                            New SqlParameter("@idTipoPromocion", idTipoPromocion),
                                                            New SqlParameter("@fechaInicio", fechaInicioTxt),
                                                            New SqlParameter("@fechaFin", fechaFinTxt),
                                                            New SqlParameter("@texto", texto),
                                                            New SqlParameter("@idStatus", idStatus))).ToList

        ' Loads branch links for all returned promotions in one query, rather than one query per
        ' promotion in the loop below.
        Dim idsPromocion As List(Of Integer) = (From p In listPromocion
                                                 Select p.IdPromocion).Distinct.ToList
        Dim listPromoSuc = (From s In _dbEntities.PromocionSucursal
                            Where idsPromocion.Contains(s.IdPromocion)
                            Select New With {
                                                .IdPromo = s.IdPromocion,
                                                .IdSuc = s.IdSucursal,
                                                .SucTxt = s.Sucursal.Nombre,
                                                .SucTxt2 = s.Sucursal.TicketCodigo
                                            }).Distinct.ToList

        For Each item In listPromocion

            ' Produces a fixed eight-digit year-month-day text.
            item.FechaInicialTxt = item.FechaInicial.ToString("yyyyMMdd")
            item.FechaFinalTxt = item.FechaFinal.ToString("yyyyMMdd")

            item.FechaInicialTxt2 = GlobalFunctions.FechaMayusculasMinusculas(item.FechaInicial)
            item.FechaFinalTxt2 = GlobalFunctions.FechaMayusculasMinusculas(item.FechaFinal)

            ' Builds a day list with a separator only after the first entry. For example, Sunday,
            ' Monday and Saturday give "D, L, S".
            item.DiasTxt = item.DiasTxt & If(item.Domingo, "D", "")
            item.DiasTxt = item.DiasTxt & If(item.Lunes, If(item.DiasTxt.Length > 0, ", ", "") & "L", "")
            item.DiasTxt = item.DiasTxt & If(item.Martes, If(item.DiasTxt.Length > 0, ", ", "") & "Ma", "")
            item.DiasTxt = item.DiasTxt & If(item.Miercoles, If(item.DiasTxt.Length > 0, ", ", "") & "Mi", "")
            item.DiasTxt = item.DiasTxt & If(item.Jueves, If(item.DiasTxt.Length > 0, ", ", "") & "J", "")
            item.DiasTxt = item.DiasTxt & If(item.Viernes, If(item.DiasTxt.Length > 0, ", ", "") & "V", "")
            item.DiasTxt = item.DiasTxt & If(item.Sabado, If(item.DiasTxt.Length > 0, ", ", "") & "S", "")

            ' Hours are optional, so the hour texts are set only when a value exists.
            If item.HoraInicial.HasValue Then
                item.HoraInicialTxt = Convert.ToDateTime(item.HoraInicial).ToString("HH:mm")
            End If

            If item.HoraFinal.HasValue Then
                item.HoraFinalTxt = Convert.ToDateTime(item.HoraFinal).ToString("HH:mm")
            End If

            ' Joins the hours as a range. Both hours present give "09:00 a 18:00"; only a final
            ' hour gives "18:00"; neither gives "".
            item.HorasTxt = ""

            If item.HoraInicial.HasValue Then
                item.HorasTxt = item.HoraInicialTxt
            End If

            If item.HoraFinal.HasValue Then
                item.HorasTxt = item.HorasTxt & If(item.HorasTxt.Length > 0, " a ", "") & item.HoraFinalTxt
            End If


            ' Promotions flagged for all branches show "Todas" and skip the branch lookup, even
            ' though they also have PromocionSucursal rows.
            If item.TodasSucursales = True Then
                item.SucursalTxt = "Todas"
                item.SucursalTxt2 = "Todas"

            Else
                item.SucursalTxt = ""
                item.SucursalTxt2 = ""

                ' Entries are sorted by branch name. SucursalTxt2 lists the ticket codes in that
                ' same name order, so position n in both texts refers to the same branch.
                For Each detalle In (From s In listPromoSuc
                                     Where s.IdPromo = item.IdPromocion
                                     Order By s.SucTxt
                                     Select s).ToList

                    item.SucursalTxt = item.SucursalTxt & If(item.SucursalTxt.Length = 0, "", ", ") & detalle.SucTxt
                    item.SucursalTxt2 = item.SucursalTxt2 & If(item.SucursalTxt2.Length = 0, "", ", ") & detalle.SucTxt2
                Next

            End If

            ' A null GenerarCodigos is returned as False, so clients always receive a boolean.
            If Not item.GenerarCodigos.HasValue Then
                item.GenerarCodigos = False
            End If
        Next item

        ' For "caja", the list is re-sorted by the public type's name instead of its Orden column.
        ' OrderBy is stable, so within one public type the name order from the SQL is kept.
        If idTipoPromocion.ToLower = "caja" Then
            listPromocion = (From promo In listPromocion
                            Order By promo.TipoPublicoTxt
                            Select promo).ToList
        End If

        Return Request.CreateResponse(HttpStatusCode.OK, listPromocion)

    End Function


End Class
End Namespace
