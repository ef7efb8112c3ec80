' Serves a branch's point-of-sale client the full set of reference catalogs in one GET call, after
' checking its token. The action validates the token together with the caller's IP address. It
' then runs one query per catalog table against the controller's shared _dbEntities context,
' projecting every row into the common CatalogoSyncModel so all lists share one shape. Before
' replying, it records the download time in a per-branch LogSync row, updating that row on later
' calls instead of adding new ones. An invalid token gets a 401 with an error body and touches
' neither the catalogs nor the log.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Results
Imports System.Web.Http.Cors
Imports Newtonsoft.Json
Imports AlraTec.PoS.WebAPI.Models
Imports System.Web
Imports AlraTec.PoS.ClassLibrary
Imports Flurl
Imports Flurl.Http
Imports System.Data.Entity


Namespace Controllers

    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' The route binds all three values from path segments, so each must be present for the
        ''' route to match; fechaTxt is converted only after the token check passes.
        ''' </summary>
        <HttpGet()>
        <Route("sync/getAllCatalogos/{idSucursal}/{fechaTxt}/{token}")>
        Function getAllCatalogos(<FromUri> idSucursal As String,
                                 <FromUri> fechaTxt As String,
                                 <FromUri> token As String) As HttpResponseMessage

            ' Assigned on both branches of the token check and returned once at the end.
            Dim response As HttpResponseMessage

            '=== Log history
            Dim itemLog As String = "sync/getAllCatalogos/" & idSucursal & "/" & fechaTxt & "/" & token

            '=== Validate credentials
            Dim ipAddress = HttpContext.Current.Request.UserHostAddress
            ' The caller's address from the current HttpContext is passed along with the token;
            ' only the Valido flag of the result is read here.
            Dim tokenIsValid = ValidateToken(token, True, ipAddress)

            ' On failure nothing is queried or logged, and the itemLog string, which repeats the
            ' request route, is handed to CreateError for the error body.
            If Not tokenIsValid.Valido Then
                response = Me.Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, itemLog, "El token es inválido"))
            Else

                ' Conversion runs only after authorization, so a malformed date text can only
                ' affect requests that already passed the token check.
                Dim fecha = DateTimeFromWebApp(fechaTxt).Value

                ' Every list below comes from an unfiltered table read, so the client receives
                ' each catalog in full regardless of branch; ToList runs each query immediately,
                ' one database query per catalog, and properties a catalog does not set keep their
                ' default values in the shared model.
                Dim catalogos As New AllCatalogosSyncModel
                ' These warehouse-type ids are the values AllTipoInventario rows carry in
                ' IdTipoAlmacen, so the client can join the two lists.
                catalogos.AllTipoAlmacen = (From c In _dbEntities.TipoAlmacen
                                            Select New CatalogoSyncModel With {.IdTipoAlmacen = c.IdTipoAlmacen, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoAlta = (From c In _dbEntities.TipoAlta
                                         Select New CatalogoSyncModel With {.IdTipoAlta = c.IdTipoAlta, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoBaja = (From c In _dbEntities.TipoBaja
                                         Select New CatalogoSyncModel With {.IdTipoBaja = c.IdTipoBaja, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoCatProdSeg = (From c In _dbEntities.TipoCatProdSeg
                                               Select New CatalogoSyncModel With {.IdTipoCatProdSeg = c.IdTipoCatProdSeg, .Nombre = c.Nombre}).ToList
                catalogos.AllTipoCompraDescuento = (From c In _dbEntities.TipoCompraDescuento
                                                    Select New CatalogoSyncModel With {.IdTipoCompraDescuento = c.IdTipoCompraDescuento, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoConfiguracion = (From c In _dbEntities.TipoConfiguracion
                                                  Select New CatalogoSyncModel With {.IdTipoConfiguracion = c.IdTipoConfiguracion, .Nombre = c.Nombre}).ToList
                ' Return-type rows carry IdTipoDevolucionCategoria, matching the ids in
                ' AllTipoDevolucionCategoria filled next, plus UsaDefecto and a return warehouse
                ' id.
                catalogos.AllTipoDevolucion = (From c In _dbEntities.TipoDevolucion
                                               Select New CatalogoSyncModel With {.IdTipoDevolucion = c.IdTipoDevolucion, .Nombre = c.Nombre, .IdTipoDevolucionCategoria = c.IdTipoDevolucionCategoria, .Orden = c.Orden, .UsaDefecto = c.UsaDefecto, .IdAlmacenDevolucion = c.IdAlmacenDevolucion}).ToList
                catalogos.AllTipoDevolucionCategoria = (From c In _dbEntities.TipoDevolucionCategoria
                                                        Select New CatalogoSyncModel With {.IdTipoDevolucionCategoria = c.IdTipoDevolucionCategoria, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoFactura = (From c In _dbEntities.TipoFactura
                                            Select New CatalogoSyncModel With {.IdTipoFactura = c.IdTipoFactura, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoFrecuencia = (From c In _dbEntities.TipoFrecuencia
                                               Select New CatalogoSyncModel With {.IdTipoFrecuencia = c.IdTipoFrecuencia, .Nombre = c.Nombre}).ToList
                catalogos.AllTipoInventario = (From c In _dbEntities.TipoInventario
                                               Select New CatalogoSyncModel With {.IdTipoInventario = c.IdTipoInventario, .Nombre = c.Nombre, .IdTipoAlmacen = c.IdTipoAlmacen, .Orden = c.Orden}).ToList
                ' Some catalogs map keys without the Tipo prefix (IdLineaEmpaque, IdSabor,
                ' IdTamano, IdZona), so the client must read those property names rather than an
                ' IdTipo-style one.
                catalogos.AllTipoLineaEmpaque = (From c In _dbEntities.TipoLineaEmpaque
                                                 Select New CatalogoSyncModel With {.IdLineaEmpaque = c.IdLineaEmpaque, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoLineaPanificacion = (From c In _dbEntities.TipoLineaPanificacion
                                                      Select New CatalogoSyncModel With {.IdLineaPanificacion = c.IdLineaPanificacion, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoSegmento = (From c In _dbEntities.TipoSegmento
                                             Select New CatalogoSyncModel With {.IdTipoSegmento = c.IdTipoSegmento, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoMovimiento = (From c In _dbEntities.TipoMovimiento
                                               Select New CatalogoSyncModel With {.IdTipoMovimiento = c.IdTipoMovimiento, .Nombre = c.Nombre}).ToList
                ' Payment types carry IdFormaPago, the same key used by AllSATFormaPago, which
                ' links each payment type to a SAT payment-form row.
                catalogos.AllTipoPago = (From c In _dbEntities.TipoPago
                                         Select New CatalogoSyncModel With {.IdTipoPago = c.IdTipoPago, .Nombre = c.Nombre, .NombreTicket = c.NombreTicket, .MostrarTerminacionTicket = c.MostrarTerminacionTicket, .OrdenFactura = c.OrdenFactura, .IdFormaPago = c.IdFormaPago}).ToList
                ' If(c.Orden, 0) replaces a null Orden with 0; for example, a TipoPedido row
                ' stored with no order goes out with Orden = 0 and cannot be told apart from a row
                ' explicitly ordered 0.
                catalogos.AllTipoPedido = (From c In _dbEntities.TipoPedido
                                           Select New CatalogoSyncModel With {.IdTipoPedido = c.IdTipoPedido, .Nombre = c.Nombre, .Orden = If(c.Orden, 0)}).ToList
                catalogos.AllTipoProceso = (From c In _dbEntities.TipoProceso
                                            Select New CatalogoSyncModel With {.IdTipoProceso = c.IdTipoProceso, .Nombre = c.Nombre}).ToList
                ' Promotion rows also pass ValeEmpresarial, Cupon and PublicoGeneral through
                ' unchanged, with the same null-to-0 rule for Orden.
                catalogos.AllTipoPromocion = (From c In _dbEntities.TipoPromocion
                                              Select New CatalogoSyncModel With {.IdTipoPromocion = c.IdTipoPromocion, .Nombre = c.Nombre, .Orden = If(c.Orden, 0), .ValeEmpresarial = c.ValeEmpresarial, .Cupon = c.Cupon, .PublicoGeneral = c.PublicoGeneral}).ToList
                catalogos.AllTipoPublico = (From c In _dbEntities.TipoPublico
                                            Select New CatalogoSyncModel With {.IdTipoPublico = c.IdTipoPublico, .Nombre = c.Nombre, .Orden = If(c.Orden, 0), .Detalle = c.Detalle}).ToList
                catalogos.AllTipoRuta = (From c In _dbEntities.TipoRuta
                                         Select New CatalogoSyncModel With {.IdTipoRuta = c.IdTipoRuta, .Nombre = c.Nombre}).ToList
                catalogos.AllTipoSabor = (From c In _dbEntities.TipoSabor
                                          Select New CatalogoSyncModel With {.IdSabor = c.IdSabor, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoSucursal = (From c In _dbEntities.TipoSucursal
                                             Select New CatalogoSyncModel With {.IdTipoSucursal = c.IdTipoSucursal, .Nombre = c.Nombre}).ToList
                catalogos.AllTipoTamano = (From c In _dbEntities.TipoTamano
                                           Select New CatalogoSyncModel With {.IdTamano = c.IdTamano, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoTurno = (From c In _dbEntities.TipoTurno
                                          Select New CatalogoSyncModel With {.IdTipoTurno = c.IdTipoTurno, .Nombre = c.Nombre, .Orden = If(c.Orden, 0)}).ToList
                catalogos.AllTipoVenta = (From c In _dbEntities.TipoVenta
                                          Select New CatalogoSyncModel With {.IdTipoVenta = c.IdTipoVenta, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                ' Zone rows add map coordinates and zoom next to their name and order.
                catalogos.AllTipoZona = (From c In _dbEntities.TipoZona
                                         Select New CatalogoSyncModel With {.IdZona = c.IdZona, .Nombre = c.Nombre, .Lat = c.Lat, .Lng = c.Lng, .Zoom = c.Zoom, .Orden = c.Orden}).ToList
                catalogos.AllStatusVentaWeb = (From c In _dbEntities.StatusVentaWeb
                                               Select New CatalogoSyncModel With {.IdStatusVentaWeb = c.IdStatusVentaWeb, .Nombre = c.Nombre}).ToList
                ' SAT catalogs are read with their IdStatus but not filtered on it, so rows of
                ' every status reach the client, which has to check IdStatus itself.
                catalogos.AllSATFormaPago = (From c In _dbEntities.SATFormaPago
                                             Select New CatalogoSyncModel With {.IdFormaPago = c.IdFormaPago, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATImpuesto = (From c In _dbEntities.SATImpuesto
                                            Select New CatalogoSyncModel With {.IdImpuesto = c.IdImpuesto, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATMetodoPago = (From c In _dbEntities.SATMetodoPago
                                              Select New CatalogoSyncModel With {.IdMetodoPago = c.IdMetodoPago, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATMoneda = (From c In _dbEntities.SATMoneda
                                          Select New CatalogoSyncModel With {.IdMoneda = c.IdMoneda, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATProductoServicio = (From c In _dbEntities.SATProductoServicio
                                                    Select New CatalogoSyncModel With {.IdClaveProdServicio = c.IdClaveProdServicio, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATRegimenFiscal = (From c In _dbEntities.SATRegimenFiscal
                                                 Select New CatalogoSyncModel With {.IdRegimenFiscal = c.IdRegimenFiscal, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATTipoComprobante = (From c In _dbEntities.SATTipoComprobante
                                                   Select New CatalogoSyncModel With {.IdTipoComprobante = c.IdTipoComprobante, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATUnidad = (From c In _dbEntities.SATUnidad
                                          Select New CatalogoSyncModel With {.IdClaveUnidad = c.IdClaveUnidad, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList
                catalogos.AllSATUsoCFDI = (From c In _dbEntities.SATUsoCFDI
                                           Select New CatalogoSyncModel With {.IdUsoCFDI = c.IdUsoCFDI, .Nombre = c.Nombre, .IdStatus = c.IdStatus, .AplicaPersonaFisica = c.AplicaPersonaFisica, .AplicaPersonaMoral = c.AplicaPersonaMoral}).ToList
                catalogos.AllTipoTemporada = (From c In _dbEntities.TipoTemporada
                                              Select New CatalogoSyncModel With {.IdTipoTemporada = c.IdTipoTemporada, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                catalogos.AllTipoNivelPedido = (From c In _dbEntities.TipoNivelPedido
                                                Select New CatalogoSyncModel With {.IdTipoNivelPedido = c.IdTipoNivelPedido, .Nombre = c.Nombre, .Orden = c.Orden}).ToList
                ' Platform rows are the widest projection, carrying fiscal, address, contact,
                ' client and commission fields in the same shared model.
                catalogos.AllTipoPlataforma = (From c In _dbEntities.TipoPlataforma
                                               Select New CatalogoSyncModel With {.IdTipoPlataforma = c.IdTipoPlataforma, .Nombre = c.Nombre, .Orden = c.Orden, .RazonSocial = c.RazonSocial, .RFC = c.RFC, .IdPais = c.IdPais, .IdEstado = c.IdEstado, .IdMunicipio = c.IdMunicipio, .Direccion = c.Direccion, .NumeroExterior = c.NumeroExterior, .NumeroInterior = c.NumeroInterior, .IdColonia = c.IdColonia, .CodigoPostal = c.CodigoPostal, .Email = c.Email, .Email2 = c.Email2, .Telefono1 = c.Telefono1, .Telefono2 = c.Telefono2, .IdCliente = c.IdCliente, .ComisionPT = c.ComisionPT, .ComisionCV = c.ComisionCV}).ToList
                ' Calendar rows have no Nombre; only the id, the date range and the comments are
                ' filled.
                catalogos.AllStockSugeridoCalendario = (From c In _dbEntities.StockSugeridoCalendario
                                                        Select New CatalogoSyncModel With {.IdStockSugeridoCalendario = c.IdStockSugeridoCalendario, .FechaInicial = c.FechaInicial, .FechaFinal = c.FechaFinal, .Comentarios = c.Comentarios}).ToList

                catalogos.AllSATPeriodicidad = (From c In _dbEntities.SATPeriodicidad
                                                Select New CatalogoSyncModel With {.IdPeriodicidad = c.IdPeriodicidad, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList

                catalogos.AllSATMeses = (From c In _dbEntities.SATMeses
                                         Select New CatalogoSyncModel With {.IdMeses = c.IdMeses, .Nombre = c.Nombre, .IdStatus = c.IdStatus}).ToList

                '============================ Avisos sync
                catalogos.AllAvisos = (From c In _dbEntities.Aviso
                                       Select New CatalogoSyncModel With {.IdAviso = c.IdAviso, .Texto = c.Texto, .IdStatus = c.IdStatus}).ToList


                '============================ Log history
                Dim log = (From l In _dbEntities.LogSync
                           Where l.IdSucursal = idSucursal And l.Item = "GetCatalogos"
                           Select l).FirstOrDefault
                ' FirstOrDefault yields Nothing when this branch has never logged a catalog
                ' download, so a new entity is created and attached; setting its fields after Add
                ' works because nothing is written until SaveChanges.
                If log Is Nothing Then
                    log = New LogSync
                    _dbEntities.LogSync.Add(log)
                End If
                ' Branch and item are reassigned even on an existing row; there they keep the
                ' values the query already matched.
                log.IdSucursal = idSucursal
                ' Fecha stores the server clock passed through MexicoTime, not the date text the
                ' client sent.
                log.Fecha = MexicoTime(Now)
                log.Item = "GetCatalogos"
                ' One SaveChanges covers both the insert and the update; if it throws, the
                ' exception leaves the method before the 200 response is built, so the client
                ' receives no catalogs.
                _dbEntities.SaveChanges()

                ' Content negotiation serializes the whole model, all catalogs and notices, into
                ' the body with status 200.
                response = Me.Request.CreateResponse(HttpStatusCode.OK, catalogos)

            End If

            ' Both branches converge here, so the method has a single exit.
            Return response

        End Function

    End Class

End Namespace
