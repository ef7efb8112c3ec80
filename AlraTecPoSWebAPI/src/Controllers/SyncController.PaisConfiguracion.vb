' Serves two GET sync endpoints of the SyncController API, which client branches call to download
' reference data. Each endpoint first checks the token together with the caller's IP address and
' answers 401 with an error body if the check fails. getAllCatalogosPais returns every row of the
' colony, postal code, municipality, state and country tables. getAllConfiguracion returns only
' the configuration rows created or edited since the given date, along with their types. It then
' records, in the shared _dbEntities context, when that branch last fetched configuration.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SyncController
        Inherits ApiController

        <HttpGet()>
        <Route("sync/getAllCatalogosPais/{fechaTxt}/{token}")>
        Function getAllCatalogosPais(<FromUri()> fechaTxt As String, <FromUri()> token As String) As HttpResponseMessage
            ' Identifies the route in the error body; it is built before validation so the 401
            ' response can report which call was rejected.
            Dim actionName As String = "sync/getAllCatalogosPais/" & fechaTxt & "/" & token
            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            ' The second argument and the caller's IP are passed straight to ValidateToken, so
            ' whether a token is accepted can depend on the address the request comes from.
            If Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, actionName, "El token es inválido"))
            End If

            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value

            Dim ret As New AllCatalogosPaisSyncModel
            ' Each catalog reuses CatalogoPaisSyncModel and fills only the fields that table has,
            ' so the client must read each list by its own subset of fields.
            ret.AllColonia = (From c In _dbEntities.Colonia Select New CatalogoPaisSyncModel With
                {
                .IdColonia = c.IdColonia,
                .CodigoPostal = c.CodigoPostal,
                .Nombre = c.Nombre
                }).ToList

            ret.AllCodigoPostal = (From c In _dbEntities.CodigoPostal Select New CatalogoPaisSyncModel With
                {
                .CodigoPostal = c.CodigoPostal1,
                .IdMunicipio = c.IdMunicipio,
                .IdEstado = c.IdEstado
                }).ToList

            ret.AllMunicipio = (From c In _dbEntities.Municipio Select New CatalogoPaisSyncModel With
                {
                .IdMunicipio = c.IdMunicipio,
                .Nombre = c.Nombre,
                .IdEstado = c.IdEstado,
                .IdPais = c.IdPais
                }).ToList

            ret.AllEstado = (From c In _dbEntities.Estado Select New CatalogoPaisSyncModel With
                {
                .IdEstado = c.IdEstado,
                .Nombre = c.Nombre,
                .IdPais = c.IdPais,
                .Clave = c.Clave
                }).ToList

            ret.AllPais = (From c In _dbEntities.Pais Select New CatalogoPaisSyncModel With
                {
                .IdPais = c.IdPais,
                .Nombre = c.Nombre,
                .IdStatus = c.IdStatus
                }).ToList

            Return Request.CreateResponse(Of AllCatalogosPaisSyncModel)(
                HttpStatusCode.OK,
                ret)

        End Function

        <HttpGet()>
        <Route("sync/getAllConfiguracion/{idSucursal}/{fechaTxt}/{token}")>
        Function getAllConfiguracion(<FromUri()> idSucursal As String, <FromUri()> fechaTxt As String, <FromUri()> token As String) As HttpResponseMessage
            Dim actionName As String = "sync/getAllConfiguracion/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim ipAddress = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not GlobalFunctions.ValidateToken(token, True, ipAddress).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, actionName, "El token es inválido"))
            End If

            Dim fecha As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value

            Dim ret As New AllConfiguracionSyncModel
            ' Selects a row if either date is on or after fecha. For example, with fecha set to
            ' March 1, a row created in January and edited on March 5 is included, while a row
            ' created and last edited in February is not.
            ret.AllConfiguracion = (From c In _dbEntities.Configuracion Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha Select New ConfiguracionSyncModel With
                {
                .IdConfiguracion = c.IdConfiguracion,
                .IdTipoConfiguracion = c.IdTipoConfiguracion,
                .Nombre = c.Nombre,
                .Valor = c.Valor,
                .Orden = c.Orden,
                .Almacen = c.Almacen,
                .PoS = c.PoS,
                .Produccion = c.Produccion,
                .Global = c.Global,
                .Sucursales = c.Sucursales,
                .ValoresPermitidosGlobales = c.ValoresPermitidosGlobales,
                .ValoresPermitidosLocales = c.ValoresPermitidosLocales,
                .UsuarioCreacion = c.UsuarioCreacion,
                .FechaCreacion = c.FechaCreacion,
                .UsuarioEdicion = c.UsuarioEdicion,
                .FechaEdicion = c.FechaEdicion
            }).ToList

            ' This list can contain repeated ids. That does no harm, because it is used only as a
            ' membership test, and an empty result leads to no types being sent.
            Dim tiposConfiguracion = (From c In ret.AllConfiguracion Select c.IdTipoConfiguracion).ToList
            ' Sends only the configuration types referenced by the changed configurations, not the
            ' whole type table.
            ret.AllTipoConfiguracion = (From c In _dbEntities.TipoConfiguracion Where tiposConfiguracion.Contains(c.IdTipoConfiguracion) Select New TipoConfiguracionSyncModel With {
                                                                                                                                        .IdTipoConfiguracion = c.IdTipoConfiguracion,
                                                                                                                                        .Nombre = c.Nombre
                                                                                                                                        }).ToList()

            ' Only one LogSync row is kept per branch for the "GetConfiguracion" item. It is
            ' created on the branch's first call and reused on later calls.
            Dim log = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "GetConfiguracion" Select l).FirstOrDefault

            If log Is Nothing Then
                log = New LogSync
                _dbEntities.LogSync.Add(log)
            End If

            log.IdSucursal = idSucursal
            ' Overwrites the previous timestamp, so the row holds only the most recent fetch,
            ' stored in Mexico time.
            log.Fecha = GlobalFunctions.MexicoTime(Now)
            log.Item = "GetConfiguracion"
            ' This saves only the log row. It runs after both queries, so a failure while building
            ' the response leaves the log untouched.
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(Of AllConfiguracionSyncModel)(
                HttpStatusCode.OK,
                ret)

        End Function

    End Class
End Namespace
