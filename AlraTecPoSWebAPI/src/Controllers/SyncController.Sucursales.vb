Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models.GlobalFunctions
Imports System.Data.Entity.Core.Objects
Imports System.Net
Imports System.Net.Http

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

#Region "Sucursales"
        ''' <summary>
        ''' Returns branches created or edited on or after the given date, together with their order
        ''' schedules, product levels, registers and settings, plus the branch types, zones and
        ''' setting types those rows refer to. The token is checked before any query runs, and a log
        ''' row records the request only when some branch changed. The child tables are loaded for
        ''' every changed branch first and narrowed to the requesting branch only near the end.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllSucursales/{idSucursal}/{fechaTxt}/{token}")>
        Public Function getAllSucursales(<FromUri> ByVal idSucursal As String, <FromUri> ByVal fechaTxt As String, <FromUri> ByVal token As String) As HttpResponseMessage
            ' Built only to name the failing route inside the Unauthorized error body.
            Dim endpoint As String = "sync/getAllSucursales/" & idSucursal & "/" & fechaTxt & "/" & token
            Dim clientIPAddress As String = System.Web.HttpContext.Current.Request.UserHostAddress
            ' Passing True and the caller's address gives the token check the client IP; an
            ' invalid result ends the call with 401 and nothing is read from the database.
            Dim result As TokenModel = ValidateToken(token, True, clientIPAddress)
            If (Not result.Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(System.Net.HttpStatusCode.Unauthorized, endpoint, "El token es inválido"))
            End If
            ' The helper returns a value that may be empty, and .Value throws when it has none, so
            ' a date text it cannot convert ends in an exception rather than a full download.
            Dim fecha As Date = DateTimeFromWebApp(fechaTxt).Value


            ' Each list in this model is filled by one query below, numbered 1 to 8 in the order
            ' they run.
            Dim lsucursales As New AllSucursalSyncModel

            '<SUCURSAL>
            '1
            lsucursales.AllSucursal = (From c In _dbEntities.Sucursal
                      Where (c.FechaCreacion >= fecha) Or (c.FechaEdicion >= fecha)
                      Select New SucursalSyncModel With {
                          .IdSucursal = c.IdSucursal,
                          .Nombre = c.Nombre,
                          .IdConcesion = c.IdConcesion,
                          .IdAlmacen = c.IdAlmacen,
                          .IdStatus = c.IdStatus,
                          .IdTipoSucursal = c.IdTipoSucursal,
                          .IdRutaConfiguracion = c.IdRutaConfiguracion,
                          .Orden = c.Orden,
                          .OrdenRuta = c.OrdenRuta,
                          .OrdenWeb = c.OrdenWeb,
                          .PedidoColumnIndex = c.PedidoColumnIndex,
                          .TicketCodigo = c.TicketCodigo,
                          .Domicilio = c.Domicilio,
                          .Calle = c.Calle,
                          .NumeroExterior = c.NumeroExterior,
                          .NumeroInterior = c.NumeroInterior,
                          .IdColonia = c.IdColonia,
                          .CodigoPostal = c.CodigoPostal,
                          .IdMunicipio = c.IdMunicipio,
                          .IdEstado = c.IdEstado,
                          .IdPais = c.IdPais,
                          .Telefono1 = c.Telefono1,
                          .Telefono2 = c.Telefono2,
                          .HorarioTxt = c.HorarioTxt,
                          .IdZona = c.IdZona,
                          .Lat = c.Lat,
                          .Lng = c.Lng,
                          .Zoom = c.Zoom,
                          .ColorHEX = c.ColorHEX,
                          .VentaMovil = c.VentaMovil,
                          .PalabraClave1 = c.PalabraClave1,
                          .PalabraClave2 = c.PalabraClave2,
                          .FechaCreacion = c.FechaCreacion,
                          .UsuarioCreacion = c.UsuarioCreacion,
                          .FechaEdicion = c.FechaEdicion,
                          .UsuarioEdicion = c.UsuarioEdicion,
                          .Email = c.Email,
                          .EmailPassword = c.EmailPassword,
                          .EmailFacturas = c.EmailFacturas
                      }).ToList()

            ' Every child query filters on these ids, so child rows follow their branch's own
            ' dates, not theirs. A branch left untouched since the date sends none of its orders,
            ' products, registers or settings, even if those changed. With no changed branches the
            ' list is empty, Contains matches nothing, and all child lists come back empty.
            Dim items As List(Of String) = lsucursales.AllSucursal.Select(Function(i) i.IdSucursal).Distinct().ToList()

            '<SUCURSAL-PEDIDO>
            '2
            lsucursales.AllSucursalPedido = (From c In _dbEntities.SucursalPedido
                                             Where items.Contains(c.IdSucursal)
                                             Select New SucursalPedidoSyncModel With {
                  .IdSucursalPedido = c.IdSucursalPedido,
                  .IdSucursal = c.IdSucursal,
                  .IdTipoTemporada = c.IdTipoTemporada,
                  .Hora = c.Hora,
                  .Baja_Lun = c.Baja_Lun,
                  .Baja_Mar = c.Baja_Mar,
                  .Baja_Mie = c.Baja_Mie,
                  .Baja_Jue = c.Baja_Jue,
                  .Baja_Vie = c.Baja_Vie,
                  .Baja_Sab = c.Baja_Sab,
                  .Baja_Dom = c.Baja_Dom,
                  .Alta_Lun = c.Alta_Lun,
                  .Alta_Mar = c.Alta_Mar,
                  .Alta_Mie = c.Alta_Mie,
                  .Alta_Jue = c.Alta_Jue,
                  .Alta_Vie = c.Alta_Vie,
                  .Alta_Sab = c.Alta_Sab,
                  .Alta_Dom = c.Alta_Dom
                  }).ToList()



            '<SUCURSAL-PRODUCTO>
            '3
            lsucursales.AllSucursalProducto = (From c In _dbEntities.SucursalProducto
                                               Where items.Contains(c.IdSucursal)
                                               Select New SucursalProductoSyncModel With {
                  .IdSucursalProducto = c.IdSucursalProducto,
                  .Fecha = c.Fecha,
                  .IdProducto = c.IdProducto,
                  .CodigoProducto = c.CodigoProducto,
                  .IdSucursal = c.IdSucursal,
                  .IdStatus = c.IdStatus,
                  .Maximo = c.Maximo,
                  .Medio = c.Medio,
                  .Minimo = c.Minimo,
                  .FechaCreacion = c.FechaCreacion,
                  .UsuarioCreacion = c.UsuarioCreacion,
                  .FechaEdicion = c.FechaEdicion,
                  .UsuarioEdicion = c.UsuarioEdicion,
                  .TemporadaAltaNivelAlto = c.TemporadaAltaNivelAlto,
                  .TemporadaAltaNivelMedio = c.TemporadaAltaNivelMedio,
                  .TemporadaAltaNivelBajo = c.TemporadaAltaNivelBajo,
                  .TemporadaBajaNivelAlto = c.TemporadaBajaNivelAlto,
                  .TemporadaBajaNivelMedio = c.TemporadaBajaNivelMedio,
                  .TemporadaBajaNivelBajo = c.TemporadaBajaNivelBajo
                  }).ToList()


            '<SUCURSAL-CAJA>
            '4
            lsucursales.AllSucursalCaja = (From c In _dbEntities.SucursalCaja
                                           Where items.Contains(c.IdSucursal)
                                           Select New SucursalCajaSyncModel With {
                  .IdSucursalCaja = c.IdSucursalCaja,
                  .IdSucursal = c.IdSucursal,
                  .Nombre = c.Nombre,
                  .IdStatus = c.IdStatus,
                  .FechaCreacion = c.FechaCreacion,
                  .UsuarioCreacion = c.UsuarioCreacion,
                  .FechaEdicion = c.FechaEdicion,
                  .UsuarioEdicion = c.UsuarioEdicion
                  }).ToList()

            '<SUCURSAL-CONFIGURACION>
            '5
            lsucursales.AllSucursalConfiguracion = (From c In _dbEntities.SucursalConfiguracion
                                                    Where items.Contains(c.IdSucursal)
                                                    Select New SucursalConfiguracionSyncModel With {
                      .IdSucursalConfiguracion = c.IdSucursalConfiguracion,
                      .IdConfiguracion = c.IdConfiguracion,
                      .IdTipoConfiguracion = c.IdTipoConfiguracion,
                      .IdSucursal = c.IdSucursal,
                      .Nombre = c.Nombre,
                      .Valor = c.Valor
                  }).ToList()

            '<TIPO-SUCURSAL>
            '6
            Dim tiposSucursal As List(Of String) = lsucursales.AllSucursal.Select(Function(i) i.IdTipoSucursal).ToList()
            ' Types are taken only from the changed branches and are not filtered by date.
            ' Repeated type ids in the list just repeat a Contains test.
            lsucursales.AllTipoSucursal = (From c In _dbEntities.TipoSucursal
                                           Where tiposSucursal.Contains(c.IdTipoSucursal)
                                           Select New TipoSucursalSyncModel With {
                      .IdTipoSucursal = c.IdTipoSucursal,
                      .Nombre = c.Nombre
                  }).ToList()

            '<TIPO-ZONA>
            '7
            Dim zonas As List(Of String) = lsucursales.AllSucursal.Select(Function(i) i.IdZona).ToList()
            ' Zones are picked the same way, from the zone ids of the changed branches only.
            lsucursales.AllTipoZona = (From c In _dbEntities.TipoZona
                                       Where zonas.Contains(c.IdZona)
                                       Select New TipoZonaSyncModel With {
                      .IdZona = c.IdZona,
                      .Nombre = c.Nombre,
                      .Lat = c.Lat,
                      .Lng = c.Lng,
                      .Zoom = c.Zoom,
                      .Orden = c.Orden
                  }).ToList()

            '<TIPO-CONFIGURACION>
            '8
            Dim tiposConfiguracion As List(Of String) = lsucursales.AllSucursalConfiguracion.Select(Function(i) i.IdTipoConfiguracion).ToList()
            ' This reads the settings list before it is narrowed below, so a single-branch request
            ' can still receive setting types used only by other branches.
            lsucursales.AllTipoConfiguracion = (From c In _dbEntities.TipoConfiguracion
                                                Where tiposConfiguracion.Contains(c.IdTipoConfiguracion)
                                                Select New TipoConfiguracionSyncModel With {
                      .IdTipoConfiguracion = c.IdTipoConfiguracion,
                      .Nombre = c.Nombre
                  }).ToList()

            ' "000" keeps everything. Any other id narrows the four child lists in memory, while
            ' branches, types, zones and setting types keep covering every changed branch. For
            ' example, if branches 005 and 007 changed and 007 asks, it gets both branch rows but
            ' only its own registers. If 007 itself is unchanged, its child lists are empty.
            If ("000" <> idSucursal) Then
                ' The Select is an identity step; only the Where changes the list.
                lsucursales.AllSucursalCaja = lsucursales.AllSucursalCaja.Where(Function(i) i.IdSucursal = idSucursal).Select(Function(i) i).ToList()
                lsucursales.AllSucursalConfiguracion = lsucursales.AllSucursalConfiguracion.Where(Function(i) i.IdSucursal = idSucursal).Select(Function(i) i).ToList()
                lsucursales.AllSucursalProducto = lsucursales.AllSucursalProducto.Where(Function(i) i.IdSucursal = idSucursal).Select(Function(i) i).ToList()
                lsucursales.AllSucursalPedido = lsucursales.AllSucursalPedido.Where(Function(i) i.IdSucursal = idSucursal).Select(Function(i) i).ToList()
            End If


            ' When nothing changed, no log is written, so the last log time stays at the previous
            ' request that returned branches.
            If (lsucursales.AllSucursal.Count > 0) Then
                ' FirstOrDefault takes the first matching row if there are several. Otherwise a
                ' new row is added and tracked, so the one SaveChanges below inserts or updates
                ' it.
                Dim log As LogSync = _dbEntities.LogSync.Where(Function(l) l.IdSucursal = idSucursal And l.Item = "GetSucursal").Select(Function(l) l).FirstOrDefault()
                If (log Is Nothing) Then
                    log = New LogSync
                    _dbEntities.LogSync.Add(log)
                End If
                ' Set again even for an existing row, so a newly added row gets its key values
                ' before saving.
                log.IdSucursal = idSucursal
                ' Holds the time of this request, not the date sent in the URL.
                log.Fecha = MexicoTime(Now)
                log.Item = "GetSucursal"
                ' A single save covers the log row, whether it was added or edited.
                _dbEntities.SaveChanges()
            End If

            ' Answers 200 with the model even when every list is empty, so an empty result is a
            ' normal response, not an error.
            Return Request.CreateResponse(HttpStatusCode.OK, lsucursales)
        End Function
#End Region

    End Class


End Namespace
