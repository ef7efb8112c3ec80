' Deletes points promotions and copies their kiosk and web images from the uploads folder into the
' public promotions image folder. The two image helpers share the controller's _dbEntities
' context. Each loads the promotion with Single, sets the file id and name from the Archivo row,
' copies the file, and only then saves. A failed copy reloads the entity so the pending changes
' are dropped. The eliminar endpoint checks the token and model, marks the promotion DEL, clears
' five child tables by raw SQL, removes the promotion, stamps the PromocionesPuntos sync record
' and writes a log row, saving after each stage.
Imports System.Web.Http
Imports System.Net
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.SqlClient
Imports AlraTec.PoS.ClassLibrary
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json
Imports System.Data.Entity.Infrastructure
Imports System.Dynamic


Namespace Controllers
    Partial Public Class PromocionPuntosController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Points the promotion's kiosk image at an uploaded file and copies that file into the
        ''' public images folder. It returns False, and saves nothing, when the copy fails.
        ''' </summary>
        Private Function saveImagenPoS(ByVal idPromocionPuntos As Integer, ByVal promocion As PromocionPuntosSaveModel) As Boolean

            ' Single throws if no promotion, or more than one, matches the id, so callers must
            ' pass an existing id.
            Dim queryPromo = (From p In _dbEntities.PromocionPuntos
                              Where p.IdPromocionPuntos = idPromocionPuntos
                              Select p).Single()

            ' MapPath turns the virtual folders into physical server paths and depends on
            ' HttpContext.Current, so this only works inside a request.
            Dim folderFile As String = HttpContext.Current.Server.MapPath("~/uploads")
            Dim folderImg As String = HttpContext.Current.Server.MapPath("~/images/promociones")

            ' A missing id, or one of zero or less, leaves the promotion untouched and still
            ' returns True. For example, IdArchivoImagenPoS = 0 skips straight to the final
            ' return.
            If promocion.IdArchivoImagenPoS.HasValue AndAlso promocion.IdArchivoImagenPoS > 0 Then
                Dim queryFile = (From a In _dbEntities.Archivo
                                 Where a.IdArchivo = promocion.IdArchivoImagenPoS
                                 Select a).Single()

                queryPromo.IdArchivoImagenPoS = promocion.IdArchivoImagenPoS
                queryPromo.UrlImagenPoS = queryFile.NombreArchivo

                ' The delete, the copy and its rollback run only when this Exists check returns
                ' False. Otherwise the code goes straight to the save with the new id and name.
                If File.Exists($"{folderImg}/{queryPromo.UrlImagenPoS}") = False Then
                    Try
                        ' Any delete error is swallowed so the copy below is still attempted.
                        File.Delete($"{folderImg}/{queryPromo.UrlImagenPoS}")
                    Catch ex As Exception
                    End Try
                    Try
                        ' When the copy fails, the new id and file name are discarded.
                        File.Copy($"{folderFile}/{queryPromo.UrlImagenPoS}", $"{folderImg}/{queryPromo.UrlImagenPoS}", True)
                    Catch ex As Exception
                        ' Reload overwrites the in-memory values with the stored row, dropping the
                        ' id and name set above before any save can write them.
                        _dbEntities.Entry(queryPromo).Reload()
                        Return False
                    End Try
                End If
                ' This save also persists the id and name set above.
                _dbEntities.SaveChanges()
            End If

            ' True means either that no image id was given or that the save ran.
            Return True

        End Function

        ''' <summary>
        ''' Follows the same flow as saveImagenPoS, but for IdArchivoImagenWeb and UrlImagenWeb. It
        ''' returns False only when the copy fails.
        ''' </summary>
        Private Function saveImagenWeb(ByVal idPromocionPuntos As Integer, ByVal promocion As PromocionPuntosSaveModel) As Boolean

            Dim queryPromo = (From p In _dbEntities.PromocionPuntos
                              Where p.IdPromocionPuntos = idPromocionPuntos
                              Select p).Single()

            Dim folderFile As String = HttpContext.Current.Server.MapPath("~/uploads")
            Dim folderImg As String = HttpContext.Current.Server.MapPath("~/images/promociones")

            If promocion.IdArchivoImagenWeb.HasValue AndAlso promocion.IdArchivoImagenWeb > 0 Then
                Dim queryFile = (From a In _dbEntities.Archivo
                                 Where a.IdArchivo = promocion.IdArchivoImagenWeb
                                 Select a).Single()

                queryPromo.IdArchivoImagenWeb = promocion.IdArchivoImagenWeb
                queryPromo.UrlImagenWeb = queryFile.NombreArchivo

                If File.Exists($"{folderImg}/{queryPromo.UrlImagenWeb}") = False Then
                    Try
                        File.Delete($"{folderImg}/{queryPromo.UrlImagenWeb}")
                    Catch ex As Exception
                    End Try
                    Try
                        File.Copy($"{folderFile}/{queryPromo.UrlImagenWeb}", $"{folderImg}/{queryPromo.UrlImagenWeb}", True)
                    Catch ex As Exception
                        ' As in the kiosk helper, reloading discards the web image id and name so
                        ' the later save cannot persist them.
                        _dbEntities.Entry(queryPromo).Reload()
                        Return False
                    End Try
                End If
                _dbEntities.SaveChanges()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Both route segments are required, and the token is checked against the caller's IP
        ''' before anything else runs.
        ''' </summary>
        <HttpPost()>
        <Route("promocionPuntos/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody()> promocion As PromocionPuntosSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            ' source only labels the error responses.
            Dim source As String = $"promocionPuntos/eliminar/{UUID}/{token}"

            Dim IP As String = System.Web.HttpContext.Current.Request.UserHostAddress

            ' ValidateToken is called here with True and the IP. Later calls pass False and an
            ' empty string and read the user and IP from the result.
            If ValidateToken(token, True, IP).Valido = False Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, source, "El token es inválido"))
            End If

            If Not Me.ModelState.IsValid Then
                Return Request.CreateResponse(HttpStatusCode.MethodNotAllowed, CreateError(HttpStatusCode.MethodNotAllowed, source, "El modelo envíado al WebAPI es inválido"))
            End If

            ' The promotion id comes from the body, not the URI. Single throws if that id does not
            ' exist, so no error response is built for that case.
            Dim queryPromo = (From p In _dbEntities.PromocionPuntos
                              Where p.IdPromocionPuntos = promocion.IdPromocionPuntos
                              Select p).Single()

            ' The DEL status is saved before the child rows go. A failure in the deletes below
            ' leaves the promotion marked DEL but still present.
            queryPromo.IdStatus = "DEL"
            _dbEntities.SaveChanges()

            ' Each child table is cleared with its own parameterized command. These commands run
            ' immediately, outside SaveChanges, and all finish before the parent row is removed.
            Dim sqlCategoria As String = "DELETE FROM PromocionPuntosCategoria WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim ParamsCat As New List(Of SqlParameter)
            ParamsCat.Add(New SqlParameter("@IdPromocionPuntos", promocion.IdPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sqlCategoria, ParamsCat.ToArray)

            Dim sqlProducto As String = "DELETE FROM PromocionPuntosProducto WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim ParamsProducto As New List(Of SqlParameter)
            ParamsProducto.Add(New SqlParameter("@IdPromocionPuntos", promocion.IdPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sqlProducto, ParamsProducto.ToArray)

            Dim sqlSegmento As String = "DELETE FROM PromocionPuntosSegmento WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim ParamsSegmento As New List(Of SqlParameter)
            ParamsSegmento.Add(New SqlParameter("@IdPromocionPuntos", promocion.IdPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sqlSegmento, ParamsSegmento.ToArray)

            Dim sqlSucursal As String = "DELETE FROM PromocionPuntosSucursal WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim ParamsSucursal As New List(Of SqlParameter)
            ParamsSucursal.Add(New SqlParameter("@IdPromocionPuntos", promocion.IdPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sqlSucursal, ParamsSucursal.ToArray)

            Dim sqlCodigo As String = "DELETE FROM PromocionPuntosCodigo WHERE IdPromocionPuntos = @IdPromocionPuntos"
            Dim ParamsCodigo As New List(Of SqlParameter)
            ParamsCodigo.Add(New SqlParameter("@IdPromocionPuntos", promocion.IdPromocionPuntos))
            _dbEntities.Database.ExecuteSqlCommand(sqlCodigo, ParamsCodigo.ToArray)

            ' queryPromo stays in memory after removal, so its id and name are still readable for
            ' the log below.
            _dbEntities.PromocionPuntos.Remove(queryPromo)
            _dbEntities.SaveChanges()

            ' Updating the date and user on the PromocionesPuntos sync row records that promotions
            ' changed. Single requires that row to exist.
            Dim querySync = (From a In _dbEntities.Sync
                             Where a.IdSync = "PromocionesPuntos"
                             Select a).Single()
            ' MexicoTime converts the server's Now, and the same conversion stamps the log entry.
            querySync.FechaEdicion = MexicoTime(Now)
            querySync.UsuarioEdicion = ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            Dim Log As New AlraTec.PoS.ClassLibrary.Log
            Log.Equipo = UUID
            Log.IP = ValidateToken(token, False, "").IP
            Log.Fecha = MexicoTime(Now)
            Log.Usuario = ValidateToken(token, False, "").Usuario
            Log.TipoItem1 = "Promoción de Puntos"
            Log.Item1 = CStr(queryPromo.IdPromocionPuntos)
            Log.TipoItem2 = "Promoción de Puntos"
            Log.Item2 = queryPromo.Nombre
            Log.Detalle = "SE ELIMINO LA PROMOCION DE PUNTOS"
            _dbEntities.Log.Add(Log)
            _dbEntities.SaveChanges()

            ' The response body is just True. Any earlier exception bypasses it.
            Return Request.CreateResponse(HttpStatusCode.OK, True)

        End Function

    End Class

End Namespace
