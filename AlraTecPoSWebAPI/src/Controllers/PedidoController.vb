' Serves a GET endpoint that returns orders filtered by branch and date range, after validating
' the caller's token together with the requesting IP. The method builds a raw SQL query and
' extends its WHERE clause with parameterized branch and date filters. Depending on settings, it
' runs the query on either a central connection or the local entity model. It then fills each row
' with formatted dates and season and level names. The shared _dbEntities field supplies the
' user's branch list, runs the query on branch servers, and serves the per-order lookups.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PedidoController
        Inherits ApiController
        ' Modelo de entidades de la base de datos
        Private ReadOnly _dbEntities As New AlraTecPoSEntities


#Region "Obtener pedidos"

        ''' <summary>
        ''' Obtiene los pedidos de la sucursal filtrando por fecha
        ''' </summary>
        <Route("pedido/getAllPedidos/{idSucursal}/{fechaInicialTxt}/{fechaFinalTxt}/{token}"),
         HttpGet()>
        Public Function getAllPedidos(<FromUri> idSucursal As String, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> token As String) As HttpResponseMessage
            ' Rebuilds the called route, token included, so error payloads can report which
            ' request failed.
            Dim requestUri As String = "pedido/getAllPedidos/" + idSucursal + "/" + fechaInicialTxt + "/" + fechaFinalTxt + "/" + token

            ' Revisamos si el token es válido
            Dim ipConsumo As String = HttpContext.Current.Request.UserHostAddress
            Dim oSesion As TokenModel = GlobalFunctions.ValidateToken(token, True, ipConsumo)

            If Not oSesion.Valido Then
                ' Returns 401 with an error body before any database work when the session is not
                ' valid.
                Return Request.CreateResponse(
                    HttpStatusCode.Unauthorized,
                    GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, requestUri, "El token es inválido"))
            End If

            ' Si NO tiene fechas, entonces solo mostramos pedidos de 2 días para atrás a 2 días después
            If fechaInicialTxt = "-" AndAlso fechaFinalTxt = "-" Then
                If idSucursal = "-" Then
                    ' The window is based on Mexico time, not server time. If it is the 10th
                    ' there, the range runs from the 8th to the 12th, as yyyy-MM-dd strings.
                    Dim fecha As DateTime = GlobalFunctions.MexicoTime(Now)
                    fecha = fecha.AddDays(-2)
                    fechaInicialTxt = fecha.ToString("yyyy-MM-dd")
                    fecha = GlobalFunctions.MexicoTime(Now)
                    fecha = fecha.AddDays(2)
                    fechaFinalTxt = fecha.ToString("yyyy-MM-dd")
                Else
                    Dim fecha As DateTime = GlobalFunctions.MexicoTime(Now)
                    fecha = fecha.AddDays(-2)
                    fechaInicialTxt = fecha.ToString("yyyy-MM-dd")
                    fecha = GlobalFunctions.MexicoTime(Now)
                    fecha = fecha.AddDays(2)
                    fechaFinalTxt = fecha.ToString("yyyy-MM-dd")
                End If
            End If

            ' Buscamos las sucursales asignadas al usuario
            Dim strSucursales As String = String.Empty
            Dim parametros As New List(Of SqlParameter)
            ' El usuario con sesión que hace la petición
            Dim idUsuario As String = oSesion.IdUsuario
            ' Single throws if the session's user is not found or appears more than once.
            Dim sucursalesAsignadas = ( _
                From u In _dbEntities.Usuario _
                Where u.IdUsuario = idUsuario _
                Select u.Sucursales).Single
            ' A null list, or one that contains "000", leaves strSucursales empty, so there is no
            ' restriction by assigned branch. Otherwise each comma-separated code gets its own
            ' parameter. For "01,02" the clause becomes " AND p.IdSucursal IN ('x-x',@suc0,@suc1)
            ' ", and the 'x-x' literal lets every name be added with a leading comma.
            If sucursalesAsignadas IsNot Nothing AndAlso Not sucursalesAsignadas.Split(","c).Contains("000") Then   ' Se le asigna "000" para acceso total
                strSucursales = " AND p.IdSucursal IN ('x-x'"
                For Each d As String In sucursalesAsignadas.Split(",")
                    ' Using the running count keeps parameter names unique, including the later
                    ' @idSucursal and date parameters.
                    Dim nombreParametro As String = "@suc" & parametros.Count
                    strSucursales += "," + nombreParametro
                    parametros.Add(New SqlParameter(nombreParametro, d))
                Next
                strSucursales += ") "
            End If
            ' "-" or "000" adds no filter. Any other id is ANDed with the assigned-branch list, so
            ' a branch outside that list returns no rows.
            If Not (idSucursal = "-" Or idSucursal = "000") Then
                strSucursales += " AND p.IdSucursal IN (@idSucursal) "
                parametros.Add(New SqlParameter("@idSucursal", idSucursal))
            End If

            ' Obtenemos los pedidos
            Dim requisiciones As New Pedido
            ' Besides the fixed lower bound on p.fecha, the date condition is appended only when
            ' both dates are present. If just one of them is "-", neither bound applies.
            Dim strSQL As String = "SELECT p.IdPedido, p.Folio,
                                    CONVERT(datetime, p.fecha) as Fecha, 
                                    CONVERT(datetime, p.fechaEnvio) as FechaEnvio, 
	                                p.IdSucursal, suc.IdAlmacen + ' - ' + suc.Nombre as SucursalTxt, 
	                                p.IdStatus, st.nombre as StatusTxt, 
                                    p.IdTipoTemporada as IdTemporada, p.IdTipoNivel as IdNivel,
                                    p.Sync, p.Comentarios
                                FROM pedido p
	                                JOIN Sucursal suc ON p.IdSucursal = suc.IdSucursal
									JOIN Status st ON p.IdStatus = st.IdStatus
                                WHERE p.fecha > '2021-01-01' -- Trae pedidos del 2021 para adelante
                                    " & strSucursales &
                                    IIf(fechaInicialTxt <> "-" And fechaFinalTxt <> "-", " AND (convert(datetime, p.fecha) >= @fechaInicial AND convert(datetime, p.fecha) <= @fechaFinal) ", "") & "
                                ORDER BY CONVERT(datetime, p.fecha) DESC, suc.Orden, p.IdPedido DESC"
            ' Both date parameters are added even when the date condition was left out of the
            ' query.
            parametros.Add(New SqlParameter("@fechaInicial", fechaInicialTxt))
            parametros.Add(New SqlParameter("@fechaFinal", fechaFinalTxt))
            Dim pedidos As New List(Of PedidoModel)
            ' The central setting is checked first and uses a separate context with a 300-second
            ' timeout, disposed after the query. If neither setting is True, the list stays empty
            ' and the response is 200 with no orders.
            If My.Settings.ServidorCentral = True Then
                Using dbEntitiesCentral As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                    dbEntitiesCentral.Database.CommandTimeout = 300
                    pedidos = dbEntitiesCentral.Database.SqlQuery(Of PedidoModel)(strSQL, parametros.ToArray()).ToList()
                End Using
            ElseIf My.Settings.ServidorSucursal = True Then
                pedidos = _dbEntities.Database.SqlQuery(Of PedidoModel)(strSQL, parametros.ToArray()).ToList()
            End If

            ' **************************
            ' Configuramos los resultados
            ' **************************

            For Each ped As PedidoModel In pedidos
                ped.FechaTxt = GlobalFunctions.DateToWebApp(ped.Fecha)
                ped.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(ped.Fecha)
                ped.FechaEnvioTxt = GlobalFunctions.FechaMayusculasMinusculas(ped.FechaEnvio)
                ' Each order costs two extra queries. SingleOrDefault yields Nothing when no
                ' matching season or level exists.
                ped.TemporadaTxt = (From t In _dbEntities.TipoTemporada Where t.IdTipoTemporada = ped.IdTemporada Select t.Nombre).SingleOrDefault
                ped.NivelTxt = (From t In _dbEntities.TipoNivelPedido Where t.IdTipoNivelPedido = ped.IdNivel Select t.Nombre).SingleOrDefault
                ' A null Sync is returned as False, so clients always get a boolean.
                If ped.Sync Is Nothing Then
                    ped.Sync = False
                End If
            Next

            Return Request.CreateResponse(HttpStatusCode.OK, pedidos)

        End Function

#End Region

    End Class
End Namespace
