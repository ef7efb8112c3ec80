' Serves the promotion catalogue to a branch client for incremental synchronisation, after the
' request's token has been checked. Promotions created or edited on or after a given moment are
' loaded first. Their ids then drive the queries for the category, product, segment, branch and
' code rows that belong to them, and the image ids drive the file query. Promotion types are sent
' in full. Each successful call then records, per branch, when promotions were last pulled.
Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class SyncController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Answers GET requests with every route segment required. Any failure to validate the
        ''' token ends the call with 401 before the database is read.
        ''' </summary>
        <HttpGet>
        <Route("sync/getAllPromociones/{idSucursal}/{fechaTxt}/{token}")>
        Function getAllPromociones(<FromUri> idSucursal As String, <FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage
            ' Rebuilt from the route so that the error body can report which call was rejected.
            Dim url As String = $"sync/getAllPromociones/{idSucursal}/{fechaTxt}/{token}"
            ' The caller's address goes to ValidateToken together with the token.
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            If Not ValidateToken(token, True, ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If

            ' A Nothing result from DateTimeFromWebApp makes .Value throw, so fechaTxt must
            ' convert to a date for the call to proceed.
            Dim fecha As DateTime = DateTimeFromWebApp(fechaTxt).Value
            Dim result As New AllPromocionSyncModel
            ' The Or makes this an incremental filter. A promotion created before the cutoff but
            ' edited after it is still included, so clients receive updates as well as new rows.
            ' idSucursal does not restrict this query, so every branch gets the same promotions.
            result.AllPromocion = (From c In _dbEntities.Promocion Where c.FechaCreacion >= fecha Or c.FechaEdicion >= fecha Select New PromocionSyncModel With {
                .IdPromocion = c.IdPromocion,
                .Nombre = c.Nombre,
                .Texto = c.Texto,
                .IdStatus = c.IdStatus,
                .IdTipoPublico = c.IdTipoPublico,
                .IdTipoPromocion = c.IdTipoPromocion,
                .AplicaProductoMenorPrecio = c.AplicaProductoMenorPrecio,
                .Porcentaje = c.Porcentaje,
                .Monto = c.Monto,
                .IdTipoCatProdSegCompra = c.IdTipoCatProdSegCompra,
                .IdTipoCatProdSegDescuento = c.IdTipoCatProdSegDescuento,
                .TodasSucursales = c.TodasSucursales,
                .FechaInicial = c.FechaInicial,
                .FechaFinal = c.FechaFinal,
                .HoraInicial = c.HoraInicial,
                .HoraFinal = c.HoraFinal,
                .Domingo = c.Domingo,
                .Lunes = c.Lunes,
                .Martes = c.Martes,
                .Miercoles = c.Miercoles,
                .Jueves = c.Jueves,
                .Viernes = c.Viernes,
                .Sabado = c.Sabado,
                .UrlImagenPoS = c.UrlImagenPoS,
                .UrlImagenWeb = c.UrlImagenWeb,
                .IdArchivoImagenPoS = c.IdArchivoImagenPoS,
                .IdArchivoImagenWeb = c.IdArchivoImagenWeb,
                .PoS = c.PoS,
                .Web = c.Web,
                .Automatica = c.Automatica,
                .IdCliente = c.IdCliente,
                .GenerarCodigos = c.GenerarCodigos,
                .CantidadCodigos = c.CantidadCodigos,
                .IdAlmacenTraspaso = c.IdAlmacenTraspaso,
                .FechaCreacion = c.FechaCreacion,
                .UsuarioCreacion = c.UsuarioCreacion,
                .FechaEdicion = c.FechaEdicion,
                .UsuarioEdicion = c.UsuarioEdicion
            }).ToList()
            ' These ids tie the child tables to the promotions already chosen. Contains is sent to
            ' the database as an IN list. When no promotion changed, the list is empty and every
            ' child query below returns nothing.
            Dim listaIdsPromocion As List(Of Integer) = result.AllPromocion.Select(Function(f) f.IdPromocion).Distinct().ToList()

            result.AllPromocionCategoria = (From c In _dbEntities.PromocionCategoria Where listaIdsPromocion.Contains(c.IdPromocion) Select New PromocionCategoriaSyncModel With {
                .IdPromocionCategoria = c.IdPromocionCategoria,
                .IdPromocion = c.IdPromocion,
                .IdCategoria = c.IdCategoria,
                .IdTipoCompraDescuento = c.IdTipoCompraDescuento
            }).ToList()

            ' Product links travel with both the product id and its code.
            result.AllPromocionProducto = (From c In _dbEntities.PromocionProducto Where listaIdsPromocion.Contains(c.IdPromocion) Select New PromocionProductoSyncModel With {
                .IdPromocionProducto = c.IdPromocionProducto,
                .IdPromocion = c.IdPromocion,
                .IdProducto = c.IdProducto,
                .CodigoProducto = c.CodigoProducto,
                .IdTipoCompraDescuento = c.IdTipoCompraDescuento
            }).ToList()

            result.AllPromocionSegmento = (From c In _dbEntities.PromocionSegmento Where listaIdsPromocion.Contains(c.IdPromocion) Select New PromocionSegmentoSyncModel With {
                .IdPromocionSegmento = c.IdPromocionSegmento,
                .IdPromocion = c.IdPromocion,
                .IdTipoSegmento = c.IdTipoSegmento,
                .IdTipoCompraDescuento = c.IdTipoCompraDescuento
            }).ToList()

            result.AllPromocionSucursal = (From c In _dbEntities.PromocionSucursal Where listaIdsPromocion.Contains(c.IdPromocion) Select New PromocionSucursalSyncModel With {
                .IdPromocionSucursal = c.IdPromocionSucursal,
                .IdPromocion = c.IdPromocion,
                .IdSucursal = c.IdSucursal
            }).ToList()

            ' Codes come with their usage state and audit fields, so a client sees which ones were
            ' already redeemed.
            result.AllPromocionCodigo = (From c In _dbEntities.PromocionCodigo Where listaIdsPromocion.Contains(c.IdPromocion) Select New PromocionCodigoSyncModel With {
                .IdPromocionCodigo = c.IdPromocionCodigo,
                .IdPromocion = c.IdPromocion,
                .Codigo = c.Codigo,
                .IdSucursal = c.IdSucursal,
                .Usado = c.Usado,
                .FechaUso = c.FechaUso,
                .UsuarioUso = c.UsuarioUso,
                .FechaCreacion = c.FechaCreacion,
                .UsuarioCreacion = c.UsuarioCreacion,
                .FechaEdicion = c.FechaEdicion,
                .UsuarioEdicion = c.UsuarioEdicion
            }).ToList()

            ' Unlike the other sets, promotion types are not filtered by date or id. The whole
            ' table is returned on every call.
            result.AllTipoPromocion = (From c In _dbEntities.TipoPromocion Select New TipoPromocionSyncModel With {
                .IdTipoPromocion = c.IdTipoPromocion,
                .Nombre = c.Nombre,
                .Orden = c.Orden,
                .ValeEmpresarial = c.ValeEmpresarial,
                .Cupon = c.Cupon,
                .PublicoGeneral = c.PublicoGeneral
            }).ToList()

            ' Gathers both the PoS and the Web image ids, skipping promotions without an image.
            ' Union removes duplicates, so a file used for both images, or by several promotions,
            ' is requested and sent only once.
            Dim listaIdsArchivo As List(Of Integer?) = (From c In result.AllPromocion Where c.IdArchivoImagenPoS IsNot Nothing Select c.IdArchivoImagenPoS).Union(From c In result.AllPromocion Where c.IdArchivoImagenWeb IsNot Nothing Select c.IdArchivoImagenWeb).ToList()
            result.AllArchivos = (From c In _dbEntities.Archivo Where listaIdsArchivo.Contains(c.IdArchivo) Select New ArchivoSyncModel With {
                .IdArchivo = c.IdArchivo,
                .Fecha = c.Fecha,
                .NombreArchivo = c.NombreArchivo,
                .NombreArchivoOriginal = c.NombreArchivoOriginal,
                .Accion = c.Accion,
                .FechaCreacion = c.FechaCreacion,
                .UsuarioCreacion = c.UsuarioCreacion,
                .FechaEdicion = c.FechaEdicion,
                .UsuarioEdicion = c.UsuarioEdicion
            }).ToList()

            ' At most one log row per branch and item is reused. It is inserted on the first sync
            ' and then updated in place.
            Dim log = (From l In _dbEntities.LogSync Where l.IdSucursal = idSucursal And l.Item = "GetPromocion" Select l).FirstOrDefault()
            If log Is Nothing Then
                log = New LogSync
                _dbEntities.LogSync.Add(log)
            End If
            log.IdSucursal = idSucursal
            ' The timestamp is stored after conversion through MexicoTime rather than as the
            ' server's raw local time.
            log.Fecha = MexicoTime(Now)
            log.Item = "GetPromocion"
            ' Saving only after every query has succeeded means the log records a pull only when
            ' the data was read without an exception.
            _dbEntities.SaveChanges()
            Return Request.CreateResponse(HttpStatusCode.OK, result)
        End Function

    End Class
End Namespace
