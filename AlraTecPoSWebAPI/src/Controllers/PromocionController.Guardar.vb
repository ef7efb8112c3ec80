' Saves a promotion sent as JSON by creating or updating its Promocion row and then rebuilding the
' rows that hang off it. The guardar action checks the token and copies the request fields onto
' the entity. It saves the entity to obtain its key, then calls the helper methods in a fixed
' order, passing that key to each. The category, product, segment and branch helpers delete all
' existing child rows for the promotion with raw SQL and insert the lists from the request, so the
' request replaces the stored set rather than merging with it. Each of these helpers and the code
' helper calls SaveChanges on the shared _dbEntities context itself; guardar then stamps the
' Promociones sync row and writes a log entry.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionController
        Inherits System.Web.Http.ApiController

        <HttpPost>
        <Route("promocion/guardar/{UUID}/{token}")>
        Function guardar(<FromBody> promocion As PromocionSaveModel, <FromUri> UUID As String, <FromUri> token As String) As HttpResponseMessage
            ' This path string is used only as the location reported in the error body when the
            ' token is rejected.
            Dim currentURI As String = "promocion/savePromocion/" + UUID + "/" + token
            Dim ip As String = HttpContext.Current.Request.UserHostAddress
            ' The client IP is passed with the token on this first check; later calls pass False
            ' and an empty IP and are used only to read Usuario and IP from the result.
            Dim tokenModel = validateToken(token, True, ip)
            If (Not tokenModel.Valido) Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, currentURI, "El token es inválido"))
            End If
            Dim bolNew As Boolean = False
            ' A request whose IdPromocion matches no row (for example 0) is treated as a new
            ' promotion; SingleOrDefault throws if more than one row matched.
            Dim dbPromo = (From p In _dbEntities.Promocion Where p.IdPromocion = promocion.IdPromocion Select p).SingleOrDefault
            If (dbPromo Is Nothing) Then
                bolNew = True
                dbPromo = New Promocion()
                dbPromo.UsuarioCreacion = validateToken(token, False, "").Usuario
                dbPromo.FechaCreacion = MexicoTime(Now)
                _dbEntities.Promocion.Add(dbPromo)
            Else
                dbPromo.UsuarioEdicion = validateToken(token, False, "").Usuario
                dbPromo.FechaEdicion = MexicoTime(Now)
            End If

            With dbPromo
                .Nombre = promocion.Nombre
                .Texto = promocion.Texto
                .IdStatus = promocion.IdStatus
                .IdTipoPromocion = promocion.IdTipoPromocion
                .IdTipoPublico = promocion.IdTipoPublico
                ' AplicaProductoMenorPrecio is written only for type "PORC2"; for other types an
                ' edited promotion keeps its stored value.
                If (promocion.IdTipoPromocion = "PORC2") Then
                    .AplicaProductoMenorPrecio = promocion.AplicaProductoMenorPrecio
                End If
                ' VB treats Nothing as equal to "", so a null or empty value leaves the stored
                ' IdTipoCatProdSegCompra unchanged.
                If (promocion.IdTipoCatProdSegCompra <> "") Then
                    .IdTipoCatProdSegCompra = promocion.IdTipoCatProdSegCompra
                End If
                .IdTipoCatProdSegDescuento = promocion.IdTipoCatProdSegDescuento
                .FechaInicial = ConvertToDate(promocion.FechaInicialTxt)
                .FechaFinal = ConvertToDate(promocion.FechaFinalTxt)
                .Domingo = promocion.Domingo
                .Lunes = promocion.Lunes
                .Martes = promocion.Martes
                .Miercoles = promocion.Miercoles
                .Jueves = promocion.Jueves
                .Viernes = promocion.Viernes
                .Sabado = promocion.Sabado
                ' An empty or null time text clears the stored hour instead of calling
                ' ConvertToHour.
                If (promocion.HoraInicialTxt = "") Then
                    .HoraInicial = Nothing
                Else
                    .HoraInicial = ConvertToHour(promocion.HoraInicialTxt)
                End If
                If (promocion.HoraFinalTxt = "") Then
                    .HoraFinal = Nothing
                Else
                    .HoraFinal = ConvertToHour(promocion.HoraFinalTxt)
                End If
                .Porcentaje = promocion.Porcentaje
                .Monto = promocion.Monto
                .Automatica = promocion.Automatica
                .Web = promocion.Web
                .PoS = promocion.PoS
                ' Client and code settings are copied only for public type "VEMPR"; for other
                ' types an edit leaves them as they were.
                If (promocion.IdTipoPublico = "VEMPR") Then
                    .IdCliente = promocion.IdCliente
                    .GenerarCodigos = promocion.GenerarCodigos
                    .CantidadCodigos = promocion.CantidadCodigos
                End If
                .IdAlmacenTraspaso = promocion.IdAlmacenTraspaso
                ' The branch code "000" anywhere in the list marks the promotion as applying to
                ' all branches; savePromocionSucursales uses the same test.
                .TodasSucursales = promocion.AllSucursales.Where(Function(s) s = "000").Select(Function(s) s).Count > 0
            End With
            ' The promotion is saved before any child rows are written, so a new promotion has its
            ' IdPromocion when the helpers below read it.
            _dbEntities.SaveChanges()

            saveImagenPoS(dbPromo.IdPromocion, promocion)

            saveImagenWeb(dbPromo.IdPromocion, promocion)

            savePromocionCategorias(dbPromo.IdPromocion, promocion, token)

            savePromocionProductos(dbPromo.IdPromocion, promocion, token)

            savePromocionSegmentos(dbPromo.IdPromocion, promocion, token)

            savePromocionSucursales(dbPromo.IdPromocion, promocion, token)

            ' The request's GenerarCodigos is tested, not the entity's, and codes are created only
            ' when the promotion is new; re-saving an existing one never adds codes.
            If bolNew And promocion.GenerarCodigos Then
                savePromocionCodigos(dbPromo.IdPromocion, promocion, token)
            End If

            ' Single throws unless exactly one Sync row with IdSync "Promociones" exists, so the
            ' save fails at this point without it.
            Dim syncTable = (From a In _dbEntities.Sync
                             Where a.IdSync = "Promociones"
                             Select a).Single

            ' Updating this row's edit date is what lets consumers of Sync detect that promotions
            ' changed.
            syncTable.FechaEdicion = MexicoTime(Now)
            syncTable.UsuarioEdicion = validateToken(token, False, "").Usuario

            _dbEntities.SaveChanges()

            ' The log records the promotion's id as Item1 and its name as Item2, with the device
            ' UUID from the route as Equipo.
            Dim dbLog As New Log
            dbLog.Equipo = UUID
            dbLog.IP = validateToken(token, False, "").IP
            dbLog.Fecha = MexicoTime(Now)
            dbLog.Usuario = validateToken(token, False, "").Usuario
            dbLog.TipoItem1 = "Promoción"
            dbLog.Item1 = dbPromo.IdPromocion
            dbLog.TipoItem2 = "Promoción"
            dbLog.Item2 = dbPromo.Nombre
            dbLog.Detalle = "SE GUARDO LA PROMOCION"
            _dbEntities.Log.Add(dbLog)

            _dbEntities.SaveChanges()

            ' The response body is the promotion's id, which for a new promotion is the key
            ' assigned on insert.
            Return Request.CreateResponse(HttpStatusCode.OK, dbPromo.IdPromocion)
        End Function

        Private Function savePromocionCategorias(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel, ByVal token As String) As Boolean
            ' ExecuteSqlCommand runs this DELETE at once, while the inserts below wait for
            ' SaveChanges; an empty list therefore leaves the promotion with no categories.
            Dim sSQL As String = "DELETE FROM PromocionCategoria WHERE IdPromocion = @IdPromocion"
            Dim lstParameters As New List(Of SqlParameter)
            lstParameters.Add(New SqlParameter("@IdPromocion", idPromocion))
            _dbEntities.Database.ExecuteSqlCommand(sSQL, lstParameters.ToArray)

            For Each sItem As String In promocion.AllCategoriasCompra
                Dim dbPromoCat As New PromocionCategoria
                dbPromoCat.IdPromocion = idPromocion
                dbPromoCat.IdCategoria = sItem
                ' "COM" marks purchase categories and "DESC" marks discount categories in the same
                ' table.
                dbPromoCat.IdTipoCompraDescuento = "COM"
                _dbEntities.PromocionCategoria.Add(dbPromoCat)
            Next

            For Each sItem As String In promocion.AllCategoriasDescuento
                Dim dbPromoCat As New PromocionCategoria
                dbPromoCat.IdPromocion = idPromocion
                dbPromoCat.IdCategoria = sItem
                dbPromoCat.IdTipoCompraDescuento = "DESC"
                _dbEntities.PromocionCategoria.Add(dbPromoCat)
            Next

            _dbEntities.SaveChanges()

            Return True
        End Function

        Private Function savePromocionProductos(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel, ByVal token As String) As Boolean
            Dim sSQL As String = "DELETE FROM PromocionProducto WHERE IdPromocion = @IdPromocion"
            Dim lstParameters As New List(Of SqlParameter)
            lstParameters.Add(New SqlParameter("@IdPromocion", idPromocion))
            _dbEntities.Database.ExecuteSqlCommand(sSQL, lstParameters.ToArray)

            For Each sItem As String In promocion.AllProductosCompra
                Dim dbPromoProd As New PromocionProducto
                With dbPromoProd
                    .IdPromocion = idPromocion
                    ' Each item is "IdProducto:CodigoProducto"; for example "15:ABC01" stores
                    ' IdProducto "15" and CodigoProducto "ABC01". An item without a colon throws
                    ' on index 1, and any text after a second colon is dropped.
                    .IdProducto = sItem.Split(":")(0)
                    .CodigoProducto = sItem.Split(":")(1)
                    .IdTipoCompraDescuento = "COM"
                End With
                _dbEntities.PromocionProducto.Add(dbPromoProd)
            Next

            For Each sItem As String In promocion.AllProductosDescuento
                Dim dbPromoProd As New PromocionProducto
                With dbPromoProd
                    .IdPromocion = idPromocion
                    .IdProducto = sItem.Split(":")(0)
                    .CodigoProducto = sItem.Split(":")(1)
                    .IdTipoCompraDescuento = "DESC"
                End With
                _dbEntities.PromocionProducto.Add(dbPromoProd)
            Next

            ' Gift products share the table with purchase and discount products and are told apart
            ' by type "REG".
            For Each sItem As String In promocion.AllProductosRegalo
                Dim dbPromoProd As New PromocionProducto
                With dbPromoProd
                    .IdPromocion = idPromocion
                    .IdProducto = sItem.Split(":")(0)
                    .CodigoProducto = sItem.Split(":")(1)
                    .IdTipoCompraDescuento = "REG"
                End With
                _dbEntities.PromocionProducto.Add(dbPromoProd)
            Next

            _dbEntities.SaveChanges()

            Return True
        End Function

        Private Function savePromocionSegmentos(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel, ByVal token As String) As Boolean
            Dim sSQL As String = "DELETE FROM PromocionSegmento WHERE IdPromocion = @IdPromocion"
            Dim lstParameters As New List(Of SqlParameter)
            lstParameters.Add(New SqlParameter("@IdPromocion", idPromocion))
            _dbEntities.Database.ExecuteSqlCommand(sSQL, lstParameters.ToArray)

            ' Purchase and discount segments are stored in one table, told apart by "COM" and
            ' "DESC" as with categories.
            For Each sItem As String In promocion.AllSegmentosCompra
                Dim dbPromoSeg As New PromocionSegmento
                dbPromoSeg.IdPromocion = idPromocion
                dbPromoSeg.IdTipoSegmento = sItem
                dbPromoSeg.IdTipoCompraDescuento = "COM"
                _dbEntities.PromocionSegmento.Add(dbPromoSeg)
            Next

            For Each sItem As String In promocion.AllSegmentosDescuento
                Dim dbPromoSeg As New PromocionSegmento
                dbPromoSeg.IdPromocion = idPromocion
                dbPromoSeg.IdTipoSegmento = sItem
                dbPromoSeg.IdTipoCompraDescuento = "DESC"
                _dbEntities.PromocionSegmento.Add(dbPromoSeg)
            Next

            _dbEntities.SaveChanges()

            Return True
        End Function

        Private Function savePromocionSucursales(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel, ByVal token As String) As Boolean
            Dim sSQL As String = "DELETE FROM PromocionSucursal WHERE IdPromocion = @IdPromocion"
            Dim lstParameters As New List(Of SqlParameter)
            lstParameters.Add(New SqlParameter("@IdPromocion", idPromocion))
            _dbEntities.Database.ExecuteSqlCommand(sSQL, lstParameters.ToArray)

            ' When "000" is present, the request's other branch codes are ignored and every branch
            ' with IdStatus "A" at save time is linked instead; branches added later are not
            ' linked by this call.
            If (promocion.AllSucursales.Where(Function(s) s = "000").Select(Function(s) s).Count > 0) Then
                Dim lstSucursales As List(Of String) = (From s In _dbEntities.Sucursal Where s.IdStatus = "A" Select s.IdSucursal).ToList
                For Each sItem As String In lstSucursales
                    Dim dbPromoSucursal As New PromocionSucursal
                    dbPromoSucursal.IdPromocion = idPromocion
                    dbPromoSucursal.IdSucursal = sItem
                    _dbEntities.PromocionSucursal.Add(dbPromoSucursal)
                Next
            Else
                For Each sItem As String In promocion.AllSucursales
                    ' Without "000", each listed code is inserted as sent, and a duplicate code
                    ' produces a duplicate row.
                    If (sItem <> "000") Then
                        Dim dbPromoSucursal As New PromocionSucursal
                        dbPromoSucursal.IdPromocion = idPromocion
                        dbPromoSucursal.IdSucursal = sItem
                        _dbEntities.PromocionSucursal.Add(dbPromoSucursal)
                    End If
                Next
            End If

            _dbEntities.SaveChanges()

            Return True
        End Function

        Private Function savePromocionCodigos(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel, ByVal token As String) As Boolean
            ' The loop runs CantidadCodigos times, so zero or a negative count generates no codes;
            ' for example 3 adds three rows.
            For i As Integer = 1 To promocion.CantidadCodigos
                Dim dbCodigo As New PromocionCodigo
                dbCodigo.IdPromocion = idPromocion
                With dbCodigo
                    ' A GUID without its hyphens gives a 32-character hexadecimal code, which is
                    ' unique for practical purposes.
                    .Codigo = Guid.NewGuid().ToString().Replace("-", "")
                    .Usado = False
                    .UsuarioCreacion = validateToken(token, False, "").Usuario
                    .FechaCreacion = MexicoTime(Now)
                End With
                _dbEntities.PromocionCodigo.Add(dbCodigo)
            Next

            _dbEntities.SaveChanges()

            Return True
        End Function

        Private Function saveImagenPoS(ByVal idPromocion As Integer, ByVal promocion As PromocionSaveModel) As Boolean
            ' The promotion is reloaded by id from the same context, so this returns the entity
            ' that guardar just saved.
            Dim dbPromocion = (From p In _dbEntities.Promocion Where p.IdPromocion = idPromocion Select p).Single

            Dim rutaUploads As String = HttpContext.Current.Server.MapPath("~/uploads")
            Dim rutaImagenes As String = HttpContext.Current.Server.MapPath("~/images/promociones")
            ' A null or zero file id leaves the stored PoS image fields unchanged, so an edit
            ' without a new image keeps the old one.
            If (promocion.IdArchivoImagenPoS.HasValue) Then
                If (promocion.IdArchivoImagenPoS > 0) Then
                    ' Single throws if no Archivo row has the given id, which aborts the rest of
                    ' guardar after the promotion was already saved.
                    Dim dbArchivoPoS = (From a In _dbEntities.Archivo Where a.IdArchivo = promocion.IdArchivoImagenPoS Select a).Single
                    dbPromocion.IdArchivoImagenPoS = promocion.IdArchivoImagenPoS
                    dbPromocion.UrlImagenPoS = dbArchivoPoS.NombreArchivo
                    ' The upload is copied into the images folder only when no file of that name
                    ' is there yet.
                    If (Not File.Exists(rutaImagenes + "/" + dbPromocion.UrlImagenPoS)) Then
                        Try
                            File.Delete(rutaImagenes + "/" + dbPromocion.UrlImagenPoS)
                        Catch ex As Exception
                        End Try
                        Try
                            ' The upload is copied under the same file name, overwriting any
                            ' existing file. Copy errors are rethrown, so the file name is not
                            ' stored if the copy fails.
                            File.Copy(rutaUploads + "/" + dbPromocion.UrlImagenPoS, rutaImagenes + "/" + dbPromocion.UrlImagenPoS, True)
                        Catch ex As Exception
                            Throw
                        End Try
                    End If
                    ' The new file id and name are saved even when the copy was skipped because
                    ' the file already existed.
                    _dbEntities.SaveChanges()
                End If
            End If

            Return True
        End Function

    End Class
End Namespace
