' Records the receipt of products in a stock transfer and the branch inventory movements that
' follow from it. saveProductos builds one batch of UPDATE statements that marks each product row
' of the transfer as received, picking the product table by which transfer flag is set, and sends
' the batch in a single ExecuteSqlCommand call. saveSucursalMovimiento first deletes the movements
' already tied to the transfer and then adds one movement per product actually received, so a
' repeated call replaces them rather than duplicating them. Both work through the shared
' _dbEntities context and take the user name from the caller.
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports System.Net.Http
Imports System.Web.Http
Imports System.Text
Imports System.Net.Mail

Namespace Controllers

    Partial Public Class TraspasoController
        Inherits ApiController

        ''' <summary>
        ''' The {n} placeholders in the batch index into parametros, which Entity Framework sends as
        ''' command parameters, and index 0 is always the user. For PT and CV transfers the first
        ''' product uses {1}, the second {2}, and so on. For branch transfers index 1 holds the
        ''' transfer id, so products start at {2}.
        ''' </summary>
        Private Sub saveProductos(ByVal traspaso As TraspasoSaveModel, ByVal usuario As String)
            Dim sb As New StringBuilder
            Dim parametros As New List(Of Object)
            ' A null user is stored as an empty string, so the parameter list never holds Nothing.
            parametros.Add(If(usuario, ""))

            ' The flags are tested in this order and only the first one that is set adds
            ' statements. A model with only TraspasoPT set adds nothing to the batch.
            If traspaso.TraspasoPTSinPedido Then
                For Each p As ProductoSaveModel In traspaso.AllProductos
                    ' parametros.Count is read before the product code is added, so it is exactly
                    ' the index that code will take. Swapping the two steps would point each row
                    ' at the next product's code. The reception time is computed again for each
                    ' product.
                    sb.AppendLine("UPDATE traspasoPTProducto " &
                                    " SET recepcionEnSucursal = 1, " &
                                    " cantidadRecibida = " & p.CantidadRecibida & ", " &
                                    " fechaRecepcion = '" & AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                    " usuarioRecepcion = {0}, " &
                                    " sync = 0, " &
                                    " fechaSync = null " &
                                    " WHERE IdTraspasoPT = " & traspaso.IdTraspasoPT & " AND " &
                                    "codigoProducto = {" & parametros.Count & "};")
                    parametros.Add(If(p.CodigoProducto, ""))
                Next
            ElseIf traspaso.TraspasoCV Then
                For Each p As ProductoSaveModel In traspaso.AllProductos
                    sb.AppendLine("UPDATE traspasoCVProducto " &
                                    " SET recepcionEnSucursal = 1, " &
                                    " cantidadRecibida = " & p.CantidadRecibida & ", " &
                                    " fechaRecepcion = '" & AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                    " usuarioRecepcion = {0}, " &
                                    " sync = 0, " &
                                    " fechaSync = null " &
                                    " WHERE IdTraspasoCV = " & traspaso.IdTraspasoCV & " AND " &
                                    "codigoProducto = {" & parametros.Count & "};")
                    parametros.Add(If(p.CodigoProducto, ""))
                Next
            ElseIf traspaso.TraspasoSuc Then
                ' The transfer id is added before the loop so that it sits at the fixed index {1},
                ' which every product statement shares.
                parametros.Add(If(traspaso.IdTraspasoSucursal, ""))
                For Each p As ProductoSaveModel In traspaso.AllProductos
                    sb.AppendLine("UPDATE traspasoSucursalProducto " &
                                    " SET recepcionEnSucursal = 1, " &
                                    " cantidadRecibida = " & p.CantidadRecibida & ", " &
                                    " fechaRecepcion = '" & AlraTec.PoS.WebAPI.GlobalFunctions.MexicoTime(Now).ToString("yyyy-MM-dd HH:mm:ss") & "', " &
                                    " usuarioRecepcion = {0}, " &
                                    " sync = 0, " &
                                    " fechaSync = null " &
                                    " WHERE IdTraspasoSucursal = {1} AND " &
                                    "codigoProducto = {" & parametros.Count & "};")
                    parametros.Add(If(p.CodigoProducto, ""))
                Next
            End If

            ' Every update for the transfer reaches the database in this one command.
            _dbEntities.Database.ExecuteSqlCommand(sb.ToString, parametros.ToArray)
        End Sub

        Private Sub saveSucursalMovimiento(ByVal traspaso As TraspasoSaveModel, ByVal usuario As String)
            ' Each transfer kind clears its old movements by its own key, for example IdPedido for
            ' PT. The query is turned into a list first, so entities are removed while looping
            ' over a fixed snapshot. The deletion is saved before any new rows are added.
            If traspaso.TraspasoPT Then
                'Eliminamos el sucursal_movimiento previo
                For Each m As SucursalMovimiento In _dbEntities.SucursalMovimiento.
                    Where(Function(mov) (mov.IdPedido = traspaso.IdPedido)).
                    Select(Function(mov) mov).ToList
                    _dbEntities.SucursalMovimiento.Remove(m)
                Next
                _dbEntities.SaveChanges()
            ElseIf traspaso.TraspasoPTSinPedido Then
                'Eliminamos el sucursal_movimiento previo
                For Each m As SucursalMovimiento In _dbEntities.SucursalMovimiento.
                    Where(Function(mov) (mov.IdTraspasoPT = traspaso.IdTraspasoPT)).
                    Select(Function(mov) mov).ToList
                    _dbEntities.SucursalMovimiento.Remove(m)
                Next
                _dbEntities.SaveChanges()
            ElseIf traspaso.TraspasoCV Then
                'Eliminamos el sucursal_movimiento previo
                For Each m As SucursalMovimiento In _dbEntities.SucursalMovimiento.
                    Where(Function(mov) (mov.IdTraspasoCV = traspaso.IdTraspasoCV)).
                    Select(Function(mov) mov).ToList
                    _dbEntities.SucursalMovimiento.Remove(m)
                Next
                _dbEntities.SaveChanges()
            ElseIf traspaso.TraspasoSuc Then
                'Eliminamos el sucursal_movimiento previo
                For Each m As SucursalMovimiento In _dbEntities.SucursalMovimiento.
                    Where(Function(mov) (mov.IdTraspasoSucursal = traspaso.IdTraspasoSucursal)).
                    Select(Function(mov) mov).ToList
                    _dbEntities.SucursalMovimiento.Remove(m)
                Next
                _dbEntities.SaveChanges()
            End If

            ' Products with CantidadRecibida of zero or less get no movement. For example, three
            ' products received as 5, 0 and 2 give two rows, with Cantidad 5 and 2.
            For Each p As ProductoSaveModel In traspaso.AllProductos
                If p.CantidadRecibida > 0 Then
                    Dim sucMov As SucursalMovimiento = New SucursalMovimiento
                    With sucMov
                        ' Fecha keeps only the date part of Mexico time, while FechaCreacion below
                        ' keeps the full time.
                        .Fecha = GlobalFunctions.MexicoTime(Now).Date
                        ' Every row gets the fixed codes "TRA" and "E", whatever the transfer
                        ' kind.
                        .IdTipoProceso = "TRA"
                        .IdTipoMovimiento = "E"

                        ' For branch-to-branch transfers the movement belongs to the destination
                        ' branch and records both ends. The other kinds use the model's
                        ' IdSucursal.
                        If traspaso.TraspasoSuc Then
                            .IdSucursal = traspaso.IdSucursalDestino
                            .IdSucursalOrigen = traspaso.IdSucursalOrigen
                            .IdSucursalDestino = traspaso.IdSucursalDestino
                        Else
                            .IdSucursal = traspaso.IdSucursal
                        End If

                        .IdAlmacenOrigen = traspaso.IdAlmacenOrigen
                        .IdAlmacenDestino = traspaso.IdAlmacenDestino

                        ' All four transfer keys are copied whatever the kind. This lets the
                        ' delete step above find these rows on the next call, by the key that
                        ' matches the kind.
                        .IdPedido = traspaso.IdPedido
                        .IdTraspasoPT = traspaso.IdTraspasoPT
                        .IdTraspasoCV = traspaso.IdTraspasoCV
                        .IdTraspasoSucursal = traspaso.IdTraspasoSucursal

                        .IdProducto = p.IdProducto
                        .CodigoProducto = p.CodigoProducto
                        .Cantidad = p.CantidadRecibida

                        .FechaCreacion = GlobalFunctions.MexicoTime(Now)
                        .UsuarioCreacion = usuario

                        .Sync = Nothing
                        .FechaSync = Nothing
                    End With
                    _dbEntities.SucursalMovimiento.Add(sucMov)
                End If
            Next

            ' A single SaveChanges inserts all the new movements together.
            _dbEntities.SaveChanges()
        End Sub

    End Class

End Namespace
