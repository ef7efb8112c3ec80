' Builds the product lines for a store order, either as a fresh suggestion or read back from an
' order already saved. With no order id, it takes active non-kit products with four-character
' codes, sums their stock from the passed-in SAP stock list, reads a maximum quantity from the
' branch's product settings by season and level, and derives a suggested quantity. With an order
' id, it reads the saved lines from the order tables, through a separate warehouse connection on
' the central server and through the regular context on a branch server. The shared _dbEntities
' context supplies product, category and segment details in all three paths.
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.Entity

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController

        Public Function getAllProductos3(ByVal idSucursal As String, ByVal idPedido As Integer, ByVal idTemporada As String, ByVal idNivel As String, allExistencias As List(Of Models.ExistenciasSAPModel2), ByVal token As String) As List(Of Models.ProductoPedidoModel)
            ' Starts as an empty list, so an existing order on a server that is neither central
            ' nor branch returns no lines.
            getAllProductos3 = New List(Of Models.ProductoPedidoModel)

            ' An order id of 0 means no order is saved yet, so lines are built from the catalog
            ' instead of read back.
            If idPedido = 0 Then
                Dim fechaActual As String = GlobalFunctions.DateTimeToWebAPI(New Date(Now.Year, Now.Month, Now.Day))

                ' Keeps only active ("A") products that are not kits and whose code is exactly
                ' four characters; a null Kit counts as not a kit.
                Dim mProductos = (From p In _dbEntities.Producto
                                  Where p.IdStatus = "A" _
                                  And (
                                    p.Kit Is Nothing Or p.Kit = False) _
                                   And p.CodigoProducto.Length = 4
                                  Order By p.CodigoProducto)

                ' Projected and materialized once so the loop below works in memory; Distinct
                ' drops repeated projections.
                Dim mProductosAux = (From p In mProductos
                                     Select New Models.ProductoExistenciaModel With {
                                     .IdProducto = p.IdProducto,
                                     .CodigoProducto = p.CodigoProducto,
                                     .ProductoTxt = p.Nombre,
                                     .IdCategoria = p.IdCategoria,
                                     .CategoriaTxt = p.Categoria.Nombre,
                                     .OrdenCategoria = p.Categoria.Orden,
                                     .IdTipoSegmento = p.IdTipoSegmento,
                                     .TipoSegmentoTxt = p.TipoSegmento.Nombre,
                                     .OrdenTipoSegmento = If(p.TipoSegmento Is Nothing, 9999, p.TipoSegmento.Orden),
                                     .IdStatus = p.IdStatus
                                     }
                                    ).Distinct.ToList

                ' The branch's active product settings are loaded once and searched in memory for
                ' each product, rather than queried once per product.
                Dim lSucursalProducto = (From p In _dbEntities.SucursalProducto
                                         Where p.IdSucursal = idSucursal And p.IdStatus = "A"
                                         Select p).ToList

                For Each p As Models.ProductoExistenciaModel In mProductosAux
                    Dim pp As New Models.ProductoPedidoModel
                    With pp
                        .IdProducto = p.IdProducto
                        .CodigoProducto = p.CodigoProducto
                        .ProductoTxt = p.ProductoTxt
                        .IdCategoria = p.IdCategoria
                        .CategoriaTxt = p.CategoriaTxt
                        .OrdenCategoria = p.OrdenCategoria
                        .IdTipoSegmento = p.IdTipoSegmento
                        .TipoSegmentoTxt = p.TipoSegmentoTxt
                        .OrdenTipoSegmento = p.OrdenTipoSegmento
                        .IdStatus = p.IdStatus

                        ' Adds up every SAP stock entry whose ItemCode equals the product code,
                        ' converting each to Double; a product with no entries gets 0, and entries
                        ' 5 and -2 give 3.
                        Dim cantidadExistencias = (From e As Models.ExistenciasSAPModel2 In allExistencias
                                                   Where e.ItemCode = p.CodigoProducto).Sum(Function(e As Models.ExistenciasSAPModel2) Convert.ToDouble(e.Existencias))
                        .CantidadExistencias = cantidadExistencias

                        If p.CodigoProducto.Length = "4" Then
                            ' Season is matched case-insensitively, but the level must be exactly
                            ' "ALTO", "MEDIO" or "BAJO"; any other season or level leaves
                            ' CantidadMax at its default. Each case reads the matching column from
                            ' the newest setting row for the product and segment, and
                            ' SingleOrDefault gives the column's default when no row matches.
                            Select Case idTemporada.ToLower
                                Case "alta" : Select Case idNivel
                                                  Case "ALTO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaAltaNivelAlto).SingleOrDefault
                                                  Case "MEDIO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaAltaNivelMedio).SingleOrDefault
                                                  Case "BAJO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaAltaNivelBajo).SingleOrDefault
                                              End Select
                                Case "baja" : Select Case idNivel
                                                  Case "ALTO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaBajaNivelAlto).SingleOrDefault
                                                  Case "MEDIO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaBajaNivelMedio).SingleOrDefault
                                                  Case "BAJO" : .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaBajaNivelBajo).SingleOrDefault
                                              End Select
                            End Select
                        Else
                            ' For codes of other lengths, only the Alto-level column of the season
                            ' is read, whatever idNivel says.
                            If idTemporada.ToLower = "alta" Then
                                .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaAltaNivelAlto).SingleOrDefault
                            ElseIf idTemporada.ToLower = "baja" Then
                                .CantidadMax = (From m In lSucursalProducto Where m.IdProducto = p.IdProducto AndAlso Object.Equals(m.Producto.IdTipoSegmento, p.IdTipoSegmento) Order By m.FechaCreacion Descending).Select(Function(m) m.TemporadaBajaNivelAlto).SingleOrDefault
                            End If
                        End If

                        ' Negative stock is treated as zero, so the whole maximum is suggested:
                        ' max 10 and stock -4 gives 10, while stock 3 gives 7.
                        If pp.CantidadExistencias < 0 Then
                            .CantidadPedidoSugerido = pp.CantidadMax
                        Else
                            .CantidadPedidoSugerido = pp.CantidadMax - pp.CantidadExistencias
                        End If
                        ' Stock above the maximum would give a negative suggestion, such as max 10
                        ' and stock 12 giving -2, so it is clamped to 0.
                        If pp.CantidadPedidoSugerido < 0 Then
                            pp.CantidadPedidoSugerido = 0
                        End If

                        ' A new order starts with nothing ordered and nothing transferred.
                        .CantidadPedido = 0
                        .CantidadTraspaso = 0
                    End With
                    getAllProductos3.Add(pp)
                Next

            ElseIf My.Settings.ServidorCentral Then
                ' On the central server, order lines are read through the "AlraTecAlmacenCnx"
                ' connection, with a 300-second command timeout.
                Using _dbEntitiesAux As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                _dbEntitiesAux.Database.CommandTimeout = 300
                ' Saved lines are ordered by code length first and then by code, so "1234" comes
                ' before "12345" and codes of equal length sort alphabetically; the stored
                ' quantities are taken as saved, not recomputed.
                getAllProductos3 = (From p In _dbEntitiesAux.PedidoProducto
                                    Where p.IdPedido = idPedido
                            Order By p.CodigoProducto.Length, p.CodigoProducto
                            Select New Models.ProductoPedidoModel With {
                            .IdProducto = p.IdProducto,
                            .CodigoProducto = p.CodigoProducto,
                            .ProductoTxt = p.Producto.Nombre,
                            .IdStatus = p.IdStatus,
                            .CantidadExistencias = p.CantidadExistencias,
                            .CantidadMax = p.CantidadMax,
                            .CantidadPedidoSugerido = p.CantidadPedidoSugerido,
                            .CantidadPedido = p.Cantidad,
                            .CantidadTraspaso = p.CantidadTraspaso
                        }).ToList
                End Using

                ' These lines came through the warehouse connection, so category and segment
                ' details are filled in afterwards from _dbEntities, with one query per line;
                ' Single requires exactly one product with that code in this database and throws
                ' otherwise.
                For Each pp As Models.ProductoPedidoModel In getAllProductos3
                    Dim p = (From pr In _dbEntities.Producto Where pr.CodigoProducto = pp.CodigoProducto Select pr).Single

                    pp.IdCategoria = p.IdCategoria
                    pp.CategoriaTxt = p.Categoria.Nombre
                    pp.OrdenCategoria = p.Categoria.Orden

                    ' Lines whose product has no segment keep the model's default segment fields.
                    If Not p.IdTipoSegmento Is Nothing Then
                        pp.IdTipoSegmento = p.IdTipoSegmento
                        pp.TipoSegmentoTxt = p.TipoSegmento.Nombre
                        pp.OrdenTipoSegmento = If(p.TipoSegmento Is Nothing, 9999, p.TipoSegmento.Orden)
                    End If
                Next
            ElseIf My.Settings.ServidorSucursal Then
                ' On a branch server, the saved lines and their product, category and segment
                ' details all come from the same _dbEntities context in one projection, using the
                ' same ordering as the central path.
                Dim mProductos = (From p In _dbEntities.PedidoProducto
                                  Where p.IdPedido = idPedido
                                  Order By p.CodigoProducto.Length, p.CodigoProducto)
                ' OrdenTipoSegmento falls back to 9999 when the product has no segment, as in the
                ' new-order path.
                getAllProductos3 = (From p In mProductos
                        Select New Models.ProductoPedidoModel With {
                            .IdProducto = p.IdProducto,
                            .CodigoProducto = p.CodigoProducto,
                            .ProductoTxt = p.Producto.Nombre,
                            .IdCategoria = p.Producto.IdCategoria,
                            .CategoriaTxt = p.Producto.Categoria.Nombre,
                            .OrdenCategoria = p.Producto.Categoria.Orden,
                            .IdTipoSegmento = p.Producto.IdTipoSegmento,
                            .TipoSegmentoTxt = p.Producto.TipoSegmento.Nombre,
                            .OrdenTipoSegmento = If(p.Producto.TipoSegmento Is Nothing, 9999, p.Producto.TipoSegmento.Orden),
                            .IdStatus = p.IdStatus,
                            .CantidadExistencias = p.CantidadExistencias,
                            .CantidadMax = p.CantidadMax,
                            .CantidadPedidoSugerido = p.CantidadPedidoSugerido,
                            .CantidadPedido = p.Cantidad,
                            .CantidadTraspaso = p.CantidadTraspaso
                        }).ToList
            End If
        End Function
    End Class
End Namespace
