' Reads one order by its id into a PedidoModel, and imports an uploaded Excel workbook as the
' orders for a given date. importarExcel checks the token against the caller's IP address and
' finds the Archivo record and its file under ~/uploads. It then opens the workbook with EPPlus
' and checks whether orders already exist for that date. It either reports that conflict to the
' client or passes the worksheet, the date and an action code to saveNewPedidos. getPedido uses
' the shared _dbEntities context for lookups, while the import opens its own context on the
' "AlraTecAlmacenCnx" connection.
#Region "Imports"

Imports System.Data.Entity
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml

#End Region

Namespace Controllers

    Partial Public Class PedidoController
        Inherits ApiController

#Region "GET"

#Region "Pedidos"

        ''' <summary>
        ''' When no order matches, the result is an empty PedidoModel with Ok = False and a message,
        ''' not Nothing, so callers must test Ok before using the other fields.
        ''' </summary>
        Private Function getPedido(ByVal idPedido As String) As PedidoModel
            ' On the central server the order is read through a separate "AlraTecAlmacenCnx"
            ' connection. The season and level names are still read through _dbEntities.
            If My.Settings.ServidorCentral = True Then
                Using entities As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                ' Raises the command timeout to 300 seconds for queries on this context only. The
                ' context is disposed when the Using block ends, including through the Return
                ' inside it.
                entities.Database.CommandTimeout = 300
                ' The projection runs inside the query, so only the listed columns are fetched.
                ' SucursalTxt joins warehouse id and branch name, for example 12 and "Centro" give
                ' "12 - Centro". SingleOrDefault yields Nothing for no match and throws if two
                ' orders share the id.
                Dim p As PedidoModel = entities.Pedido _
                                                      .Where(Function(p2) p2.IdPedido = idPedido) _
                                                      .Select(Function(p3) New PedidoModel With {
                                                                  .IdPedido = p3.IdPedido,
                                                                  .Folio = p3.Folio,
                                                                  .Fecha = p3.Fecha,
                                                                  .IdSucursal = p3.IdSucursal,
                                                                  .SucursalTxt = p3.Sucursal.IdAlmacen & " - " & p3.Sucursal.Nombre,
                                                                  .IdStatus = p3.IdStatus,
                                                                  .StatusTxt = p3.Status.Nombre,
                                                                  .IdTemporada = p3.IdTipoTemporada,
                                                                  .IdNivel = p3.IdTipoNivel,
                                                                  .Comentarios = p3.Comentarios
                                                              }) _
                                                      .SingleOrDefault
                If p Is Nothing Then
                    p = New PedidoModel()
                    p.Ok = False
                    p.Msg = "No existe pedido con ese IdPedido"
                Else
                    ' The date texts are filled after the query has materialized, because these
                    ' helper calls are plain .NET methods that LINQ to Entities cannot translate
                    ' into SQL.
                    p.FechaTxt = GlobalFunctions.DateToWebApp(p.Fecha)
                    p.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(p.Fecha)
                    ' In this branch SingleOrDefault leaves TemporadaTxt and NivelTxt as Nothing
                    ' when no matching row exists.
                    p.TemporadaTxt = _dbEntities.TipoTemporada _
                                                .Where(Function(t) t.IdTipoTemporada = p.IdTemporada) _
                                                .Select(Function(t) t.Nombre) _
                                                .SingleOrDefault
                    p.NivelTxt = _dbEntities.TipoNivelPedido _
                                                .Where(Function(t) t.IdTipoNivelPedido = p.IdNivel) _
                                                .Select(Function(t) t.Nombre) _
                                                .SingleOrDefault
                    p.Ok = True
                End If
                Return p
                End Using
            Else
                ' Without a central server, the order and its lookups all come from the shared
                ' _dbEntities context.
                Dim p As PedidoModel = _dbEntities.Pedido _
                                                  .Where(Function(p2) p2.IdPedido = idPedido) _
                                                  .Select(Function(p3) New PedidoModel With {
                                                              .IdPedido = p3.IdPedido,
                                                              .Folio = p3.Folio,
                                                              .Fecha = p3.Fecha,
                                                              .IdSucursal = p3.IdSucursal,
                                                              .SucursalTxt = p3.Sucursal.IdAlmacen & " - " & p3.Sucursal.Nombre,
                                                              .IdStatus = p3.IdStatus,
                                                              .StatusTxt = p3.Status.Nombre,
                                                              .IdTemporada = p3.IdTipoTemporada,
                                                              .IdNivel = p3.IdTipoNivel,
                                                              .Comentarios = p3.Comentarios
                                                          }) _
                                                  .SingleOrDefault
                If p Is Nothing Then
                    p = New PedidoModel()
                    p.Ok = False
                    p.Msg = "No existe pedido con ese IdPedido"
                Else
                    p.FechaTxt = GlobalFunctions.DateToWebApp(p.Fecha)
                    p.FechaTxt2 = GlobalFunctions.FechaMayusculasMinusculas(p.Fecha)
                    ' Unlike the central branch, Single throws InvalidOperationException here if
                    ' the season or level row is missing or duplicated.
                    p.TemporadaTxt = _dbEntities.TipoTemporada _
                                                .Where(Function(t) t.IdTipoTemporada = p.IdTemporada) _
                                                .Select(Function(t) t.Nombre) _
                                                .Single
                    p.NivelTxt = _dbEntities.TipoNivelPedido _
                                                .Where(Function(t) t.IdTipoNivelPedido = p.IdNivel) _
                                                .Select(Function(t) t.Nombre) _
                                                .Single
                    p.Ok = True
                End If
                Return p
            End If
        End Function

