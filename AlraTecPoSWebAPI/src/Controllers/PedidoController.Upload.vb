Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Helpers
Imports AlraTec.PoS.WebAPI.Models
Imports System.Data.Entity
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports Newtonsoft.Json
Imports Flurl.Http
Imports OfficeOpenXml

Namespace Controllers
    Partial Public Class PedidoController
        Inherits ApiController

        ''' <summary>
        ''' Serves two order endpoints. getAllProductos checks the token, fetches stock from the SAP
        ''' web service, hands it to getAllProductos3 and returns the result sorted by product code.
        ''' upload stores the first multipart file under ~/uploads with its sent name and records an
        ''' Archivo row. It then scans worksheet 1 and counts the order columns that hold a positive
        ''' quantity. Failures in upload come back as HTTP 200 with Ok = False, except
        ''' HttpResponseException, which is rethrown.
        ''' </summary>
        <Route("pedido/getAllProductos/{idSucursal}/{idPedido}/{idTemporada}/{idNivel}/{token}")>
        <HttpGet()>
        Public Async Function getAllProductos(<FromUri()> idSucursal As String, <FromUri()> idPedido As String, <FromUri()> idTemporada As String, <FromUri()> idNivel As String, <FromUri()> token As String) As Task(Of HttpResponseMessage)

            Dim path As String = "pedido/getAllProductos/" + idSucursal + "/" + idPedido + "/" + idTemporada + "/" + idNivel + "/" + token
            Dim ip As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim wt = GlobalFunctions.ValidateToken(token, True, ip)

            If Not wt.Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, path, "El token es inválido"))
            End If

            ' Only this exact set of literal strings returns an empty list. A partial match goes
            ' on to the SAP call and to CInt(idPedido).
            If idSucursal = "null" And idPedido = "0" And idTemporada = "undefined" And idNivel = "undefined" Then
                Dim response = New List(Of Models.ProductoPedidoModel)
                Return Request.CreateResponse(HttpStatusCode.OK, response)
            End If

            Dim allProducts As List(Of Models.ProductoPedidoModel)

            Dim allExistenciasSAP = New List(Of ExistenciasSAPModel2)
            Try
                ' The timeout is 600 seconds. Any failure, including a timeout or bad JSON, is
                ' replaced by one generic exception, and the original error is lost.
                allExistenciasSAP = Await ("" + My.Settings.SAPWebService + "/existencias/getExistenciasParaPedido/" + idSucursal + "/" + token).WithTimeout(600).GetJsonAsync(Of List(Of ExistenciasSAPModel2))()


            Catch ex As System.Exception
                Throw New Exception("No es posible conectarse al servidor remoto")
            End Try

            ' CInt throws here when idPedido is not numeric.
            Dim data = getAllProductos3(idSucursal, CInt(idPedido), idTemporada, idNivel, allExistenciasSAP, token)

            allProducts = data.OrderBy(Function(a) a.CodigoProducto).Select(Function(a) a).ToList()

            Return Request.CreateResponse(HttpStatusCode.OK, allProducts)

        End Function


        <Route("pedido/upload")>
        Async Function upload() As Task(Of HttpResponseMessage)
            Try
                Using db As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                    db.Database.CommandTimeout = 300
                    Dim response As ArchivoModel = New ArchivoModel

                    ' This check runs before anything is read, so a non-multipart request gets 415
                    ' through the rethrow below.
                    If Not Request.Content.IsMimeMultipartContent() Then
                        Throw New HttpResponseException(HttpStatusCode.UnsupportedMediaType)
                    End If

                    Dim root As String = HttpContext.Current.Server.MapPath("~/uploads")
                    Dim provider = New MultipartFormDataStreamProvider(root)
                    ' The provider writes every file part into root under generated names, which
                    ' are kept in LocalFileName.
                    Await Request.Content.ReadAsMultipartAsync(provider)

                    For Each file In provider.FileData
                        Trace.WriteLine(file.Headers.ContentDisposition.FileName)
                        Trace.WriteLine($"Server file path: {file.LocalFileName}")
                    Next

                    ' Only the first file part is used. With no file parts this index throws, and
                    ' the general handler answers Ok = False.
                    Dim fileUploadObj = provider.FileData(0)
                    Dim tempFilePath = fileUploadObj.LocalFileName
                    ' Quotes around the content-disposition name are removed, and GetFileName
                    ' drops any directory part the client sent.
                    Dim originalFileName = Path.GetFileName(fileUploadObj.Headers.ContentDisposition.FileName.Replace("""", ""))
                    Dim uploadFilePath = Path.Combine(root, originalFileName)
                    ' A file with the same name in uploads is overwritten.
                    File.Copy(tempFilePath, uploadFilePath, True)
                    For Each archivoData As MultipartFileData In provider.FileData
                        File.Delete(archivoData.LocalFileName)
                    Next

                    Dim tr As New Archivo
                    With tr
                        ' Stores the date only, with the time set to midnight.
                        .Fecha = New DateTime(Now.Year, Now.Month, Now.Day)
                        .NombreArchivo = originalFileName


                        ' The last dot-part of the name without extension is taken as a version
                        ' and removed. "pedido.v2.xlsx" gives "pedido.v2", then "v2", then
                        ' "pedido.xlsx". "pedido.xlsx" gives "pedido", whose Replace of ".pedido"
                        ' changes nothing.
                        Dim len4 = Path.GetFileNameWithoutExtension(originalFileName).Split(".").Count
                        Dim version4 = Path.GetFileNameWithoutExtension(originalFileName).Split(".")(len4 - 1)
                        .NombreArchivoOriginal = Path.GetFileNameWithoutExtension(originalFileName).Replace("." + version4, "") + Path.GetExtension(originalFileName)
                        .Accion = "-"
                        .FechaCreacion = Now()
                        .UsuarioCreacion = "admin"
                    End With

                    db.Archivo.Add(tr)
                    ' Saving first assigns tr.IdArchivo. The row stays even if the workbook later
                    ' fails to open.
                    db.SaveChanges()


                    Dim xlPackage As ExcelPackage

                    ' Reads the copy in uploads, because the temporary files were already deleted.
                    Try
                        xlPackage = New ExcelPackage(New FileInfo(root + "\" + originalFileName))
                    Catch ex As Exception
                        response.Ok = False
                        response.Msg = "Existió un error al subir el archivo. " + ex.Message
                        Return Request.CreateResponse(HttpStatusCode.OK, response)
                    End Try

                    Dim worksheet As ExcelWorksheet = xlPackage.Workbook.Worksheets(1)


                    Dim cantidadPedidos As Integer = 0
                    Dim allPedidos As List(Of String) = New List(Of String)

                    Dim x2 As Integer = 8
                    ' Columns 8 to 100 are order columns when row 6 has a value. Rows 7 to 200
                    ' hold quantities. For example, a header in H6 and the value 3 in H9 add H6's
                    ' text once. Exit For stops at the first positive quantity, so each column
                    ' counts at most once.
                    For x2 = 8 To 100
                        If GlobalFunctions.ValorNoNuloOrEmpty(worksheet.Cells(6, x2).Value) Then

                            Dim y2 As Integer = 7
                            For y2 = 7 To 200
                                If GlobalFunctions.ValorNoNuloOrEmpty(worksheet.Cells(y2, x2).Value) AndAlso IsNumeric(worksheet.Cells(y2, x2).Value) AndAlso worksheet.Cells(y2, x2).Value > 0 Then
                                    cantidadPedidos += 1
                                    allPedidos.Add(CStr(worksheet.Cells(6, x2).Value))
                                    Exit For
                                End If
                            Next
                        End If
                    Next


                    xlPackage.Dispose()

                    response.IdArchivo = tr.IdArchivo
                    response.CantidadPedidos = cantidadPedidos
                    response.AllPedidos = allPedidos
                    response.Ok = True


                    Return Request.CreateResponse(HttpStatusCode.OK, response)
                End Using
            Catch ex As HttpResponseException
                Throw
            Catch ex As Exception
                Dim response As ArchivoModel = New ArchivoModel

                response.Ok = False
                response.Msg = "Existió un error al subir el archivo. " + ex.Message
                Return Request.CreateResponse(HttpStatusCode.OK, response)
            End Try
        End Function

    End Class

End Namespace
