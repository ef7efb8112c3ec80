' Serves a GET endpoint that lists points promotions filtered by branch, promotion type, date
' range, text and status. It first checks the token, then marks every active promotion whose end
' date has passed as inactive and touches the shared Sync row so other branches pick up the
' change. It then builds a raw SQL query from the filters, runs it through the controller's
' _dbEntities context, and loads the branch names for the returned promotions. Finally it fills
' display text fields for each row and, for the "caja" type, re-sorts the list before returning
' it.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.CFDI

Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits ApiController

#Region "GET"

#Region "Promociones de Puntos"
        ' GET: /promocionPuntos/getAllPromocionesPuntos/{idSucursal}/{idTipoPromocion}/{texto}/{fechaInicioTxt}/{fechaFinTxt}/{idStatus}/{incluirCumple}/{token}
        <Route("promocionPuntos/getAllPromocionesPuntos/{idSucursal}/{idTipoPromocion}/{texto}/{fechaInicioTxt}/{fechaFinTxt}/{idStatus}/{incluirCumple}/{token}")>
        <HttpGet>
        Public Function getAllPromocionesPuntos(<FromUri> idSucursal As String, <FromUri> idTipoPromocion As String, <FromUri> texto As String,
                                         <FromUri> fechaInicioTxt As String, <FromUri> fechaFinTxt As String, <FromUri> idStatus As String,
                                         <FromUri> incluirCumple As Boolean, <FromUri> token As String) As HttpResponseMessage
            ' The URI is rebuilt from the route values only so that an error response can report
            ' which request failed.
            Dim uri As String = "promocionPuntos/getAllPromocionesPuntos/" & idSucursal & "/" & idTipoPromocion & "/" & texto & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & idStatus & "/" & incluirCumple & "/" & token
            Dim ipAddress As String = HttpContext.Current.Request.UserHostAddress
            ' This call passes the client IP and True. The later calls pass False and an empty
            ' address and only read Usuario, to record who made the edit.
            If ValidateToken(token, True, ipAddress).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, uri, "El token es inválido"))
            End If
            '--
            'damos de baja las promociones vencidas
            Dim listPromos As List(Of PromocionPuntos) = (From p In _dbEntities.PromocionPuntos Where p.IdStatus = "A").ToList
            For Each promo In listPromos
                'verificamos vigencia
                If promo.FechaFinal < Today() Then
                    'se actualizan valores
                    promo.IdStatus = "I"
                    promo.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                    promo.FechaEdicion = MexicoTime(Now())
                    ' Changes are saved for each expired promotion, so several expired promotions
                    ' cause several database writes.
                    _dbEntities.SaveChanges()
                    'se actualiza el registro en la tabla Sync para que se propague la baja a las otras sucursales
                    Dim obj = _dbEntities.Sync.Single(Function(a) a.IdSync = "PromocionesPuntos")
                    obj.FechaEdicion = MexicoTime(Now())
                    obj.UsuarioEdicion = ValidateToken(token, False, "").Usuario
                    _dbEntities.SaveChanges()
                End If
            Next
            '--


            'obtenemos el query
            If My.Settings.ServidorSucursal Then
                ' On a branch server the caller's branch is ignored and replaced by the locally
                ' active branch. If none is found, the If coalescing below turns it into an empty
                ' string.
                idSucursal = (From a In _dbEntities.SucursalActiva Select IdSucursalActiva = a.IdSucursal).FirstOrDefault
            End If
            ' Each null filter value is sent as an empty string, so every parameter name used in
            ' the SQL text always has a value.
            Dim parametros As New List(Of Object) From {
                New SqlParameter("@idSucursal", If(idSucursal, "")),
                New SqlParameter("@idTipoPromocion", If(idTipoPromocion, "")),
                New SqlParameter("@fechaInicio", If(fechaInicioTxt, "")),
                New SqlParameter("@fechaFin", If(fechaFinTxt, "")),
                New SqlParameter("@texto", If(texto, "")),
                New SqlParameter("@idStatus", If(idStatus, ""))
            }
            Dim sucursales As String = String.Empty
            ' "all" is expanded into a quoted list of active branch ids, for example 'S1','S2'.
            ' The id values are written directly into the SQL text rather than passed as
            ' parameters.
            If idSucursal = "all" Then
                Dim listSucursales = (From s In _dbEntities.Sucursal Where s.IdStatus = "A").Select(Function(s) New SucursalModel() With {
                            .IdSucursal = s.IdSucursal
                        }).ToList
                For Each Sucursal In listSucursales
                    sucursales += "'" & Sucursal.IdSucursal & "',"
                Next
                ' Only the trailing comma left by the loop is removed.
                If sucursales.Substring(sucursales.Length - 1) = "," Then
                    sucursales = sucursales.Remove(sucursales.Length - 1)
                End If

            Else
                ' For a single branch, the IN list holds just the parameter placeholder.
                sucursales = "@idSucursal"
            End If
            '--
            Dim tipos As String = String.Empty
            ' Unlike branches, "all" types includes every TipoPromocion row with no status filter.
            If idTipoPromocion = "all" Then
                tipos = " p.IdTipoPromocion IN ("
                Dim listaTipos = _dbEntities.TipoPromocion.Select(Function(tp) New TipoPromocionModel() With {
                            .IdTipoPromocion = tp.IdTipoPromocion
                        }).ToList
                For Each tipo In listaTipos
                    tipos += "'" & tipo.IdTipoPromocion & "',"
                Next
                If tipos.Substring(tipos.Length - 1) = "," Then
                    tipos = tipos.Remove(tipos.Length - 1)
                End If
                tipos += ")"
            Else
                ' The comparison is case-insensitive. "caja" matches coupon or birthday
                ' promotions, plus any promotion aimed at the VEMPR audience whatever its type.
                If idTipoPromocion.ToLower = "caja" Then
                    tipos = " (p.IdTipoPromocion IN ('CUPON', 'CUMPL') OR (p.IdTipoPublico IN ('VEMPR')))"
                ElseIf idTipoPromocion.ToLower = "vempr" Then
                    tipos = " p.IdTipoPublico IN ('VEMPR')"
                Else
                    ' Any other value is treated as one type id. incluirCumple adds birthday
                    ' promotions, for example "CUPON" becomes IN (@idTipoPromocion, 'CUMPL').
                    tipos = " p.IdTipoPromocion IN (@idTipoPromocion"
                    If incluirCumple = True Then
                        tipos += ", 'CUMPL'"
                    End If
                    tipos += ")"
                End If
            End If


            Dim query As String
            ' DISTINCT is needed because joining PromocionPuntosSucursal can return a promotion
            ' once per matching branch. The date filter applies only when neither date is "-", and
            ' it keeps promotions whose range covers the whole requested range. A text of "-" or
            ' empty, or a status of "all", skips that filter.
            query = "SELECT	DISTINCT p.IdPromocionPuntos, 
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
                                        p.IdAlmacenTraspaso,
                                        p.AplicaAcumulacion,
                                        p.AplicaCanje
                                    FROM PromocionPuntos p
	                                    JOIN PromocionPuntosSucursal ps ON p.IdPromocionPuntos = ps.IdPromocionPuntos 
                                            AND ps.IdSucursal IN (" & sucursales & ") 
                                        JOIN TipoPromocion tp ON p.IdTipoPromocion = tp.IdTipoPromocion
                                        JOIN TipoPublico pu ON pu.IdTipoPublico = p.IdTipoPublico
                                        JOIN Status sts ON sts.IdStatus = p.IdStatus
                                        LEFT JOIN Cliente c ON p.IdCliente = c.IdCliente
                                    WHERE " & tipos &
                    IIf(fechaInicioTxt <> "-" And fechaFinTxt <> "-", " AND (p.FechaInicial <= @fechaInicio AND p.FechaFinal >= @fechaFin) ", "") &
                    IIf(texto <> "" And texto <> "-", " AND ( p.Nombre LIKE '%' + @texto + '%' OR p.Texto LIKE '%' + @texto + '%') ", "") &
                    IIf(idStatus <> "all", " AND p.idStatus = @idStatus", "") &
                    " ORDER BY p.IdPromocionPuntos DESC"
            ' Columns are mapped to PromocionPuntosModel by name, so the aliases such as
            ' TipoPromocionTxt must match its property names.
            Dim result = _dbEntities.Database.SqlQuery(Of PromocionPuntosModel)(query, parametros.ToArray()).ToList
            Dim idPromociones As List(Of Integer) = result.Select(Function(r) r.IdPromocionPuntos).Distinct.ToList
            ' Branch names are loaded for the returned promotions without the branch filter, so
            ' SucursalTxt lists all branches of a promotion, not just the one searched.
            Dim promosSucursales = (From s In _dbEntities.PromocionPuntosSucursal Where idPromociones.Contains(s.IdPromocionPuntos) Select IdPromo = s.IdPromocionPuntos, IdSuc = s.IdSucursal, SucTxt = s.Sucursal.Nombre).Distinct.ToList




            For Each promo In result
                ' Dates are sent as eight-digit year-month-day strings, alongside the formatted
                ' versions from FechaMayusculasMinusculas.
                promo.FechaInicialTxt = promo.FechaInicial.ToString("yyyyMMdd")
                promo.FechaFinalTxt = promo.FechaFinal.ToString("yyyyMMdd")
                promo.FechaInicialTxt2 = FechaMayusculasMinusculas(promo.FechaInicial)
                promo.FechaFinalTxt2 = FechaMayusculasMinusculas(promo.FechaFinal)
                ' Day letters start from Sunday and are joined with ", " only after the first one.
                ' For example, Lunes and Viernes give "L, V".
                promo.DiasTxt &= If(promo.Domingo, "D", "")
                promo.DiasTxt &= If(promo.Lunes, If(promo.DiasTxt.Length > 0, ", ", "") & "L", "")
                promo.DiasTxt &= If(promo.Martes, If(promo.DiasTxt.Length > 0, ", ", "") & "Ma", "")
                promo.DiasTxt &= If(promo.Miercoles, If(promo.DiasTxt.Length > 0, ", ", "") & "Mi", "")
                promo.DiasTxt &= If(promo.Jueves, If(promo.DiasTxt.Length > 0, ", ", "") & "J", "")
                promo.DiasTxt &= If(promo.Viernes, If(promo.DiasTxt.Length > 0, ", ", "") & "V", "")
                promo.DiasTxt &= If(promo.Sabado, If(promo.DiasTxt.Length > 0, ", ", "") & "S", "")
                If promo.HoraInicial IsNot Nothing Then
                    ' Times are given in 24-hour hours and minutes. A null time leaves its text
                    ' field unset.
                    promo.HoraInicialTxt = Convert.ToDateTime(promo.HoraInicial).ToString("HH:mm")
                End If
                If promo.HoraFinal IsNot Nothing Then
                    promo.HoraFinalTxt = Convert.ToDateTime(promo.HoraFinal).ToString("HH:mm")
                End If
                ' With both times the result is like "09:00 a 18:00". With only one time, just
                ' that time appears, with no separator.
                promo.HorasTxt = ""
                If promo.HoraInicial IsNot Nothing Then
                    promo.HorasTxt = promo.HoraInicialTxt
                End If
                If promo.HoraFinal IsNot Nothing Then
                    promo.HorasTxt &= If(promo.HorasTxt.Length > 0, " a ", "") & promo.HoraFinalTxt
                End If

                'sucursales
                If promo.TodasSucursales = True Then
                    promo.SucursalTxt = "Todas"
                Else
                    promo.SucursalTxt = ""
                    Dim t = (From p In promosSucursales Where p.IdPromo = promo.IdPromocionPuntos Order By p.SucTxt Select p.IdPromo, p.IdSuc, p.SucTxt).ToList
                    For Each suc In t
                        promo.SucursalTxt &= If(promo.SucursalTxt.Length = 0, "", ", ") & suc.SucTxt
                    Next
                End If

                'generar codigos
                If promo.GenerarCodigos Is Nothing Then
                    promo.GenerarCodigos = False
                End If

            Next

            ' For "caja" the list is re-sorted by audience name, which replaces the SQL's
            ' descending id order.
            If idTipoPromocion.ToLower = "caja" Then
                'ordenamos con Tipo Público 'VEMPR', 'CUPON', 'CUMPL'
                result = (From p In result Order By p.TipoPublicoTxt Select p).ToList
            End If


            Return Request.CreateResponse(HttpStatusCode.OK, result)
        End Function
#End Region

#End Region


    End Class
End Namespace
