' Turns an uploaded order spreadsheet into per-branch orders for one date. It first stamps the
' stored Archivo with the caller and the action, then matches the sheet's product rows to Producto
' by code and its quantity columns to Sucursal by the header cell address, building one
' PedidoProducto per positive cell. Branches are then handled in Orden sequence: the code decides
' whether to create an order or, in replace mode, to cancel the latest one; it numbers each new
' Pedido from the branch counter and attaches its lines. The caller always gets HTTP 200, with
' "OK:n" on success or an error sentence otherwise.
Imports System.Collections.Generic
Imports System.Data.Entity
Imports System.Data.Entity.Validation
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports OfficeOpenXml
Imports System.Web.Http.Description
Imports System.Web.Script.Serialization
Imports AlraTec.PoS.WebAPI.Utilities
Imports Newtonsoft.Json
Imports Flurl
Imports Flurl.Http

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' accion is compared against "R" (replace) and "A" (add); an empty logText falls back to a
        ''' default log detail.
        ''' </summary>
        Private Function saveNewPedidos(fecha As Date, newArchivo As Archivo, accion As String, token As String, ws1 As ExcelWorksheet, logText As String) As HttpResponseMessage
            Dim response As HttpResponseMessage
            Dim dbEntities As New AlraTecPoSEntities("AlraTecAlmacenCnx")
            ' The timeout is in seconds, giving the raw product query and the repeated SaveChanges
            ' calls up to five minutes.
            dbEntities.Database.CommandTimeout = 300

            Dim resultstr As String
            resultstr = "OK"

            Dim nombreUsuario As String = ValidateToken(token, False, "").Usuario

            Try
                ' Single throws when the file record is missing, which ends in the catch block's
                ' generic error text.
                Dim archivo As Archivo = dbEntities.Archivo.Single(Function(a) a.IdArchivo = newArchivo.IdArchivo)
                archivo.UsuarioCreacion = nombreUsuario

                archivo.Accion = accion

                ' This save is committed on its own, so the action and user stay recorded even if
                ' the import below fails.
                dbEntities.SaveChanges()

                Dim newLog As New Log
                newLog.Equipo = ValidateToken(token, False, "").IP
                newLog.IP = ValidateToken(token, False, "").IP
                newLog.Fecha = MexicoTime(Now)
                newLog.Usuario = nombreUsuario
                newLog.TipoItem1 = "Archivo"
                newLog.Item1 = newArchivo.IdArchivo
                newLog.TipoItem2 = "Archivo"
                newLog.Item2 = newArchivo.NombreArchivo
                ' The log is only queued here and is written by the next SaveChanges on this
                ' context.
                newLog.Detalle = IIf(logText = "", "SE IMPORTO UN ARCHIVO XLS", logText)

                dbEntities.Log.Add(newLog)

                Dim strSQLProd As String
                ' codigo is aliased to CodigoProducto so SqlQuery can map it onto the
                ' ProductoModel property used for matching.
                strSQLProd = "SELECT p.*, p.codigo as CodigoProducto
                                     FROM producto p"

                Dim Productos As List(Of ProductoModel)

                Productos = dbEntities.Database.SqlQuery(Of ProductoModel)(strSQLProd).ToList()

                Dim sucursales As List(Of SucursalModel)

                sucursales = (From s In dbEntities.Sucursal
                             Select New SucursalModel With {
                                .IdSucursal = s.IdSucursal,
                                .PedidoColumnIndex = s.PedidoColumnIndex,
                                .Orden = s.Orden}).ToList()

                Dim newProds As New List(Of PedidoProducto)
                Dim prodCount As Integer = 0

                ' Product codes are read from column 2 of rows 7 to 200. Codes with no matching
                ' product are skipped silently, and SingleOrDefault throws if two products share a
                ' code.
                For i = 7 To 200
                    If ValorNoNuloOrEmpty(ws1.Cells(i, 2).Value) Then
                        Dim newProdCode As String = ws1.Cells(i, 2).Value
                        Dim prod As ProductoModel = (From p In Productos Where p.CodigoProducto = newProdCode).SingleOrDefault()

                        If prod IsNot Nothing Then
                            prodCount += 1
                            ' Columns 7 to 100 hold quantities. For column 7, the header Address
                            ' is "G6", so a branch's PedidoColumnIndex must hold the full cell
                            ' address, including the row.
                            For j = 7 To 100
                                ' Empty, zero and negative cells create no line.
                                If ValorNoNuloOrEmpty(ws1.Cells(i, j).Value) AndAlso ws1.Cells(i, j).Value > 0 Then
                                    Dim colLetter As String = ws1.Cells(6, j).Address
                                    Dim sucursal As SucursalModel = (From s In sucursales Where s.PedidoColumnIndex = colLetter).SingleOrDefault()
                                    If sucursal IsNot Nothing Then

                                        Dim newPedProd As New PedidoProducto

                                        newPedProd.Fecha = fecha
                                        newPedProd.IdStatus = "PEN"
                                        newPedProd.IdSucursal = sucursal.IdSucursal
                                        newPedProd.IdProducto = prod.IdProducto
                                        newPedProd.CodigoProducto = prod.CodigoProducto
                                        ' Convert.ToInt32 rounds fractional cell values instead of
                                        ' rejecting them.
                                        newPedProd.Cantidad = Convert.ToInt32(ws1.Cells(i, j).Value)
                                        newPedProd.FechaCreacion = MexicoTime(Now)
                                        newPedProd.UsuarioCreacion = nombreUsuario
                                        newPedProd.Orden = sucursal.Orden
                                        newProds.Add(newPedProd)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                ' Only non-cancelled orders and lines for this date are loaded, which drives both
                ' the existence check and the replace comparison.
                Dim pedidos As List(Of Pedido) = dbEntities.Pedido.Where(Function(p) p.Fecha = fecha And p.IdStatus <> "CAN").ToList()
                Dim pedidoProductos As List(Of PedidoProducto) = dbEntities.PedidoProducto.Where(Function(p) p.Fecha = fecha And p.IdStatus <> "CAN").ToList()

                ' Distinct keeps the first occurrence, so branches are processed by ascending
                ' Orden.
                Dim sucursalesPedidos As List(Of String) = newProds.OrderBy(Function(p) p.Orden).Select(Function(p) p.IdSucursal).Distinct().ToList()

                For Each sucursal In sucursalesPedidos
                    Dim addProd As Boolean = False

                    Dim pedidoExisting As Boolean = pedidos.Where(Function(p) p.IdSucursal = sucursal).Select(Function(p) p.IdPedido).Count() > 0
                    ' In replace mode, the branch's newest order is compared with the sheet by
                    ' product id only. Any product added or removed sets addProd, but changed
                    ' quantities on the same products leave the existing order untouched.
                    If pedidoExisting AndAlso accion = "R" Then
                        Dim sucPedido As Integer = pedidos.Where(Function(p) p.IdSucursal = sucursal).Select(Function(p) p.IdPedido).Max()
                        Dim sucPedidos As List(Of PedidoProducto) = (From p In pedidoProductos Where p.IdPedido = sucPedido AndAlso p.IdSucursal = sucursal Select p).ToList()
                        Dim newSucPedidos As List(Of PedidoProducto) = (From p In newProds Where p.IdSucursal = sucursal Select p).ToList()
                        For Each p In sucPedidos
                            ' SingleOrDefault throws if the sheet lists the same product twice for
                            ' one branch.
                            If newSucPedidos.Where(Function(a) a.IdProducto = p.IdProducto).SingleOrDefault() Is Nothing Then
                                addProd = True
                            End If
                        Next
                        For Each ns In newSucPedidos
                            If (sucPedidos.Where(Function(a) a.IdProducto = ns.IdProducto).SingleOrDefault() Is Nothing) Then
                                addProd = True
                            End If
                        Next
                        If addProd Then
                            ' The newest order for the branch and date is cancelled, together with
                            ' all of that branch's lines for the date.
                            dbEntities.Pedido.Where(Function(p) p.Fecha = fecha And p.IdSucursal = sucursal).OrderByDescending(Function(p) p.IdPedido).First().IdStatus = "CAN"
                            Dim pedProdCancel As List(Of PedidoProducto) = dbEntities.PedidoProducto.Where(Function(p) p.Fecha = fecha And p.IdSucursal = sucursal).ToList()
                            For Each p In pedProdCancel
                                p.IdStatus = "CAN"
                            Next
                            dbEntities.SaveChanges()
                        End If
                    End If

                    ' A new order is made when the branch has none for the date, in add mode, or
                    ' when a replace found differences. Replace mode with an identical product set
                    ' creates nothing.
                    If pedidoExisting = False Or accion = "A" Or (accion = "R" And addProd) Then
                        Dim newPedido As New Pedido

                        With newPedido
                            Dim newSucursal As Sucursal = _dbEntities.Sucursal.Single(Function(s) s.IdSucursal = sucursal)
                            ' Pedido1 holds two year digits followed by a four-digit sequence.
                            ' Zero starts at the current year's 0001; a stored 250041 becomes
                            ' 250042 while the year still reads 25, and otherwise restarts at
                            ' 0001.
                            If newSucursal.Pedido1 = 0 Then
                                newSucursal.Pedido1 = CInt(MexicoTime(Now).ToString("yy") & "0001")
                            Else
                                Dim pedNum As Integer = newSucursal.Pedido1
                                Dim years As String = pedNum.ToString.Substring(0, 2)
                                If years = MexicoTime(Now).ToString("yy") Then
                                    newSucursal.Pedido1 = newSucursal.Pedido1 + 1
                                Else
                                    newSucursal.Pedido1 = CInt(MexicoTime(Now).ToString("yy") & "0001")
                                End If
                            End If
                            ' The folio combines the branch ticket code, "-PS" and the counter
                            ' value, for example ABC-PS250042.
                            .Folio = newSucursal.TicketCodigo & "-PS" & newSucursal.Pedido1
                            .IdArchivo = newArchivo.IdArchivo
                            .Fecha = fecha
                            .IdSucursal = sucursal
                            .IdStatus = "PEN"
                            .FechaCreacion = MexicoTime(Now)
                            .UsuarioCreacion = nombreUsuario
                        End With
                        dbEntities.Pedido.Add(newPedido)
                        ' Saving first makes the generated IdPedido available for the lines below.
                        ' The counter is saved only after this, on the other context.
                        dbEntities.SaveChanges()
                        ' The branch's order counter is kept in the PoS database.
                        _dbEntities.SaveChanges()

                        Dim addPedProd As List(Of PedidoProducto) = (From a In newProds Where a.IdSucursal = sucursal Select a).ToList()

                        ' These are the same objects held in newProds, so each branch's lines get
                        ' the id of their own order.
                        For Each pp In addPedProd
                            pp.IdPedido = newPedido.IdPedido
                        Next

                        dbEntities.PedidoProducto.AddRange(addPedProd)
                        dbEntities.SaveChanges()
                    End If
                Next

                Dim newLogPedido As New Log
                newLogPedido.Equipo = ValidateToken(token, False, "").IP
                newLogPedido.IP = ValidateToken(token, False, "").IP
                newLogPedido.Fecha = MexicoTime(Now)
                newLogPedido.Usuario = ValidateToken(token, False, "").Usuario
                newLogPedido.TipoItem1 = "Archivo"
                newLogPedido.Item1 = newArchivo.IdArchivo
                newLogPedido.TipoItem2 = "Pedido"
                newLogPedido.Item2 = FechaMayusculasMinusculas(fecha)
                If accion = "R" Then
                    newLogPedido.Detalle = "SE REEMPLAZARON LOS PEDIDOS DE LAS SUCURSALES"
                Else
                    newLogPedido.Detalle = "SE AGREGARON LOS PEDIDOS DE LAS SUCURSALES"
                End If

                dbEntities.Log.Add(newLogPedido)
                dbEntities.SaveChanges()

                ' The count covers distinct branches with any Pedido linked to this file,
                ' regardless of status.
                Dim rowCount As Integer = dbEntities.Pedido.Where(Function(p) p.IdArchivo = newArchivo.IdArchivo).Select(Function(p) p.IdSucursal).Distinct().Count()

                ' For example, orders for five branches give "OK:5".
                resultstr &= ":" & rowCount

                response = Request.CreateResponse(HttpStatusCode.OK, resultstr)
            Catch ex As Exception
                If ex.InnerException IsNot Nothing Then
                    ' An inner-inner message containing "PK_" is reported as an existing file for
                    ' this date.
                    If ex.InnerException.InnerException IsNot Nothing AndAlso ex.InnerException.InnerException.Message IsNot Nothing AndAlso ex.InnerException.InnerException.Message.Contains("PK_") Then
                        resultstr = "Ya existe un archivo con pedidos de esta fecha."
                    Else
                        ' Colons are replaced with spaces, so only the success text carries the
                        ' "OK:n" separator.
                        resultstr = "Existió un error al procesar el archivo. " & ex.InnerException.Message.Replace(":", " ")
                    End If
                Else
                    resultstr = "Existió un error al procesar el archivo. " & ex.Message.Replace(":", " ")
                End If
                ' Failures also return HTTP 200; callers tell them apart by the response text.
                response = Request.CreateResponse(HttpStatusCode.OK, resultstr)
            End Try

            Return response
        End Function

    End Class
End Namespace
