Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.SqlClient

Namespace Controllers
    Partial Public Class CajaCorteController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' One context per controller instance; every query and raw SQL call in these actions goes
        ''' through it.
        ''' </summary>
        Public ReadOnly _dbEntities As AlraTecPoSEntities = New ClassLibrary.AlraTecPoSEntities()


#Region "Métodos GET"

        '/cajaCorte/getAllCajaCorte/{idSucursal}/{fechaInicioTxt}/{fechaFinTxt}/{token}
        <HttpGet(), Route("cajaCorte/getAllCajaCorte/{idSucursal}/{fechaInicioTxt}/{fechaFinTxt}/{token}")>
        Public Function getAllCajaCorte(<FromUri()> idSucursal As String,
                                          <FromUri()> fechaInicioTxt As String, <FromUri()> fechaFinTxt As String, <FromUri()> token As String) As HttpResponseMessage

            ' This path string only labels the error response built when the token check fails.
            Dim metodo As String = "cajaCorte/getAllCajaCierre/" & idSucursal & "/" & fechaInicioTxt & "/" & fechaFinTxt & "/" & token
            ' The caller's address is handed to ValidateToken along with the token.
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            'Validar el token recibido
            Dim rValidateToken = GlobalFunctions.ValidateToken(token, True, ip)
            ' An invalid token ends the request with 401 before any database work is done.
            If Not rValidateToken.Valido Then
                'El token es invalido
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
            End If
            Dim listaSucursales As String = ""
            Dim lstSucursales As New List(Of String)
            ' Only when both dates are "-" is the default window used: from fourteen days ago
            ' through tomorrow, on the MexicoTime clock. If just one date is "-", both strings are
            ' passed to SQL unchanged.
            If fechaInicioTxt = "-" AndAlso fechaFinTxt = "-" Then
                'Entonces filtramos las ultimas 2 semanas
                fechaInicioTxt = GlobalFunctions.MexicoTime(Now()).AddDays(-14).ToString("yyyy-MM-dd")
                fechaFinTxt = GlobalFunctions.MexicoTime(Now()).AddDays(+1).ToString("yyyy-MM-dd")
            End If

            ' "all" and "-" both mean every branch the user may see. Any other value is taken as a
            ' single branch id.
            If idSucursal = "all" Or idSucursal = "-" Then
                'Obtener todas las sucursales 
                Dim lSucursal = (From s In _dbEntities.Sucursal Select New SucursalModel With {.IdSucursal = s.IdSucursal, .Nombre = s.Nombre}).ToList
                ' The token is validated a second time here only to read the user id.
                Dim idUsuario = GlobalFunctions.ValidateToken(token, True, ip).IdUsuario
                ' Single throws unless exactly one user row matches that id.
                Dim lSucursalFiltra As String = (From u In _dbEntities.Usuario Where u.IdUsuario = idUsuario Select u.Sucursales).Single
                ' A Nothing list, or a list containing "000", leaves every branch in place.
                ' Otherwise the list is split on commas, so "01,03" keeps only branches 01 and 03.
                If Not lSucursalFiltra Is Nothing AndAlso Not lSucursalFiltra.Split(","c).Contains("000") Then
                    Dim idsSucursalesUsuario = lSucursalFiltra.Split(","c).ToList
                    Dim llSucursal = lSucursal.Where(Function(s) idsSucursalesUsuario.Contains(s.IdSucursal)).ToList
                    lSucursal = (From s In llSucursal Select s).ToList
                End If

                'Para cada sucursal que encontramos hay que ir agregando los datos a la consulta.
                For Each Sucursal As SucursalModel In lSucursal
                    ' Only the ids are kept; they become SQL parameters below.
                    lstSucursales.Add(Sucursal.IdSucursal)
                Next

            Else
                'Para cada sucursal que encontramos hay que ir agregando los datos a la consulta.
                lstSucursales.Add(idSucursal)
            End If

            ' The date strings are sent as parameters, and SQL Server converts them when it
            ' compares them with the date part of ca.fecha.
            Dim parametros As New List(Of Object)
            parametros.Add(New SqlParameter("@fechaInicio", fechaInicioTxt))
            parametros.Add(New SqlParameter("@fechaFin", fechaFinTxt))
            Dim nombresParametros As New List(Of String)
            For n As Integer = 0 To lstSucursales.Count - 1
                nombresParametros.Add("@sucursal" & n)
                parametros.Add(New SqlParameter("@sucursal" & n, lstSucursales(n)))
            Next
            listaSucursales = String.Join(",", nombresParametros)

            ' SucursalCaja is joined on both branch and register, so each cut matches only its own
            ' register row. Results are newest first, then ordered by warehouse and branch.
            Dim sql As String = "	SELECT	ca.IdCajaCorte, ca.IdCajaApertura, 
											ca.Fecha, ca.FechaCreacion,
											ca.IdTipoTurno, tt.Nombre as TurnoTxt, 
											ca.Cajero, u.Nombre as CajeroNombre, 
											ca.IdSucursal, s.Nombre as SucursalTxt, 
											ca.IdSucursalCaja, s.IdAlmacen, sc.Nombre as SucursalCajaTxt, 
											ca.IdStatus,
											ca.SaldoInicial, ca.Venta, ca.SaldoFinal
									FROM	CajaCorte ca 
										JOIN TipoTurno tt ON ca.IdTipoTurno = tt.IdTipoTurno 
										JOIN Usuario u ON ca.Cajero = u.Usuario 
										JOIN SucursalCaja sc ON ca.IdSucursal = sc.IdSucursal 
											AND ca.IdSucursalCaja = sc.IdSucursalCaja
										JOIN Sucursal s ON ca.IdSucursal = s.IdSucursal
											AND sc.IdSucursal = s.IdSucursal
									WHERE convert(date, ca.fecha) >= @fechaInicio 
                                          AND convert(date, ca.fecha) <= @fechaFin 
										  AND ca.IdSucursal in (" & listaSucursales & ")
									ORDER BY ca.FechaCreacion DESC, s.IdAlmacen, s.IdSucursal"

            ' SqlQuery fills CajaCorteModel properties from the columns of the same name, so the
            ' aliases in the SELECT must match those property names.
            Dim cortes As List(Of CajaCorteModel) = _dbEntities.Database.SqlQuery(Of CajaCorteModel)(sql, parametros.ToArray()).ToList
            For Each corte As CajaCorteModel In cortes
                corte.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(corte.FechaCreacion)
                ' This gives a 12-hour time with an AM/PM marker, for example "03:45 PM".
                corte.HoraTxt = Convert.ToDateTime(corte.FechaCreacion).ToString("hh:mm tt")
            Next
            Return Request.CreateResponse(Of List(Of CajaCorteModel))(HttpStatusCode.OK, cortes)
        End Function

        ''' <summary>
        ''' Loads one cut by its id. Here SucursalCaja is joined only on IdSucursalCaja, not also on
        ''' the branch as in the list query.
        ''' </summary>
        Public Function getCorteByIdCajaCorte(ByVal idCajaCorte As Integer) As CajaCorteModel
            Dim sql As String = "	SELECT	cc.IdCajaCorte, cc.IdCajaApertura,
											cc.Fecha, cc.FechaCreacion,
											cc.IdTipoTurno, tt.Nombre as TurnoTxt, 
											cc.Cajero, u.Nombre as CajeroNombre, 
											cc.IdSucursal, s.Nombre as SucursalTxt,
											cc.IdSucursalCaja, sc.Nombre as SucursalCajaTxt,
											cc.IdStatus
									FROM	CajaCorte cc 
										JOIN TipoTurno tt ON cc.IdTipoTurno = tt.IdTipoTurno 
										JOIN Usuario u ON cc.Cajero = u.Usuario 
										JOIN Sucursal s ON cc.IdSucursal = s.IdSucursal 
										JOIN SucursalCaja sc ON sc.IdSucursalCaja = cc.IdSucursalCaja
									WHERE cc.idCajaCorte = " & idCajaCorte

            ' Single throws unless the joins yield exactly one row.
            Dim corte As CajaCorteModel = _dbEntities.Database.SqlQuery(Of CajaCorteModel)(sql).Single

            ' These display fields are filled the same way as in getAllCajaCorte.
            corte.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(corte.FechaCreacion)
            corte.HoraTxt = Convert.ToDateTime(corte.FechaCreacion).ToString("hh:mm tt")

            Return corte
        End Function

        '/cajaCorte/getAllDatosCajaCorte
        <HttpGet(), Route("cajaCorte/getAllDatosCajaCorte/{idCajaCorte}/{idCajaApertura}/{token}")>
        Public Function getAllDatosCajaCorte(<FromUri()> idCajaCorte As Integer, <FromUri()> idCajaApertura As Integer,
                                                <FromUri()> token As String) As HttpResponseMessage
            Dim metodo As String = "cajaCorte/getAllDatosCajaCorte/" & idCajaCorte & "/" & idCajaApertura & "/" & token
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            'Validar el token recibido
            Dim rValidateToken = GlobalFunctions.ValidateToken(token, True, ip)
            If Not rValidateToken.Valido Then
                'El token es invalido
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
            End If

            ' Whatever getDatosCorte returns is then overwritten with totals taken from the
            ' opening and its sales. Each sum uses DefaultIfEmpty, so an opening with no rows
            ' gives 0 rather than an exception.
            Dim rDatosCorte As CajaCorteTotalModel = getDatosCorte(idCajaCorte, idCajaApertura)

            'Obtener el monto de la apertura
            rDatosCorte.SaldoInicial = (From ca In _dbEntities.CajaApertura
                            Where ca.IdCajaApertura = idCajaApertura).Select(Of Double)(Function(ca) ca.Monto).DefaultIfEmpty().Sum()

            'Obtener el monto de las ventas realizadas
            rDatosCorte.Venta = (From v In _dbEntities.Venta
                            Where v.Cobrado = True And v.IdStatus <> "CAN" And v.IdCajaApertura = idCajaApertura).Select(Of Double)(Function(v) v.Total).DefaultIfEmpty().Sum()

            'Obtener el saldo final
            rDatosCorte.SaldoFinal = rDatosCorte.SaldoInicial + rDatosCorte.Venta

            'Obtener las ventas de Uber Eats
            rDatosCorte.VentaUber = (From v In _dbEntities.Venta
                            Where v.Uber = True And v.IdStatus <> "CAN" And v.IdCajaApertura = idCajaApertura).Select(Of Double)(Function(v) v.Total).DefaultIfEmpty().Sum()

            'Obtener las ventas de Rappi
            rDatosCorte.VentaRappi = (From v In _dbEntities.Venta
                            Where v.Rappi = True And v.IdStatus <> "CAN" And v.IdCajaApertura = idCajaApertura).Select(Of Double)(Function(v) v.Total).DefaultIfEmpty().Sum()

            'Obtener las ventas de Didi oficial
            rDatosCorte.VentaDidi = (From v In _dbEntities.Venta
                            Where v.Didi = True And v.IdStatus <> "CAN" And v.IdCajaApertura = idCajaApertura).Select(Of Double)(Function(v) v.Total).DefaultIfEmpty().Sum()


            ' SaldoFinal is the opening amount plus charged, non-cancelled sales: 500 + 1200 gives
            ' 1700. The Uber, Rappi and Didi totals ignore Cobrado, and they are also counted
            ' inside Venta when those sales are charged.
            Return Request.CreateResponse(Of CajaCorteTotalModel)(HttpStatusCode.OK, rDatosCorte)

        End Function

#End Region

    End Class

End Namespace
