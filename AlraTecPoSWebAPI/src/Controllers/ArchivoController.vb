Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Public Class ArchivoController
        Inherits ApiController

        ''' <summary>
        ''' One database context is created per controller instance and released in Dispose, so it
        ''' is shared only by the actions of a single request.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities

        Public Sub New()
            _dbEntities = New AlraTecPoSEntities()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                _dbEntities.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        <HttpPost>
        <Route("archivo/upload2")>
        Public Function upload2() As HttpResponseMessage

            ' The whole request body is read as one base64 string, blocking on Result. A body that
            ' is not valid base64 makes FromBase64String throw.
            Dim base64 As String = Request.Content.ReadAsStringAsync().Result

            Dim data As Byte() = Convert.FromBase64String(base64)

            ' The target name is fixed, so each call overwrites the same uploads/imagen.jpg.
            File.WriteAllBytes(HttpContext.Current.Server.MapPath("~/uploads") & "/imagen.jpg", data)

            Return Request.CreateResponse(HttpStatusCode.OK, True)

        End Function


        <Route("archivo/upload")>
        Public Async Function upload() As Task(Of HttpResponseMessage)

            If Not Request.Content.IsMimeMultipartContent() Then _
                Throw New HttpResponseException(HttpStatusCode.UnsupportedMediaType)

            ' The uploads folder serves two purposes: the provider writes its temporary part files
            ' there, and the final named copy is placed there too.
            Dim carpetaDestino As String = HttpContext.Current.Server.MapPath("~/" & "uploads")

            Dim provider = New MultipartFormDataStreamProvider(carpetaDestino)

            Try

                ' Each file part is streamed to a temporary file with a generated name. Its local
                ' path is recorded in provider.FileData.
                Await Request.Content.ReadAsMultipartAsync(provider)

                For Each archivoData As MultipartFileData In provider.FileData
                    Trace.WriteLine(archivoData.Headers.ContentDisposition.FileName)
                    Trace.WriteLine("Server file path: " & archivoData.LocalFileName)
                Next

                ' Only the first file part is kept. With no file parts, FileData(0) throws and the
                ' Catch returns a 500.
                Dim archivoUpload As String = provider.FileData(0).LocalFileName
                Dim archivoName As String = Path.GetFileName(provider.FileData(0).Headers.ContentDisposition.FileName _
                .Replace("""", ""))
                ' The base path ends with a separator so the prefix test below cannot match a
                ' sibling folder. For example, a name of ".." resolves to the parent folder, which
                ' lacks the trailing separator and so is rejected.
                Dim carpetaBase As String = Path.GetFullPath(carpetaDestino).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                Dim rutaDestino As String = Path.GetFullPath(Path.Combine(carpetaBase, archivoName))
                If String.IsNullOrEmpty(archivoName) OrElse
                   Not rutaDestino.StartsWith(carpetaBase, StringComparison.OrdinalIgnoreCase) Then
                    File.Delete(archivoUpload)
                    Return Request.CreateErrorResponse(HttpStatusCode.BadRequest, "Nombre de archivo no válido.")
                End If
                ' An existing file with the same name is overwritten.
                File.Copy(archivoUpload, rutaDestino, True)


                File.Delete(archivoUpload)
                ' NombreArchivoOriginal drops the last dot segment before the extension. For
                ' example, "foto.v2.jpg" becomes "foto.jpg", while "foto.jpg" stays "foto.jpg"
                ' because the ".foto" it would remove is not present.
                Dim archivo = New Archivo() With {
                        .Fecha = New Date(Now.Year, Now.Month, Now.Day),
                        .NombreArchivo = archivoName,
                        .NombreArchivoOriginal = Path.GetFileNameWithoutExtension(archivoName) _
                        .Replace("." & Path.GetFileNameWithoutExtension(archivoName).Split("."c)(Path.GetFileNameWithoutExtension(archivoName).Split("."c).Count - 1),
                                  "") & Path.GetExtension(archivoName),
                        .Accion = "-",
                        .FechaCreacion = Now,
                        .UsuarioCreacion = "admin"
                    }
                _dbEntities.Archivo.Add(archivo)
                _dbEntities.SaveChanges()

                ' The saved row is read back by the IdArchivo that SaveChanges set on the entity.
                ' The result is shaped as the API model.
                Dim guardado = (From a In _dbEntities.Archivo
                                Where a.IdArchivo = archivo.IdArchivo
                                Select New ArchivoModel() With {.IdArchivo = a.IdArchivo,
                                        .Accion = a.Accion,
                                        .NombreArchivo = a.NombreArchivo,
                                        .NombreArchivoOriginal = a.NombreArchivoOriginal
                                        }).Single

                Return Request.CreateResponse(HttpStatusCode.OK, guardado)

            Catch ex As Exception
                Return Request.CreateErrorResponse(HttpStatusCode.InternalServerError, ex)
            Finally
                ' Every temporary part file is removed on success, error and early return alike. A
                ' file already deleted above causes no error, because File.Delete ignores missing
                ' files.
                For Each archivoData As MultipartFileData In provider.FileData
                    File.Delete(archivoData.LocalFileName)
                Next
            End Try
        End Function

    End Class
End Namespace
