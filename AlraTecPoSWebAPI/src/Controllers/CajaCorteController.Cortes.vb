' Web API endpoints for till cut-offs by branch. getAllCajas lists the tills of one branch or of
' every branch. guardar creates or updates a cut-off from an opening session (CajaApertura),
' attaches that session's sales to it, closes the session as 'TER' and prints a ticket. cancelar
' undoes this: it marks the cut-off 'CAN', detaches the sales, returns the session to 'PR' and
' writes a log entry. Each endpoint first validates the token against the caller's IP and answers
' 401 on failure. All work goes through the class's _dbEntities context, with raw SQL updates run
' after the EF save.
Imports AlraTec.PoS.ClassLibrary
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web

Namespace Controllers
Partial Public Class CajaCorteController
    Inherits System.Web.Http.ApiController

    <HttpGet()>
    <Route("cajaCorte/getAllCajas/{idSucursal}/{token}")>
    Public Function getAllCajas(<FromUri()> ByVal idSucursal As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        ' APIName is used only to label the error payload when the token is rejected.
        Dim APIName As String = "cajaCorte/getAllCajas/" & idSucursal & "/" & token
        Dim userHostIP = HttpContext.Current.Request.UserHostAddress
        ' Only this call passes True and the caller's IP; its Valido decides whether anything
        ' runs. Later calls with False are used only to read Usuario or IP from the result.
        Dim validaToken = GlobalFunctions.ValidateToken(token, True, userHostIP)
        If Not validaToken.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, APIName, "El token es inválido"))
        Else
            Dim sucursalesID As New List(Of String)
            ' Both "all" and "-" select every branch. Any other value is taken as one branch id
            ' without a lookup, so an unknown id gives an empty list rather than an error.
            If idSucursal = "all" Or idSucursal = "-" Then
                ' Only IdSucursal from this projection is used below.
                Dim allSucursales = (From s As Sucursal In _dbEntities.Sucursal
                                    Select New WebAPI.Models.SucursalModel With {
                                        .IdSucursal = s.IdSucursal,
                                        .Nombre = s.Nombre}).ToList
                For Each elem In allSucursales
                    sucursalesID.Add(elem.IdSucursal)
                Next
            Else
                sucursalesID.Add(idSucursal)
            End If
            ' The projection fills only IdSucursalCaja and Nombre. Other properties of the
            ' returned cajas keep their defaults; it runs in memory, as EF builds no entity in a query.
            Dim listaCajas = _dbEntities.SucursalCaja.Where(Function(c) sucursalesID.Contains(c.IdSucursal)).AsEnumerable().Select(Function(c) New SucursalCaja With {
                                                                 .IdSucursalCaja = c.IdSucursalCaja,
                                                                 .Nombre = c.Nombre}).ToList
            Return Request.CreateResponse(HttpStatusCode.OK, listaCajas)

        End If
    End Function
    <HttpPost()>
    <Route("cajaCorte/guardar/{token}")>
    Public Function guardar(<FromBody()> ByVal cajaCorte As WebAPI.Models.CajaCorteModel, <FromUri()> ByVal token As String) As HttpResponseMessage
        Dim APIName As String = "cajaCorte/guardar/" & token
        Dim userHostIP = HttpContext.Current.Request.UserHostAddress
        Dim validaToken = GlobalFunctions.ValidateToken(token, True, userHostIP)

        If Not validaToken.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, APIName, "El token es inválido"))
        Else

            ' Single throws when no session, or more than one, has the posted id. Nothing has been
            ' written yet, and the exception is not caught here.
            Dim cajaAperturaActual = (From ca In _dbEntities.CajaApertura
                                    Where ca.IdCajaApertura = cajaCorte.IdCajaApertura
                                    Select ca).Single()
            Dim printer As New PrinterController
            ' A cut-off is edited when a row with the posted IdCajaCorte exists. Otherwise a new
            ' one is inserted with creation fields and status "A".
            Dim corte = _dbEntities.CajaCorte.Where(Function(c) c.IdCajaCorte = cajaCorte.IdCajaCorte).SingleOrDefault
            If corte Is Nothing Then
                corte = New CajaCorte
                corte.FechaCreacion = GlobalFunctions.MexicoTime(Now)
                corte.UsuarioCreacion = GlobalFunctions.ValidateToken(token, False, "").Usuario
                corte.IdStatus = "A"

                _dbEntities.CajaCorte.Add(corte)
            Else
                corte.FechaEdicion = GlobalFunctions.MexicoTime(Now)
                corte.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            End If
            ' Branch, shift, till and cashier are copied from the opening session, not from the
            ' request body, so the cut-off always matches its session.
            corte.IdCajaApertura = cajaCorte.IdCajaApertura
            ' Fecha is based on Today, so it holds the date with no time of day.
            corte.Fecha = GlobalFunctions.MexicoTime(Today)
            corte.IdSucursal = cajaAperturaActual.IdSucursal
            corte.IdTipoTurno = cajaAperturaActual.IdTipoTurno
            corte.IdSucursalCaja = cajaAperturaActual.IdSucursalCaja
            corte.Cajero = cajaAperturaActual.Cajero

            With corte
                .SaldoInicial = cajaCorte.SaldoInicial
                ' The model's Venta maps to the entity's Venta1.
                .Venta1 = cajaCorte.Venta
                .SaldoFinal = cajaCorte.SaldoFinal
            End With

            ' The save must come before the SQL below. It commits the cut-off, and for an insert
            ' it lets a store-generated IdCajaCorte be read into the UPDATE.
            _dbEntities.SaveChanges()

            ' Every sale of the session gets this cut-off's id and has SYNC cleared. These updates
            ' bypass EF change tracking.
            Dim sqlCmd = "UPDATE venta 
											SET IdCajaCorte = " & corte.IdCajaCorte & ",
												SYNC = null
											WHERE IdCajaApertura = " & corte.IdCajaApertura
            _dbEntities.Database.ExecuteSqlCommand(sqlCmd)

            ' The session is marked 'TER' once its sales belong to the cut-off.
            Dim sqlCmd2 = " UPDATE cajaApertura 
												SET IdStatus = 'TER',
													SYNC = null
												WHERE IdCajaApertura = " & corte.IdCajaApertura
            _dbEntities.Database.ExecuteSqlCommand(sqlCmd2)
            ' The cut-off and the SQL updates are already committed. A printing failure is only
            ' recorded through ErrorController.save2, and the endpoint still returns 200.
            Try

                printer.ImprimirTicketCorte(corte.IdCajaCorte)
            Catch ex As Exception
                Dim errorCtrl As New ErrorController
                Dim ErrorInsert As New [Error]
                ErrorInsert.Fecha = GlobalFunctions.MexicoTime(Now)
                ErrorInsert.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                ErrorInsert.IdSucursal = cajaAperturaActual.IdSucursal
                ErrorInsert.URL = "cajaCorte/guardar/"
                ErrorInsert.Mensaje = ex.Message
                ErrorInsert.WebAPIServerVersion = "v1.1.6." & GlobalFunctions.VersionAssembly()
                ' The database version comes from the first Version row, or is Nothing if the
                ' table is empty.
                ErrorInsert.DBServerVersion = (From p In _dbEntities.Version
                                               Select p.VersionDB).FirstOrDefault()
                ErrorInsert.DeviceIPAddressPublic = (New SoporteController).GetClientIp()
                ' This route has no device data, so the device fields are filled with "-".
                ErrorInsert.AppVersion = "-"
                ErrorInsert.DeviceUUID = "-"
                ErrorInsert.DeviceOSVersion = "-"
                ErrorInsert.DevicePlatform = "-"
                ErrorInsert.DeviceScreenResolution = "-"
                errorCtrl.save2(ErrorInsert)
            End Try
            Return Request.CreateResponse(HttpStatusCode.OK, cajaCorte.IdCajaCorte)
        End If
    End Function


    <HttpPost()>
    <Route("cajaCorte/cancelar/{UUID}/{token}")>
    Public Function cancelar(<FromBody()> ByVal cajaCorte As WebAPI.Models.CajaCorteModel, <FromUri()> ByVal UUID As String, <FromUri()> ByVal token As String) As HttpResponseMessage
        Dim APIName As String = "cajaCorte/cancelar/" & UUID & "/" & token
        Dim userHostIP = HttpContext.Current.Request.UserHostAddress
        Dim validaToken = GlobalFunctions.ValidateToken(token, True, userHostIP)

        If Not validaToken.Valido Then
            Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, APIName, "El token es inválido"))
        Else
            ' The body is validated only on this route, and an invalid model is answered with 405.
            If Not ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, APIName, "El modelo envíado al WebAPI es inválido"))
            Else

                Try

                    ' Single throws when the id is missing. The Catch below turns that into a 200
                    ' response with Ok = False.
                    Dim corteActual = (From c In _dbEntities.CajaCorte
                                    Where c.IdCajaCorte = cajaCorte.IdCajaCorte
                                    Select c).Single()

                    corteActual.IdStatus = "CAN"
                    ' The cut-off gets Sync = False, while the raw updates below set sync to NULL
                    ' on the sales and the session.
                    corteActual.Sync = False

                    _dbEntities.SaveChanges()

                    ' Sales are found by the posted IdCajaCorte and detached from the cut-off.
                    Dim sqlCmd = "UPDATE venta 
									SET idCajaCorte = NULL, sync = NULL
									WHERE idCajaCorte = " & cajaCorte.IdCajaCorte
                    _dbEntities.Database.ExecuteSqlCommand(sqlCmd)

                    ' The session reopened as 'PR' is identified by the request body's
                    ' IdCajaApertura, not by the cut-off's stored one.
                    Dim sqlCmd2 = "UPDATE CajaApertura 
									SET idStatus = 'PR', sync = NULL
									WHERE idCajaApertura = " & cajaCorte.IdCajaApertura
                    _dbEntities.Database.ExecuteSqlCommand(sqlCmd2)

                    ' The log records the route's UUID as the device, the cut-off id as Item1 and
                    ' its formatted date as Item2.
                    Dim logItem = New Log
                    logItem.Equipo = UUID
                    logItem.IP = GlobalFunctions.ValidateToken(token, False, "").IP
                    logItem.Fecha = GlobalFunctions.MexicoTime(Now)
                    logItem.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
                    logItem.TipoItem1 = "Cierre"
                    logItem.Item1 = corteActual.IdCajaCorte
                    logItem.TipoItem2 = "Fecha"
                    logItem.Item2 = GlobalFunctions.FechaMayusculasMinusculas(corteActual.Fecha)
                    logItem.Detalle = "SE CANCELO UNA CORTE DE CAJA"
                    _dbEntities.Log.Add(logItem)
                    ' The status change was already saved above, so a failure from here on reports
                    ' Ok = False although the cancellation stays applied.
                    _dbEntities.SaveChanges()

                    ' The response body is the reloaded cut-off, flagged as successful.
                    Dim Corte = getCorteByIdCajaCorte(corteActual.IdCajaCorte)
                    Corte.Ok = True
                    Corte.Msg = "OK"
                    Return Request.CreateResponse(HttpStatusCode.OK, Corte)

                Catch ex As Exception
                    ' Failures still return HTTP 200, so callers must check Ok and Msg rather than
                    ' the status code.
                    Dim res = New Models.CajaCorteModel
                    res.Ok = False
                    res.Msg = ex.Message
                    Return Request.CreateResponse(HttpStatusCode.OK, res)
                End Try

            End If
        End If
    End Function


End Class
End Namespace
