Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Sends the uploaded file under ~/uploads whose stored name comes from the Archivo row
        ''' with this id. The response always carries the .xlsx spreadsheet content type and is
        ''' offered as a download named after NombreArchivoOriginal. An unknown id answers HTTP 200
        ''' with a message string instead of a file.
        ''' </summary>
        <HttpGet> <Route("pedido/getFile/{idArchivo}")>
        Public Function getFile(<FromUri> idArchivo As Int32) As HttpResponseMessage 'WEB API 2
            ' On the main context, SingleOrDefault gives Nothing for an unknown id and throws if
            ' several rows share it.
            Dim archivo = _dbEntities.Archivo.Where(Function(a) a.IdArchivo = idArchivo).Select(Function(a) a).SingleOrDefault

            If Not (archivo Is Nothing) Then
                Dim path = HttpContext.Current.Server.MapPath("~/uploads/" + archivo.NombreArchivo)
                ' FileStream throws if the row exists but the file is not on disk. The stream goes
                ' to StreamContent, which disposes it along with the response.
                Dim fileStream = New FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim response = New HttpResponseMessage(HttpStatusCode.OK)
                response.Content = New StreamContent(fileStream)
                response.Content.Headers.ContentType = New MediaTypeHeaderValue("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet")
                ' Spaces in the original name become underscores, so "pedido sucursal.xlsx"
                ' becomes "pedido_sucursal.xlsx".
                response.Content.Headers.Add("content-disposition", "attachment; filename=" + archivo.NombreArchivoOriginal.Replace(" ", "_"))
                Return response
            Else
                Dim message = "El archivo no existe en el servidor."
                Return Request.CreateResponse(Of String)(HttpStatusCode.OK, message)
            End If
        End Function

        ''' <summary>
        ''' Lists the files recorded in the warehouse database for one date, skipping rows whose
        ''' Accion is "-", ordered by IdArchivo, with display texts for the date and the creation
        ''' time. Any exception is answered with HTTP 202 and the exception message as the body.
        ''' </summary>
        <HttpGet> <Route("pedido/getAllArchivos/{fechaTxt}/{token}")>
        Public Function getAllArchivos(<FromUri> fechaTxt As String, <FromUri> token As String) As HttpResponseMessage 'WEB API 2

            Try

                ' This error label leaves out fechaTxt.
                Dim resource = "pedido/getAllArchivos/" + token

                Dim hostName As String = HttpContext.Current.Request.UserHostAddress
                Dim tokenValidation = GlobalFunctions.ValidateToken(token, True, hostName)

                If Not tokenValidation.Valido Then
                    Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, resource, "El token es inválido"))
                End If

                ' Using disposes the warehouse context, and its commands may run for up to 300
                ' seconds.
                Using _almacenEntities As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                _almacenEntities.Database.CommandTimeout = 300

                Dim fecha = GlobalFunctions.ConvertToDate(fechaTxt)

                Dim archivos = _almacenEntities.Archivo.Where(Function(a) a.Fecha = fecha And a.Accion <> "-").OrderBy(Function(a) a.IdArchivo).Select(Function(a) New ArchivoModel With {
                    .IdArchivo = a.IdArchivo,
                    .Fecha = a.Fecha,
                    .NombreArchivo = a.NombreArchivo,
                    .NombreArchivoOriginal = a.NombreArchivoOriginal,
                    .Accion = a.Accion,
                    .FechaCreacion = a.FechaCreacion,
                    .UsuarioCreacionTxt = a.UsuarioCreacion
                }).ToList

                ' The display texts are filled after ToList because LINQ to Entities cannot
                ' translate the GlobalFunctions calls into SQL.
                For Each a In archivos
                    a.FechaTxt = GlobalFunctions.FechaMayusculasMinusculas(a.Fecha)
                    a.FechaCreacionTxt = GlobalFunctions.FechaHoraMayusculasMinusculas(a.FechaCreacion)
                Next

                Return Request.CreateResponse(Of List(Of ArchivoModel))(HttpStatusCode.OK, archivos)
                End Using
            Catch ex As Exception
                Return Request.CreateResponse(Of String)(HttpStatusCode.Accepted, ex.Message.ToString())
            End Try

        End Function

        ''' <summary>
        ''' Tells a store whether to show the reminder to place today's order. The answer is the
        ''' delivery hour as "h:mm tt" text, or "-" for no reminder. A reminder needs a
        ''' SucursalPedido row with a season, a non-Nothing column for today's weekday in that
        ''' season's set, and a Hora, with the current time past two hours before it. Store "015"
        ''' then always gets it. Other stores get it only while they have no non-cancelled SUC order
        ''' dated today.
        ''' </summary>
        <HttpGet> <Route("pedido/getNotificacion/{idSucursal}/{token}")>
        Public Function getNotificacion(<FromUri> idSucursal As String, <FromUri> token As String) As HttpResponseMessage 'WEB API 2
            Dim resource = "pedido/getNotificacion/" + idSucursal + "/" + token

            Dim hostName As String = HttpContext.Current.Request.UserHostAddress
            Dim tokenValidation = GlobalFunctions.ValidateToken(token, True, hostName)

            If Not tokenValidation.Valido Then
                Return Request.CreateResponse(Of ErrorModel)(HttpStatusCode.Unauthorized, GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, resource, "El token es inválido"))
            End If

            Dim esMostrarNotificacion As Boolean = False

            ' FirstOrDefault takes the first row when several exist. No row leads to "-".
            Dim sucursal = _dbEntities.SucursalPedido.Where(Function(p) p.IdSucursal = idSucursal).Select(Function(p) p).FirstOrDefault

            If Not sucursal Is Nothing AndAlso sucursal.IdTipoTemporada IsNot Nothing Then
                Dim tiempoEntrega As Boolean = False
                Dim estaVigente As Boolean = False

                ' The weekday and the times use the server clock (Today and Now), not MexicoTime.
                Dim dia = Today.DayOfWeek

                ' The season is compared in lower case, so "Baja" and "BAJA" both match. Any other
                ' season leaves tiempoEntrega False.
                If sucursal.IdTipoTemporada.ToLower = "baja" Then
                    Select Case dia
                        Case DayOfWeek.Monday
                            ' The 0 or 1 is converted to Boolean: a Nothing column gives False and
                            ' any value gives True.
                            tiempoEntrega = If(sucursal.Baja_Lun Is Nothing, 0, 1)
                        Case DayOfWeek.Tuesday
                            tiempoEntrega = If(sucursal.Baja_Mar Is Nothing, 0, 1)
                        Case DayOfWeek.Wednesday
                            tiempoEntrega = If(sucursal.Baja_Mie Is Nothing, 0, 1)
                        Case DayOfWeek.Thursday
                            tiempoEntrega = If(sucursal.Baja_Jue Is Nothing, 0, 1)
                        Case DayOfWeek.Friday
                            tiempoEntrega = If(sucursal.Baja_Vie Is Nothing, 0, 1)
                        Case DayOfWeek.Saturday
                            tiempoEntrega = If(sucursal.Baja_Sab Is Nothing, 0, 1)
                        Case DayOfWeek.Sunday
                            tiempoEntrega = If(sucursal.Baja_Dom Is Nothing, 0, 1)
                    End Select
                ElseIf sucursal.IdTipoTemporada.ToLower = "alta" Then
                    Select Case dia
                        Case DayOfWeek.Monday
                            tiempoEntrega = If(sucursal.Alta_Lun Is Nothing, 0, 1)
                        Case DayOfWeek.Tuesday
                            tiempoEntrega = If(sucursal.Alta_Mar Is Nothing, 0, 1)
                        Case DayOfWeek.Wednesday
                            tiempoEntrega = If(sucursal.Alta_Mie Is Nothing, 0, 1)
                        Case DayOfWeek.Thursday
                            tiempoEntrega = If(sucursal.Alta_Jue Is Nothing, 0, 1)
                        Case DayOfWeek.Friday
                            tiempoEntrega = If(sucursal.Alta_Vie Is Nothing, 0, 1)
                        Case DayOfWeek.Saturday
                            tiempoEntrega = If(sucursal.Alta_Sab Is Nothing, 0, 1)
                        Case DayOfWeek.Sunday
                            tiempoEntrega = If(sucursal.Alta_Dom Is Nothing, 0, 1)
                    End Select
                End If

                If tiempoEntrega Then
                    If sucursal.Hora IsNot Nothing Then
                        ' Only the hour and minute of Hora are used, placed on today's date.
                        Dim horaEntrega = New System.DateTime(Now.Year, Now.Month, Now.Day, Convert.ToDateTime(sucursal.Hora).Hour, Convert.ToDateTime(sucursal.Hora).Minute, 0)

                        ' Hora 14:30 opens the window at 12:30, so at 12:45 estaVigente is True.
                        ' The window has no upper limit, so it stays True until midnight.
                        Dim diferencia = horaEntrega.AddHours(-2)

                        If Now > diferencia Then

                            estaVigente = True
                        End If

                        If estaVigente Then
                            If idSucursal = "015" Then
                                esMostrarNotificacion = True
                            Else
                                ' This is midnight today, so only orders whose Fecha is exactly
                                ' today's date with a zero time are counted.
                                Dim fechaPedido = New System.DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)

                                Dim pedidos = _dbEntities.Pedido.Where(Function(p) p.IdSucursal = idSucursal And p.Fecha = fechaPedido And p.IdTipoPedido = "SUC" And p.IdStatus <> "CAN").Select(Function(p) p.IdPedido).Count

                                If pedidos = 0 Then
                                    esMostrarNotificacion = True
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            If esMostrarNotificacion Then
                ' Hora 14:30 gives "2:30" followed by the server culture's AM/PM designator.
                Dim hora As String = Convert.ToDateTime(sucursal.Hora).ToString("h:mm tt")

                Return Request.CreateResponse(Of String)(HttpStatusCode.OK, hora)
            Else
                Return Request.CreateResponse(Of String)(HttpStatusCode.OK, "-")
            End If

        End Function

    End Class
End Namespace