#End Region

#End Region

#Region "POST"
        ''' <summary>
        ''' Every argument, including the token, travels in the URI. An invalid token gets 401 with
        ''' an error model. Other early outcomes return 200 with a text message, so clients must
        ''' read the body rather than the status code.
        ''' </summary>
        <HttpPost()>
        <Route("pedido/importar/{fechaTxt}/{idArchivo}/{accion}/{token}")>
        Public Function importarExcel(<FromUri()> ByVal fechaTxt As String,
                                      <FromUri()> ByVal idArchivo As Integer,
                                      <FromUri()> ByVal accion As String,
                                      <FromUri()> ByVal token As String) As HttpResponseMessage

            ' In the shown code this route text is used only to label the error model when the
            ' token is rejected.
            Dim controller As String = "pedido/importarExcel/" & fechaTxt & "/" & idArchivo & "/" & accion & "/" & token

            ' checar vigencia del token
            Dim clientIP As String = System.Web.HttpContext.Current.Request.UserHostAddress
            Dim tokenInfo = GlobalFunctions.ValidateToken(token, True, clientIP)
            If Not tokenInfo.Valido Then
                Dim errorModel = GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, controller, "El token es inválido")
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, errorModel)
            End If

            Dim Msg As String = "OK"
            ' This context is separate from _dbEntities, so the file lookup and the date check
            ' read through the "AlraTecAlmacenCnx" connection.
            Dim entities As New AlraTecPoSEntities("AlraTecAlmacenCnx")
            entities.Database.CommandTimeout = 300

            Dim qFile = From a In entities.Archivo
                        Where a.IdArchivo = idArchivo
            Dim nuevoFile As Archivo = (From a In qFile
                                        Select a).SingleOrDefault

            ' A missing Archivo record and a missing physical file give the same message.
            If nuevoFile Is Nothing Then
                Msg = "El archivo no existe en el servidor."
                Return Request.CreateResponse(HttpStatusCode.OK, Msg)
            End If

            ' The stored file name is appended to the mapped uploads folder with a "/" separator.
            Dim fullPath As String = System.Web.HttpContext.Current.Server.MapPath("~/uploads") & "/" & nuevoFile.NombreArchivo

            Dim fileExiste As Boolean = IO.File.Exists(fullPath)
            If fileExiste = False Then
                Msg = "El archivo no existe en el servidor."
                Return Request.CreateResponse(HttpStatusCode.OK, Msg)
            End If

            Dim package As ExcelPackage
            Try
                ' Opening a file that is not a valid workbook throws. The exception text is
                ' appended to the message returned to the client.
                package = New ExcelPackage(New IO.FileInfo(fullPath))
            Catch ex As Exception
                Msg = "El archivo no tiene un formato XLS válido. " & ex.Message
                Return Request.CreateResponse(HttpStatusCode.OK, Msg)
            End Try
            ' Only the worksheet at index 1 is passed on; any other sheets are ignored.
            Dim workSheet = package.Workbook.Worksheets(1)

            ' The date comes from the URI text and is compared for exact equality with
            ' Pedido.Fecha.
            Dim fecha As Date = GlobalFunctions.ConvertToDate(fechaTxt)

            ' verificar si la fecha ya está en Pedido
            Dim existe As Boolean = (From p1 In entities.Pedido
                                     Where p1.Fecha = fecha
                                     Select p1).Count > 0

            ' Sequence of choices: if orders exist and accion is "N", the client gets "Existe:"
            ' plus the date in English and nothing is saved. If orders exist and accion is
            ' anything else, that accion is passed on with a replacement note. If no orders exist,
            ' "N" and an empty note are sent whatever accion was, so "N" on a fresh date still
            ' imports.
            If existe And accion = "N" Then
                Msg = "Existe:" & GlobalFunctions.FechaMayusculasMinusculasIngles(fecha)
                ' The package is released on this early return because the worksheet is not used
                ' after it.
                package.Dispose()
                Return Request.CreateResponse(HttpStatusCode.OK, Msg)
            End If

            Dim result As HttpResponseMessage
            If existe Then
                result = saveNewPedidos(fecha, nuevoFile, accion, token, workSheet, "SE IMPORTO UN ARCHIVO XLS (REEMPLAZO)")
            Else
                result = saveNewPedidos(fecha, nuevoFile, "N", token, workSheet, "")
            End If

            ' Disposal waits until saveNewPedidos has finished, since the worksheet belongs to
            ' this package.
            package.Dispose()
            Return result

        End Function

#End Region

    End Class

End Namespace
