' Handles two jobs for promotions through the shared _dbEntities context: attaching an uploaded
' web image, and removing a promotion through a POST endpoint. The removal either flags the
' promotion "DEL" when any sale references it, or deletes its child rows and the promotion inside
' one transaction. In both cases it then stamps the "Promociones" sync row with the time and user,
' and writes a log entry. Each of these steps calls SaveChanges separately, so a later failure
' leaves the earlier steps stored.
Imports System.Data.Entity
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PromocionController
        Inherits ApiController

        ''' <summary>
        ''' Throws if the promotion or the referenced file record does not exist, or the copy
        ''' fails; otherwise always returns True.
        ''' </summary>
        Private Function saveImagenWeb(idPromocion As Integer, promocion As PromocionSaveModel) As Boolean
            ' Single throws when no promotion has this id, before any file or database change.
            Dim dbPromocion As Promocion = _dbEntities.Promocion.Single(Function(p) p.IdPromocion = idPromocion)
            Dim rootPath As String = HttpContext.Current.Server.MapPath("~/uploads")
            Dim imagesPath As String = HttpContext.Current.Server.MapPath("~/images/promociones")
            ' An id of zero or less means no image was chosen: nothing is changed or saved, and
            ' True is still returned.
            If promocion.IdArchivoImagenWeb > 0 Then
                Dim dbArchivo As Archivo = _dbEntities.Archivo.Single(Function(a) a.IdArchivo = promocion.IdArchivoImagenWeb)
                dbPromocion.IdArchivoImagenWeb = promocion.IdArchivoImagenWeb
                ' Only the bare file name is stored; the same name is joined to both the uploads
                ' folder and the images folder below.
                dbPromocion.UrlImagenWeb = dbArchivo.NombreArchivo
                ' The upload is copied into the public images folder only when it is not already
                ' there; copy errors are rethrown so the new file name is not saved.
                If Not File.Exists(imagesPath & "/" & dbPromocion.UrlImagenWeb) Then
                    Try
                        File.Delete(imagesPath & "/" & dbPromocion.UrlImagenWeb)
                    Catch ex As Exception
                    End Try
                    Try
                        ' The source is the uploads folder, and the overwrite flag replaces any
                        ' file of the same name in the images folder.
                        File.Copy(rootPath & "/" & dbPromocion.UrlImagenWeb, imagesPath & "/" & dbPromocion.UrlImagenWeb, True)
                    Catch ex As Exception
                        Throw
                    End Try
                End If
                _dbEntities.SaveChanges()
            End If
            Return True
        End Function

        <HttpPost()>
        <Route("promocion/eliminar/{UUID}/{token}")>
        Public Function eliminar(<FromBody()> promocion As PromocionSaveModel, <FromUri()> UUID As String, <FromUri()> token As String) As HttpResponseMessage
            ' This route string is used only inside the error bodies.
            Dim url As String = "promocion/eliminar/" & UUID & "/" & token
            Dim myHost As String = HttpContext.Current.Request.UserHostAddress
            ' Only this first check passes the caller's host address; the later calls pass False
            ' and an empty host, and only read the user and IP from the token.
            Dim validToken = GlobalFunctions.ValidateToken(token, True, myHost)
            If Not validToken.Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, url, "El token es inválido"))
            End If
            ' The model is checked only after the token passes, and an invalid model answers 405
            ' rather than 400.
            If Not ModelState.IsValid Then Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.MethodNotAllowed, GlobalFunctions.CreateError(HttpStatusCode.MethodNotAllowed, url, "El modelo envíado al WebAPI es inválido"))

            ' Single throws for an unknown id, so the caller gets an unhandled error instead of an
            ' ErrorModel.
            Dim dbPromocion As Promocion = _dbEntities.Promocion.Single(Function(p) p.IdPromocion = promocion.IdPromocion)

            ' When any sale row points at the promotion, its row and child rows stay, and only
            ' IdStatus becomes "DEL".
            If _dbEntities.VentaProducto.Count(Function(v) v.IdPromocion = promocion.IdPromocion) > 0 Then
                dbPromocion.IdStatus = "DEL"
                _dbEntities.SaveChanges()
            Else

                ' The five child tables are cleared with parameterized SQL before the parent row
                ' is removed, so no child row is left pointing at it. If any step fails before
                ' Commit, disposing the transaction rolls all of them back.
                Using transaccion As DbContextTransaction = _dbEntities.Database.BeginTransaction()
                Dim sqlCommand As String = "DELETE FROM PromocionCategoria WHERE IdPromocion = @IdPromocion"
                Dim sqlParameter As New List(Of SqlClient.SqlParameter)
                sqlParameter.Add(New SqlClient.SqlParameter("@IdPromocion", promocion.IdPromocion))
                _dbEntities.Database.ExecuteSqlCommand(sqlCommand, sqlParameter.ToArray())

                sqlCommand = "DELETE FROM PromocionProducto WHERE IdPromocion = @IdPromocion"
                sqlParameter = New List(Of SqlClient.SqlParameter)
                sqlParameter.Add(New SqlClient.SqlParameter("@IdPromocion", promocion.IdPromocion))
                _dbEntities.Database.ExecuteSqlCommand(sqlCommand, sqlParameter.ToArray())

                sqlCommand = "DELETE FROM PromocionSegmento WHERE IdPromocion = @IdPromocion"
                sqlParameter = New List(Of SqlClient.SqlParameter)
                sqlParameter.Add(New SqlClient.SqlParameter("@IdPromocion", promocion.IdPromocion))
                _dbEntities.Database.ExecuteSqlCommand(sqlCommand, sqlParameter.ToArray())

                sqlCommand = "DELETE FROM PromocionSucursal WHERE IdPromocion = @IdPromocion"
                sqlParameter = New List(Of SqlClient.SqlParameter)
                sqlParameter.Add(New SqlClient.SqlParameter("@IdPromocion", promocion.IdPromocion))
                _dbEntities.Database.ExecuteSqlCommand(sqlCommand, sqlParameter.ToArray())

                sqlCommand = "DELETE FROM PromocionCodigo WHERE IdPromocion = @IdPromocion"
                sqlParameter = New List(Of SqlClient.SqlParameter)
                sqlParameter.Add(New SqlClient.SqlParameter("@IdPromocion", promocion.IdPromocion))
                _dbEntities.Database.ExecuteSqlCommand(sqlCommand, sqlParameter.ToArray())

                _dbEntities.Promocion.Remove(dbPromocion)
                _dbEntities.SaveChanges()
                ' The commit happens only after SaveChanges has removed the promotion row inside
                ' the same transaction.
                transaccion.Commit()
                End Using

            End If

            ' This runs after either branch, once the delete or flag is already stored. Single
            ' throws if the "Promociones" row is missing.
            Dim dbSync As Sync = _dbEntities.Sync.Single(Function(a) a.IdSync = "Promociones")
            dbSync.FechaEdicion = GlobalFunctions.MexicoTime(Now)
            dbSync.UsuarioEdicion = GlobalFunctions.ValidateToken(token, False, "").Usuario
            _dbEntities.SaveChanges()

            Dim dbLog As New Log
            dbLog.Equipo = UUID
            dbLog.IP = GlobalFunctions.ValidateToken(token, False, "").IP
            dbLog.Fecha = GlobalFunctions.MexicoTime(Now)
            dbLog.Usuario = GlobalFunctions.ValidateToken(token, False, "").Usuario
            dbLog.TipoItem1 = "Promoción"
            ' dbPromocion still holds its id and name in memory after removal, so the log can
            ' quote them even when the row is gone.
            dbLog.Item1 = CStr(dbPromocion.IdPromocion)
            dbLog.TipoItem2 = "Promoción"
            dbLog.Item2 = dbPromocion.Nombre
            dbLog.Detalle = "SE ELIMINO LA PROMOCION"
            _dbEntities.Log.Add(dbLog)
            _dbEntities.SaveChanges()

            Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, True)
        End Function

    End Class

End Namespace
