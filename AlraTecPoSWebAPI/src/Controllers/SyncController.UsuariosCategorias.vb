Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns every Usuario, Perfil and UsuarioPerfil row created or edited on or after the
        ''' date in fechaTxt, bundled in one AllUsuariosSyncModel, after the token is checked
        ''' against the caller's address. On success it also stamps the LogSync row for this branch
        ''' with item "GetUsuario". The sync time for each idSucursal is therefore kept in one row
        ''' that each call overwrites. A rejected token returns 401 with an error body and touches
        ''' neither the data nor the log.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllUsuarios/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllUsuarios(<FromUri()> idSucursal As String, <FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim msg As HttpResponseMessage
            ' The route text, token included, is rebuilt here only to label the error body when
            ' validation fails.
            Dim Metodo As String = "sync/getAllUsuarios/" & idSucursal & "/" & fechaTxt & "/" & token
            ' The caller's address goes to ValidateToken together with the token, so the same
            ' token can be judged by where the request comes from.
            Dim UserHost As String = System.Web.HttpContext.Current.Request.UserHostAddress

            Dim TokenValidation As TokenModel = GlobalFunctions.ValidateToken(token, True, UserHost)

            ' Only Valido is read from the validation result; no other field of it is used in this
            ' method.
            If TokenValidation.Valido = False Then
                msg = Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, Metodo, "El token es inválido"))
            Else
                ' The cutoff is taken with .Value of the parsed text, so everything below assumes
                ' fechaTxt parsed to a date. The same cutoff is used for all three tables.
                Dim dateParsed As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value

                Dim AllUsuariosSyncModel As New AllUsuariosSyncModel

                ' The two-argument If needs a nullable result, so an empty date makes its
                ' comparison Nothing, and If(..., False) turns a Nothing result into False. Cutoff
                ' 1 March: created 10 Feb and edited 5 March gives False Or True = True, kept.
                ' Created 10 Feb with no edit date gives False Or Nothing = Nothing, then False,
                ' dropped. Created 2 March with no edit date gives True Or Nothing = True, kept.
                AllUsuariosSyncModel.AllUsuarios = (From c In _dbEntities.Usuario
                                                    Where (If(c.FechaCreacion >= dateParsed Or
                                                        c.FechaEdicion >= dateParsed, False))
                                                    Select New UsuarioSyncModel With {
                                                    .IdUsuario = c.IdUsuario,
                                                    .Usuario1 = c.Usuario1,
                                                    .NumeroEmpleado = c.NumeroEmpleado,
                                                    .Nombre = c.Nombre,
                                                    .Email = c.Email,
                                                    .Telefono = c.Telefono,
                                                    .Solicitante = c.Solicitante,
                                                    .Password = c.Password,
                                                    .IdStatus = c.IdStatus,
                                                    .Sucursales = c.Sucursales,
                                                    .FechaCreacion = c.FechaCreacion,
                                                    .UsuarioCreacion = c.UsuarioCreacion,
                                                    .FechaEdicion = c.FechaEdicion,
                                                    .UsuarioEdicion = c.UsuarioEdicion}).ToList()

                ' Profiles use the same cutoff and null handling. Each PoS flag is copied one to
                ' one, so a new permission column on Perfil must be added here and to
                ' PerfilSyncModel as well, or it will not reach the branches.
                AllUsuariosSyncModel.AllPerfiles = (From c In _dbEntities.Perfil
                                                    Where (If(c.FechaCreacion >= dateParsed Or
                                                        c.FechaEdicion >= dateParsed, False))
                                                    Select New PerfilSyncModel With {
                                                    .IdPerfil = c.IdPerfil,
                                                    .Nombre = c.Nombre,
                                                    .Descripcion = c.Descripcion,
                                                    .Administrador = c.Administrador,
                                                    .PoSCaja = c.PoSCaja,
                                                    .PoSCierreCaja = c.PoSCierreCaja,
                                                    .PoSCierreCajaCancelacion = c.PoSCierreCajaCancelacion,
                                                    .PoSFacturacion = c.PoSFacturacion,
                                                    .PoSFacturacionGlobal = c.PoSFacturacionGlobal,
                                                    .PoSFacturacionEmpresarial = c.PoSFacturacionEmpresarial,
                                                    .PoSFacturacionPlataformas = c.PoSFacturacionPlataformas,
                                                    .PoSVentas = c.PoSVentas,
                                                    .PoSVentaEnLinea = c.PoSVentaEnLinea,
                                                    .PoSVentasCancelacion = c.PoSVentasCancelacion,
                                                    .PoSTraspasoRecepcion = c.PoSTraspasoRecepcion,
                                                    .PoSTraspasoSucursalNuevo = c.PoSTraspasoSucursalNuevo,
                                                    .PoSTraspasoSucursalAutorizacion = c.PoSTraspasoSucursalAutorizacion,
                                                    .PoSTraspasoConsulta = c.PoSTraspasoConsulta,
                                                    .PoSAlta = c.PoSAlta,
                                                    .PoSBaja = c.PoSBaja,
                                                    .PoSInventario = c.PoSInventario,
                                                    .PoSExistencias = c.PoSExistencias,
                                                    .PoSPromocionesConsulta = c.PoSPromocionesConsulta,
                                                    .PoSPromocionesEdicion = c.PoSPromocionesEdicion,
                                                    .PoSListaPreciosConsulta = c.PoSListaPreciosConsulta,
                                                    .PoSListaPreciosEdicion = c.PoSListaPreciosEdicion,
                                                    .PoSListaPreciosEdicionLista1 = c.PoSListaPreciosEdicionLista1,
                                                    .PoSPedidos = c.PoSPedidos,
                                                    .PoSPedidosEdicion = c.PoSPedidosEdicion,
                                                    .PoSPedidosAutorizacion = c.PoSPedidosAutorizacion,
                                                    .PoSPedidosSugerenciaStock = c.PoSPedidosSugerenciaStock,
                                                    .PoSParametrosGeneralesConsulta = c.PoSParametrosGeneralesConsulta,
                                                    .PoSParametrosGeneralesEdicion = c.PoSParametrosGeneralesEdicion,
                                                    .PoSSucursalesConsulta = c.PoSSucursalesConsulta,
                                                    .PoSSucursalesEdicion = c.PoSSucursalesEdicion,
                                                    .PoSProductosConsulta = c.PoSProductosConsulta,
                                                    .PoSProductosEdicion = c.PoSProductosEdicion,
                                                    .PoSUsuariosConsulta = c.PoSUsuariosConsulta,
                                                    .PoSUsuariosEdicion = c.PoSUsuariosEdicion,
                                                    .PoSReportesSucursales = c.PoSReportesSucursales,
                                                    .PoSSync = c.PoSSync,
                                                    .PoSSAPInvoiceReenviar = c.PoSSAPInvoiceReenviar,
                                                    .PoSSAPDeliveryNoteAbiertos = c.PoSSAPDeliveryNoteAbiertos,
                                                    .PoSSAPInvoiceAbiertos = c.PoSSAPInvoiceAbiertos,
                                                    .PoSPuntosPorProducto = c.PoSPuntosPorProducto,
                                                    .PoSPuntosPromocionesConsulta = c.PoSPuntosPromocionesConsulta,
                                                    .PoSPuntosPromocionesEdicion = c.PoSPuntosPromocionesEdicion,
                                                    .PoSUsuariosFidelidad = c.PoSUsuariosFidelidad,
                                                    .Configuracion = c.Configuracion,
                                                    .Usuarios = c.Usuarios,
                                                    .FechaCreacion = c.FechaCreacion,
                                                    .UsuarioCreacion = c.UsuarioCreacion,
                                                    .FechaEdicion = c.FechaEdicion,
                                                    .UsuarioEdicion = c.UsuarioEdicion}).ToList()

                ' Links are filtered by their own dates, not those of the user or profile. A link
                ' edited after the cutoff is sent even when neither side changed, and an old link
                ' is not sent just because its user changed.
                AllUsuariosSyncModel.AllUsuarioPerfil = (From c In _dbEntities.UsuarioPerfil
                                                         Where (If(c.FechaCreacion >= dateParsed Or
                                                        c.FechaEdicion >= dateParsed, False))
                                                         Select New UsuarioPerfilSyncModel With {
                                                         .IdUsuarioPerfil = c.IdUsuarioPerfil,
                                                         .IdUsuario = c.IdUsuario,
                                                         .IdPerfil = c.IdPerfil,
                                                         .FechaCreacion = c.FechaCreacion,
                                                         .UsuarioCreacion = c.UsuarioCreacion,
                                                         .FechaEdicion = c.FechaEdicion,
                                                         .UsuarioEdicion = c.UsuarioEdicion}).ToList()

                ' Looks up the sync log row keyed by branch and item. FirstOrDefault means that if
                ' several rows share the key, only the first is updated.
                Dim log = (From l In _dbEntities.LogSync
                           Where l.IdSucursal = idSucursal And
                                l.Item = "GetUsuario"
                           Select l).FirstOrDefault

                ' On the first sync for a branch a new row is created and added to the context, so
                ' SaveChanges inserts it instead of updating.
                If log Is Nothing Then
                    log = New LogSync
                    _dbEntities.LogSync.Add(log)
                End If

                ' The key fields are set again even on an existing row; for a new row these
                ' assignments are what fill it.
                log.IdSucursal = idSucursal
                ' The stamp is the server's current time passed through MexicoTime, not the cutoff
                ' the client sent.
                log.Fecha = GlobalFunctions.MexicoTime(Now)
                log.Item = "GetUsuario"

                ' Persists the log change. The three queries above only read, and ToList has
                ' already materialized their results.
                _dbEntities.SaveChanges()

                ' All three lists are serialized together. An empty list means nothing changed
                ' since the cutoff, not an error.
                msg = Request.CreateResponse(HttpStatusCode.OK, AllUsuariosSyncModel)
            End If

            Return msg
        End Function

        ''' <summary>
        ''' Returns the Categoria rows created or edited since fechaTxt. It uses the same token
        ''' check and date handling as getAllUsuarios, but takes no branch parameter and writes no
        ''' sync log.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllCategorias/{fechaTxt}/{token}")>
        Public Function getAllCategorias(<FromUri()> ByVal fechaTxt As String, <FromUri()> ByVal token As String) As HttpResponseMessage
            Dim msg As HttpResponseMessage
            Dim Metodo As String = "sync/getAllCategorias/" & fechaTxt & "/" & token
            Dim UserHost As String = System.Web.HttpContext.Current.Request.UserHostAddress

            Dim TokenValidation As TokenModel = GlobalFunctions.ValidateToken(token, True, UserHost)

            If TokenValidation.Valido = False Then
                msg = Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, Metodo, "El token es inválido"))
            Else
                ' As above, the cutoff comes from .Value of the parsed text, so the filter assumes
                ' fechaTxt is a valid date.
                Dim dateParsed As DateTime = GlobalFunctions.DateTimeFromWebApp(fechaTxt).Value
                ' A category created before the cutoff with an empty edit date is excluded,
                ' because the Nothing from the comparison becomes False. IVA, IEPS and Orden are
                ' copied as stored.
                Dim List = (From c In _dbEntities.Categoria
                            Where (If(c.FechaCreacion >= dateParsed Or
                                     c.FechaEdicion >= dateParsed, False))
                            Select New CategoriaSyncModel With {
                            .IdCategoria = c.IdCategoria,
                            .Nombre = c.Nombre,
                            .IEPS = c.IEPS,
                            .IVA = c.IVA,
                            .SucursalInventario = c.SucursalInventario,
                            .CompraVenta = c.CompraVenta,
                            .Orden = c.Orden,
                            .FechaCreacion = c.FechaCreacion,
                            .UsuarioCreacion = c.UsuarioCreacion,
                            .FechaEdicion = c.FechaEdicion,
                            .UsuarioEdicion = c.UsuarioEdicion}).ToList
                ' The list is returned bare rather than wrapped in a model, so the response body
                ' is a plain collection of CategoriaSyncModel.
                msg = Request.CreateResponse(HttpStatusCode.OK, List)
            End If

            Return msg
        End Function

    End Class
End Namespace
