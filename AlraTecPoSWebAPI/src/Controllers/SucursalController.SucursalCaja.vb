' Two POST endpoints save or delete a branch cash register (caja) and write audit Log rows. Each
' one checks the token against the caller's IP, then checks ModelState, and rejects the request
' with an ErrorModel if either fails. Saving seeds the branch's default product rows the first
' time, inserts or updates the register, updates the "Sucursales" Sync timestamp, logs the change,
' and returns the register reloaded through getSucursalCaja. Deleting runs a raw SQL DELETE, logs
' it and returns True. SaveChanges runs after each step, so if a later step throws, the earlier
' steps stay saved.
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Description
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml ' Para libería ePPlus
Imports Newtonsoft.Json
Imports SKIA.FuncionesComunes

Namespace Controllers
    Partial Public Class SucursalController
        Inherits System.Web.Http.ApiController


        ' ******************************************************************************
        ' Guarda y regresa los datos de la caja configurada para la sucursal
        ' ******************************************************************************
        <Route("sucursal/guardarSucursalCaja/{UUID}/{token}")>
        <HttpPost>
        Public Function guardarSucursalCaja(<FromBody()> caja As SucursalCajaModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            ' Used only to build the error payloads below.
            Dim requestUrl = $"sucursal/guardarSucursalCaja/{UUID}/{token}"
            Dim ip = HttpContext.Current.Request.UserHostAddress

            ' Only this call passes True and the caller's IP; the later ValidateToken calls pass
            ' False and an empty IP, and only read Usuario and IP from the result.
            If ValidateToken(token, True, ip).Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, requestUrl, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                ' An invalid model is answered with 405 (MethodNotAllowed), not 400.
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, requestUrl, "El modelo envíado al WebAPI es inválido"))
            End If

            ' Single throws unless exactly one branch has this id, so an unknown IdSucursal fails
            ' with an exception instead of an ErrorModel.
            Dim suc = (From s In _dbEntities.Sucursal Where s.IdSucursal = caja.IdSucursal Select s).Single

            ' Seeding runs only when the branch has neither registers nor product rows. For
            ' example, a branch with 0 cajas and 0 products gets seeded, but a branch with 0 cajas
            ' and 5 products is skipped.
            If (From item In _dbEntities.SucursalCaja
                Where item.IdSucursal = caja.IdSucursal
                Select item).Count = 0 Then
                Dim prd = (From itemProducto In _dbEntities.SucursalProducto
                           Where itemProducto.IdSucursal = caja.IdSucursal
                           Select itemProducto).Count

                If prd = 0 Then
                    ' Inserts one row for each active product with Sucursal = 1 that also joins to
                    ' a categoria row, with stock levels 3/2/1. Fecha is today's date on the web
                    ' server, while FechaCreacion comes from the database's GETDATE().
                    Dim query = $"INSERT INTO sucursalProducto 
                                            (Fecha, IdSucursal, IdStatus, 
                                            IdProducto, CodigoProducto, 
                                            Maximo, Medio, Minimo, 
                                            FechaCreacion, UsuarioCreacion)
                                        SELECT convert(date, '{DateTime.Now.ToString("yyyy-MM-dd")}'), @IdSucursal, 'A',
                                            p.idProducto, p.codigoProducto, 
                                            3, 2, 1, GETDATE(), @UsuarioCreacion
                                        FROM producto p
	                                        JOIN categoria c ON p.IdCategoria = c.IdCategoria
                                        WHERE p.IdStatus = 'A' AND p.Sucursal = 1"
                    Dim paramsProducto = New List(Of SqlClient.SqlParameter)()
                    ' A null IdSucursal or Usuario falls back to an empty string, because a
                    ' SqlParameter with a null value is not sent.
                    paramsProducto.Add(New SqlClient.SqlParameter("@IdSucursal", If(caja.IdSucursal, "")))
                    paramsProducto.Add(New SqlClient.SqlParameter("@UsuarioCreacion", If(ValidateToken(token, False, "").Usuario, "")))
                    _dbEntities.Database.ExecuteSqlCommand(query, paramsProducto.ToArray)

                    ' This log entry records the seeding and is saved on its own, before the
                    ' register is written.
                    Dim log = New Log
                    log.Equipo = UUID
                    log.IP = ValidateToken(token, False, "").IP
                    log.Fecha = MexicoTime(Now)
                    log.Usuario = ValidateToken(token, False, "").Usuario
                    log.TipoItem1 = "Sucursal"
                    log.Item1 = $"{suc.IdSucursal} - {suc.Nombre}"
                    log.Detalle = $"SE AGREGARON LOS PRODUCTOS DEFAULT A LA SUCURSAL"
                    _dbEntities.Log.Add(log)
                    _dbEntities.SaveChanges()
                End If
            End If

            ' An IdSucursalCaja that matches no row, such as the id of a register not yet created,
            ' takes the insert path below.
            Dim cajaBD = (From c In _dbEntities.SucursalCaja
                          Where c.IdSucursalCaja = caja.IdSucursalCaja
                          Select c).SingleOrDefault

            If cajaBD Is Nothing Then
                cajaBD = New SucursalCaja
                ' The entity is added to the context before its fields are set; the values
                ' assigned afterwards are still written when SaveChanges runs.
                _dbEntities.SucursalCaja.Add(cajaBD)

                ' This default is overwritten a few lines later by caja.IdStatus on both the
                ' insert and update paths.
                cajaBD.IdStatus = "A"
                cajaBD.FechaCreacion = MexicoTime(Now)
                cajaBD.UsuarioCreacion = ValidateToken(token, False, "").Usuario

            Else
                cajaBD.FechaEdicion = MexicoTime(Now)
                cajaBD.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            End If
            cajaBD.IdSucursal = caja.IdSucursal
            cajaBD.Nombre = caja.Nombre
            cajaBD.IdStatus = caja.IdStatus
            ' The log entry and the reload below read cajaBD.IdSucursalCaja after this save, so a
            ' new register needs the key written back on save.
            _dbEntities.SaveChanges()

            ' Single requires the Sync row "Sucursales" to exist. Its FechaEdicion is moved
            ' forward on every save, and the editor is always recorded as "admin", whatever user
            ' the token holds.
            Dim sync = (From a In _dbEntities.Sync
                        Where a.IdSync = "Sucursales"
                        Select a).Single
            sync.FechaEdicion = MexicoTime(Now)
            sync.UsuarioEdicion = "admin"
            _dbEntities.SaveChanges()

            Dim log2 = New Log
            log2.Equipo = UUID
            log2.IP = ValidateToken(token, False, "").IP
            log2.Fecha = MexicoTime(Now)
            log2.Usuario = ValidateToken(token, False, "").Usuario
            log2.TipoItem2 = "Caja"
            log2.Item2 = $"{cajaBD.IdSucursalCaja} - {cajaBD.Nombre}"
            log2.TipoItem1 = "Sucursal"
            log2.Item1 = $"{suc.IdSucursal} - {suc.Nombre}"
            log2.Detalle = $"SE GUARDO LA CAJA DE LA SUCURSAL"
            _dbEntities.Log.Add(log2)
            _dbEntities.SaveChanges()

            ' Reloaded so the response carries the branch and status names, which come from
            ' navigation properties.
            Dim cajaModel = getSucursalCaja(cajaBD.IdSucursalCaja)

            Return Request.CreateResponse(Of SucursalCajaModel)(HttpStatusCode.OK, cajaModel)
        End Function

        ''' <summary>
        ''' Projects one register into the response model, filling SucursalTxt and StatusTxt from
        ''' the related Sucursal and Status rows; Single throws unless exactly one row matches the
        ''' id.
        ''' </summary>
        Private Function getSucursalCaja(idSucursalCaja As Integer) As SucursalCajaModel
            Dim cajaModel = (From c In _dbEntities.SucursalCaja
                             Where c.IdSucursalCaja = idSucursalCaja
                             Order By c.Nombre
                             Select New SucursalCajaModel With
                                    {
                                        .IdSucursalCaja = c.IdSucursalCaja,
                                        .IdSucursal = c.IdSucursal,
                                        .SucursalTxt = c.Sucursal.Nombre,
                                        .Nombre = c.Nombre,
                                        .IdStatus = c.IdStatus,
                                        .StatusTxt = c.Status.Nombre
                                    }).Single

            If cajaModel Is Nothing Then
                cajaModel = New SucursalCajaModel
                cajaModel.Ok = False
                cajaModel.Msg = "No existe caja con ese idSucursalCaja"
            Else
                ' Ok tells the client the lookup found the register.
                cajaModel.Ok = True
            End If

            Return cajaModel
        End Function

        ' ******************************************************************************
        ' Guarda y elimina los datos de la caja configurada para la sucursal
        ' ******************************************************************************
        <Route("sucursal/eliminarSucursalCaja/{UUID}/{token}")>
        <HttpPost>
        Public Function eliminarSucursalCaja(<FromBody()> caja As SucursalCajaModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            Dim requestUrl = $"sucursal/eliminarSucursalCaja/{UUID}/{token}"
            Dim ip = HttpContext.Current.Request.UserHostAddress

            If ValidateToken(token, True, ip).Valido = False Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, requestUrl, "El token es inválido"))
            End If

            If Not ModelState.IsValid Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, requestUrl, "El modelo envíado al WebAPI es inválido"))
            End If

            ' The row is deleted by id only; an id that matches nothing deletes zero rows and the
            ' method still answers True.
            Dim sql = $"DELETE FROM sucursalCaja WHERE IdSucursalCaja = @IdSucursalCaja"

            Dim params = New List(Of SqlClient.SqlParameter)()
            params.Add(New SqlClient.SqlParameter("@IdSucursalCaja", caja.IdSucursalCaja))
            _dbEntities.Database.ExecuteSqlCommand(sql, params.ToArray)

            ' The row is already gone, so IdSucursal and SucursalTxt in the log come from the
            ' request body as the client sent them, not from the database.
            Dim log2 = New Log
            log2.Equipo = UUID
            log2.IP = ValidateToken(token, False, "").IP
            log2.Fecha = MexicoTime(Now)
            log2.Usuario = ValidateToken(token, False, "").Usuario
            log2.TipoItem1 = "Caja"
            log2.Item1 = $"{caja.IdSucursalCaja}"
            log2.TipoItem2 = "Sucursal"
            log2.Item2 = $"{caja.IdSucursal} - {caja.SucursalTxt}"
            log2.Detalle = $"SE ELIMINO LA CAJA DE LA SUCURSAL"
            _dbEntities.Log.Add(log2)
            _dbEntities.SaveChanges()

            ' True is returned whatever the number of rows the DELETE affected.
            Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
        End Function
    End Class
End Namespace
