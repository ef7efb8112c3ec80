Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web
Imports System.Data.SqlClient
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    ''' <summary>
    ''' Serves Web API endpoints for cash-register openings: a filtered list over a date range, the
    ''' cashiers who have openings at given branches, saving one opening as an insert or update, and
    ''' deleting one. Each action validates the token against the caller's IP before doing anything
    ''' else, and returns 401 with an ErrorModel if the token is invalid. Both write actions then
    ''' add a Log row tied to the device UUID. The list queries are raw SQL whose IN filters are
    ''' built by AgregarParametro, which adds numbered parameters to a list and returns their
    ''' placeholder names. All actions share the one entity context held in _dbEntities.
    ''' </summary>
    Public Class CajaAperturaController
        Inherits ApiController

        ''' <summary>
        ''' guardar relies on this single context tracking the entity it loads or adds, so that its
        ''' later field assignments reach the database on SaveChanges.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities

        <HttpGet>
        <Route("cajaApertura/getAllCajaApertura/{fechaInicialTxt}/{fechaFinalTxt}/{cajero}/{idSucursal}/{idStatus}/{token}")>
        Public Function getAllCajaApertura(<FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> cajero As String, <FromUri> idSucursal As String, <FromUri> idStatus As String, <FromUri> token As String) As HttpResponseMessage
            ' This route text is used only in the error model when the token fails.
            Dim metodo As String = "cajaApertura/getAllCajaApertura/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & cajero & "/" & idSucursal & "/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress
            ' Only Valido is read from this result; the user and IP are fetched again later
            ' through separate calls.
            Dim tokenInfo = ValidateToken(token, True, ip)

            If Not tokenInfo.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

            ' The filtering and SQL live in getAllCajaApertura2, which does no token check of its
            ' own.
            Dim cajaApertura = getAllCajaApertura2(fechaInicialTxt, fechaFinalTxt, cajero, idSucursal, idStatus)
            Return Request.CreateResponse(HttpStatusCode.OK, cajaApertura)
        End Function

        ''' <summary>
        ''' Turns route text into SQL filters and returns openings with display fields filled in.
        ''' Dates are read by position, with characters 1 to 4 as the year, 5 and 6 as the month and
        ''' 7 and 8 as the day. Text shorter than eight characters makes Substring throw, and
        ''' non-digits make CInt throw.
        ''' </summary>
        Public Function getAllCajaApertura2(fechaInicialTxt As String, fechaFinalTxt As String, cajero As String, idSucursal As String, idStatus As String) As List(Of CajaAperturaModel)
            Dim fechaInicial As DateTime
            Dim fechaFinal As DateTime
            Dim querySelect As String
            Dim listaCajeros As String = ""
            Dim listaSucursal As String = ""
            Dim listParameters As New List(Of SqlParameter)

            Dim listSucursales As New List(Of String)

            ' In VB a Nothing string compares equal to "", so a missing value also takes the
            ' default.
            If fechaInicialTxt = "-" Or fechaInicialTxt = "" Then
                ' The default start is midnight seven days before today.
                fechaInicial = DateTime.Today.AddDays(-7)
            Else
                fechaInicial = New DateTime(CInt(fechaInicialTxt.Substring(0, 4)), CInt(fechaInicialTxt.Substring(4, 2)), CInt(fechaInicialTxt.Substring(6, 2)), 0, 0, 0)
            End If

            If fechaFinalTxt = "-" Or fechaFinalTxt = "" Then
                ' Setting the end to 23:59 lets BETWEEN cover the final day up to that minute.
                fechaFinal = New DateTime(DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day, 23, 59, 0)
            Else
                fechaFinal = New DateTime(CInt(fechaFinalTxt.Substring(0, 4)), CInt(fechaFinalTxt.Substring(4, 2)), CInt(fechaFinalTxt.Substring(6, 2)), 23, 59, 0)
            End If

            ' Each branch becomes its own parameter. With three branches the list reads
            ' "@p0,@p1,@p2,", and the trailing comma is removed below.
            If idSucursal = "all" Or idSucursal = "-" Then
                ' Obtener todas las sucursales
                Dim listSucursalesTemp = _dbEntities.Sucursal.Select(Function(s) New SucursalModel With {.IdSucursal = s.IdSucursal, .Nombre = s.Nombre}).ToList

                For Each sucursal In listSucursalesTemp
                    listaSucursal &= AgregarParametro(listParameters, sucursal.IdSucursal) & ","
                    listSucursales.Add(sucursal.IdSucursal)
                Next

                If listaSucursal.ElementAt(listaSucursal.Length - 1) = "," Then listaSucursal = listaSucursal.Remove(listaSucursal.Length - 1)
            Else
                listaSucursal = AgregarParametro(listParameters, idSucursal)
                listSucursales.Add(idSucursal)
            End If

            ' Collects every user whose Sucursales contains one of the chosen branch ids. The
            ' HashSet gives each user a single parameter even when they belong to several
            ' branches. Numbering continues after the branch parameters, so with two branches the
            ' first cashier is @p2.
            If cajero = "all" Or cajero = "-" Then
                ' Obtener todos los usuarios que tengan acceso a las sucursales.
                Dim cajerosAgregados As New HashSet(Of String)
                For Each idSucursalUsuario In listSucursales
                    Dim query = _dbEntities.Usuario.Where(Function(u) u.Sucursales.Contains(idSucursalUsuario))
                    Dim usuarios = query.Select(Function(u) New CatalogoModel With {.Id = u.Usuario1}).ToList

                    For Each usuario In usuarios
                        If cajerosAgregados.Add(usuario.Id) Then listaCajeros &= AgregarParametro(listParameters, usuario.Id) & ","
                    Next
                Next

                ' With no matching users, the query uses IN (NULL), which is valid SQL and matches
                ' no rows.
                If listaCajeros = "" Then
                    listaCajeros = "NULL"
                ElseIf listaCajeros.ElementAt(listaCajeros.Length - 1) = "," Then
                    listaCajeros = listaCajeros.Remove(listaCajeros.Length - 1)
                End If
            Else
                listaCajeros = AgregarParametro(listParameters, cajero)
            End If

            ' The default statuses are written as literals, not parameters, so the parameter
            ' numbering is unchanged.
            If idStatus = "all" Or idStatus = "-" Then
                idStatus = "'PR', 'TER'"
            Else
                idStatus = AgregarParametro(listParameters, idStatus)
            End If

            ' Only the dates are formatted straight into the SQL text; every other filter value is
            ' a parameter. EF's SqlQuery maps columns to CajaAperturaModel by name, so each alias
            ' must match a property. Rows come newest first.
            querySelect = "	SELECT ca.IdCajaApertura, 
										ca.IdSucursal, s.Nombre as SucursalTxt,
										ca.IdSucursalCaja, c.Nombre as SucursalCajaTxt,
										ca.Fecha, ca.FechaCreacion,
										ca.IdTipoTurno, tt.Nombre as TurnoTxt, 
										ca.Cajero, u.Nombre as CajeroNombre, 
										ca.Monto, ca.IdStatus
									FROM CajaApertura ca 
										JOIN TipoTurno tt ON ca.IdTipoTurno = tt.IdTipoTurno 
										JOIN Usuario u ON ca.Cajero = u.Usuario
										JOIN Sucursal s ON ca.IdSucursal = s.IdSucursal
										JOIN SucursalCaja c ON ca.IdSucursalCaja = c.IdSucursalCaja
									WHERE ca.Fecha between '" & fechaInicial.ToString("yyyyMMdd HH:mm:ss") & "' and '" & fechaFinal.ToString("yyyyMMdd HH:mm:ss") & "' 
										AND ca.cajero in (" & listaCajeros & ") 
										AND ca.IdSucursal in (" & listaSucursal & ") 
										AND ca.IdStatus in (" & idStatus & ") 
									ORDER BY ca.FechaCreacion DESC"

            ' Every placeholder in the SQL was created by AgregarParametro on this same list, so
            ' names and values line up.
            Dim arrayCajaApertura = _dbEntities.Database.SqlQuery(Of CajaAperturaModel)(querySelect, listParameters.ToArray).ToList

            For Each apertura In arrayCajaApertura
                apertura.FechaTxt = FechaMayusculasMinusculas(apertura.FechaCreacion)
                ' "hh:mm tt" gives 12-hour time with the culture's AM/PM designator.
                apertura.HoraTxt = Convert.ToDateTime(apertura.FechaCreacion).ToString("hh:mm tt")

                ' The text uses the shift's id, not its name. For register "Caja 1" and shift 2 it
                ' reads "Caja 1. Turno: 2 (" followed by the date and time text and ")".
                apertura.CajaAperturaTxt = apertura.SucursalCajaTxt & ". Turno: " & apertura.IdTipoTurno & " (" & apertura.FechaTxt & " " & apertura.HoraTxt & ")"
            Next

            Return arrayCajaApertura
        End Function

        ''' <summary>
        ''' Returns distinct cashier and name pairs with at least one opening at the chosen
        ''' branches. Branch filtering works as in getAllCajaApertura2.
        ''' </summary>
        <HttpGet>
        <Route("cajaApertura/getAllCajeros/{idSucursal}/{token}")>
        Public Function getAllCajeros(<FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage
            Dim metodo As String = "cajaApertura/getAllCajeros/" & idSucursal & "/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress
            Dim tokenInfo = ValidateToken(token, True, ip)

            If Not tokenInfo.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

            Dim listaSucursal As String = ""
            Dim querySelect As String
            Dim listSucursales As New List(Of SucursalModel)
            Dim listParameters As New List(Of SqlParameter)

            If idSucursal = "all" Or idSucursal = "-" Then
                listSucursales = _dbEntities.Sucursal.Select(Function(s) New SucursalModel With {.IdSucursal = s.IdSucursal, .Nombre = s.Nombre}).ToList

                For Each sucursal In listSucursales
                    listaSucursal &= AgregarParametro(listParameters, sucursal.IdSucursal) & ","
                Next

                If listaSucursal.ElementAt(listaSucursal.Length - 1) = "," Then listaSucursal = listaSucursal.Remove(listaSucursal.Length - 1)
            Else
                listaSucursal = AgregarParametro(listParameters, idSucursal)
            End If

            ' DISTINCT collapses a cashier's many openings into one row.
            querySelect = "	SELECT	distinct ca.Cajero as Usuario, u.Nombre
									FROM	CajaApertura ca 
										JOIN Usuario u ON ca.Cajero = u.Usuario
									WHERE	ca.IdSucursal IN (" & listaSucursal & ")"

            Dim listCajeros = _dbEntities.Database.SqlQuery(Of UsuarioModel)(querySelect, listParameters.ToArray).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, listCajeros)
        End Function

        ''' <summary>
        ''' Upserts one opening by IdCajaApertura and returns its id. SingleOrDefault throws if more
        ''' than one row matches.
        ''' </summary>
        <HttpPost>
        <Route("cajaApertura/guardar/{UUID}/{token}")>
        Public Function guardar(<FromBody()> cajaApertura As CajaAperturaModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim metodo As String = "cajaApertura/saveCajaApertura/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress
            Dim tokenInfo = ValidateToken(token, True, ip)

            If Not tokenInfo.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))

            Dim dbCajaApertura = (From c In _dbEntities.CajaApertura
                                  Where (c.IdCajaApertura = cajaApertura.IdCajaApertura)
                                  Select c).SingleOrDefault

            If dbCajaApertura Is Nothing Then
                dbCajaApertura = New CajaApertura
                ' Fecha, which the list endpoint filters on, is set only when the opening is
                ' created; edits keep the original value.
                dbCajaApertura.Fecha = MexicoTime(Today)
                dbCajaApertura.FechaCreacion = MexicoTime(Now)
                ' This call passes False and an empty IP, and only the user is read from the
                ' result.
                dbCajaApertura.UsuarioCreacion = ValidateToken(token, False, "").Usuario
                ' New openings start in status PR, which the list's default status filter
                ' includes. Edits do not change the status.
                dbCajaApertura.IdStatus = "PR"
                _dbEntities.CajaApertura.Add(dbCajaApertura)
            Else
                dbCajaApertura.FechaEdicion = MexicoTime(Now)
                dbCajaApertura.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            End If

            ' These fields are copied from the request whether the row is new or existing.
            dbCajaApertura.IdCajaApertura = cajaApertura.IdCajaApertura
            dbCajaApertura.IdTipoTurno = cajaApertura.IdTipoTurno
            dbCajaApertura.Cajero = cajaApertura.Cajero
            dbCajaApertura.Monto = cajaApertura.Monto
            dbCajaApertura.IdSucursal = cajaApertura.IdSucursal
            dbCajaApertura.IdSucursalCaja = cajaApertura.IdSucursalCaja

            ' The opening is saved before the log is built, so Item1 holds the id as it stands
            ' after this save.
            _dbEntities.SaveChanges()

            Dim objLog As New Log
            objLog.Equipo = UUID
            objLog.IP = ValidateToken(token, False, "").IP
            objLog.Fecha = MexicoTime(Now)
            objLog.Usuario = ValidateToken(token, False, "").Usuario
            objLog.TipoItem1 = "Apertura"
            objLog.Item1 = CStr(dbCajaApertura.IdCajaApertura)
            objLog.TipoItem2 = "Sucursal"
            ' The branch name comes from the request body, not from the database.
            objLog.Item2 = cajaApertura.IdSucursal & " - " & cajaApertura.SucursalTxt
            objLog.TipoItem3 = "Caja"
            objLog.Item3 = CStr(dbCajaApertura.IdSucursalCaja)
            objLog.Detalle = "SE GUARDO LA APERTURA DE CAJA"

            _dbEntities.Log.Add(objLog)
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(HttpStatusCode.OK, dbCajaApertura.IdCajaApertura)
        End Function

        <HttpPost>
        <Route("cajaApertura/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody> cajaApertura As CajaAperturaModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            Dim metodo As String = "cajaApertura/eliminar/" & UUID & "/" & token
            Dim ip = HttpContext.Current.Request.UserHostAddress
            Dim tokenInfo = ValidateToken(token, True, ip)

            If Not tokenInfo.Valido Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, metodo, "El token es inválido"))
            ' Invalid model binding is answered with 405 rather than 400.
            If Not ModelState.IsValid Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, metodo, "El modelo envíado al WebAPI es inválido"))

            Dim query As String
            Dim listParameters As List(Of SqlParameter)

            query = "DELETE FROM cajaApertura WHERE IdCajaApertura = @IdCajaApertura"
            listParameters = New List(Of SqlParameter)
            listParameters.Add(New SqlParameter("@IdCajaApertura", cajaApertura.IdCajaApertura))

            ' ExecuteSqlCommand runs immediately, outside SaveChanges. The row count it returns is
            ' not used, so the log and the True response follow even when no row matched.
            _dbEntities.Database.ExecuteSqlCommand(query, listParameters.ToArray)

            Dim objLog As New Log
            objLog.Equipo = UUID
            objLog.IP = ValidateToken(token, False, "").IP
            objLog.Fecha = MexicoTime(Now)
            objLog.Usuario = ValidateToken(token, False, "").Usuario
            objLog.TipoItem1 = "Apertura"
            objLog.Item1 = CStr(cajaApertura.IdCajaApertura)
            objLog.TipoItem2 = "Sucursal"
            objLog.Item2 = cajaApertura.IdSucursal & " - " & cajaApertura.SucursalTxt
            objLog.TipoItem3 = "Fecha"
            ' The logged date text is whatever the client sent in FechaTxt.
            objLog.Item3 = cajaApertura.FechaTxt
            objLog.Detalle = "SE ELIMINO LA APERTURA DE CAJA"

            _dbEntities.Log.Add(objLog)
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

        Private Shared Function AgregarParametro(listParameters As List(Of SqlParameter), valor As String) As String
            Dim nombre As String = "@p" & listParameters.Count
            listParameters.Add(New SqlParameter(nombre, If(CObj(valor), DBNull.Value)))
            Return nombre
        End Function
    End Class
End Namespace
