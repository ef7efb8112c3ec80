' Builds the product list for one transfer order by merging its ordered product lines with the
' transfer tags recorded against it. The order lines are read first, then the order's 'TRA' tags
' through raw SQL. Products that appear only in tags are then added as extra rows, and a final
' loop fills every row with its tags, summed quantities, warehouse and segment-type data. The
' local context serves all these queries, while the segment-type catalog comes from the class's
' shared _dbEntities context.
Imports System.Data.Entity.Migrations
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class TraspasoController
        Inherits ApiController

        ''' <summary>
        ''' Returns the order's product lines sorted by code, followed by extra rows
        ''' (IdPedidoProducto 0, CantidadPedido 0) for tagged products the order lacks, each with its tags
        ''' and quantities.
        ''' </summary>
        Public Function getAllPedidoProductos(idPedido As Integer) As List(Of ProductoTraspasoModel)
            Dim entities = New AlraTecPoSEntities()

            ' On the central server the context is opened with the "AlraTecAlmacenCnx" connection
            ' instead.
            If My.Settings.ServidorCentral Then
                entities.Dispose()
                entities = New AlraTecPoSEntities("AlraTecAlmacenCnx")
            End If

            Dim productos As List(Of ProductoTraspasoModel)

            ' Only the non-central projection sets IdTipoSegmento, so on the central server the
            ' segment lookup in the final loop matches on the property's default value.
            If My.Settings.ServidorCentral Then
                productos = (From p In entities.PedidoProducto
                             Where p.IdPedido = idPedido
                             Order By p.CodigoProducto
                             Select New ProductoTraspasoModel With {
                                            .IdPedidoProducto = p.IdPedidoProducto,
                                           .IdPedido = p.IdPedido,
                                           .IdProducto = p.IdProducto,
                                           .CodigoProducto = p.CodigoProducto,
                                           .ProductoTxt = p.Producto.Nombre,
                                           .IdCategoria = p.Producto.IdCategoria,
                                           .CategoriaTxt = p.Producto.Categoria.Nombre,
                                           .OrdenCategoria = p.Producto.Categoria.Orden,
                                           .CantidadPedido = p.Cantidad,
                                           .IdStatus = p.IdStatus,
                                           .StatusTxt = p.Status.Nombre
                                       }).ToList()
            Else
                productos = (From p In entities.PedidoProducto
                             Where p.IdPedido = idPedido
                             Order By p.CodigoProducto
                             Select New ProductoTraspasoModel With {
                                           .IdPedidoProducto = p.IdPedidoProducto,
                                          .IdPedido = p.IdPedido,
                                          .IdProducto = p.IdProducto,
                                          .CodigoProducto = p.CodigoProducto,
                                          .ProductoTxt = p.Producto.Nombre,
                                          .IdCategoria = p.Producto.IdCategoria,
                                          .CategoriaTxt = p.Producto.Categoria.Nombre,
                                          .OrdenCategoria = p.Producto.Categoria.Orden,
                                          .IdTipoSegmento = p.Producto.IdTipoSegmento,
                                          .CantidadPedido = p.Cantidad,
                                           .IdStatus = p.IdStatus,
                                           .StatusTxt = p.Status.Nombre
                                      }).ToList()
            End If

            ' The Producto join column differs by server: Codigo on the central one,
            ' CodigoProducto otherwise. Style 108 gives hh:mi:ss, and SUBSTRING from position 0
            ' with length 6 keeps five characters, so "14:35:07" becomes "14:35". The column
            ' aliases must match TagModel property names for SqlQuery to map them.
            Dim tagQuery As String = "SELECT t.IdTag, t.Tag, t.Fecha, p.IdProducto, t.CodigoProducto, p.Nombre as ProductoTxt, t.IdLote, 
										t.IdStatus, st.Nombre as StatusTxt, p.IdCategoria, 
										SUBSTRING(CONVERT(VARCHAR, t.FechaCreacion, 108), 0, 6) as HoraRegistroTagTxt,
										IdAlmacenOrigen, IdAlmacenDestino,
										t.cantidad, ISNULL(t.cantidadRecibidaEnSucursal, 0) as cantidadRecibida
									 FROM tag t
										JOIN Producto p ON t.CodigoProducto = " & IIf(My.Settings.ServidorCentral, " p.Codigo ", " p.CodigoProducto ") & "
										JOIN Status st ON t.IdStatus = st.IdStatus
									 WHERE t.IdTipoProceso = 'TRA'
										AND t.idPedido = @IdPedido 
									 ORDER BY t.tag"

            Dim parameters = New List(Of SqlParameter)
            ' idPedido goes in as a parameter; only the fixed join column is concatenated into the
            ' SQL.
            parameters.Add(New SqlParameter("@IdPedido", idPedido))
            Dim tags = entities.Database.SqlQuery(Of TagModel)(tagQuery, parameters.ToArray()).ToList()
            'Separando Tag
            For Each tag In tags
                ' Tags stored as "-" skip splitting and keep TagTxt unset.
                If tag.Tag <> "-" Then
                    tag.TagTxt = SplitTag(tag.Tag)
                End If
            Next

            ' Single throws if the order does not exist, so an unknown idPedido fails here rather
            ' than returning an empty list.
            Dim almacen As String = (From p In entities.Pedido Where p.IdPedido = idPedido Select p.Sucursal.IdAlmacen).Single
            Dim idProductosPedido = productos.Select(Function(y) y.IdProducto).Distinct.ToList
            ' These are products that have tags on this order but no order line. For example, with
            ' order lines for products 1 and 2 and tags for 2 and 7, only 7 is selected.
            Dim idProductosTraspaso = tags.Where(Function(y) Not idProductosPedido.Contains(y.IdProducto)).Select(Function(y) y.IdProducto).Distinct.ToList

            ' Extra rows carry zero ordered quantity and leave category order, status and segment
            ' type unset.
            Dim productosTraspaso = (From p In entities.Producto
                                     Where idProductosTraspaso.Contains(p.IdProducto)
                                     Select New ProductoTraspasoModel With {
                                              .IdPedidoProducto = 0,
                                          .IdPedido = idPedido,
                                          .IdProducto = p.IdProducto,
                                          .CodigoProducto = p.CodigoProducto,
                                          .ProductoTxt = p.Nombre,
                                          .IdCategoria = p.IdCategoria,
                                          .CategoriaTxt = p.Categoria.Nombre,
                                          .CantidadPedido = 0
                                      }).ToList

            ' The extra rows go after the code-sorted order lines, and this query does not sort
            ' them.
            productos.AddRange(productosTraspaso)

            ' The full segment-type table is loaded once, so the loop below filters in memory
            ' instead of querying per product.
            Dim tipoSegmento = _dbEntities.TipoSegmento.Select(Function(a) a).ToList

            For Each p In productos
                p.IdPedido = idPedido
                p.IdAlmacen = almacen
                p.Collapsed = True
                ' Tags are matched by IdProducto, so a product with tags of quantity 3 and 5 gets
                ' CantidadTraspaso 8. A product with no tags gets an empty list and zero sums.
                p.AllTags = tags.Where(Function(a) a.IdProducto = p.IdProducto).OrderBy(Function(a) a.Tag).Select(Function(a) a).ToList
                p.CantidadTraspaso = tags.Where(Function(a) a.IdProducto = p.IdProducto).Select(Function(a) a.Cantidad).Sum
                p.CantidadRecibida = tags.Where(Function(a) a.IdProducto = p.IdProducto).Select(Function(a) a.CantidadRecibida).Sum
                ' With no matching segment type, FirstOrDefault yields Nothing for the name and
                ' the default value for the order.
                p.TipoSegmentoTxt = tipoSegmento.Where(Function(a) a.IdTipoSegmento = p.IdTipoSegmento).Select(Function(a) a.Nombre).FirstOrDefault()
                p.OrdenTipoSegmento = tipoSegmento.Where(Function(a) a.IdTipoSegmento = p.IdTipoSegmento).Select(Function(a) a.Orden).FirstOrDefault()
            Next

            ' Everything has already been materialized with ToList, so the returned models do not
            ' depend on the disposed context.
            entities.Dispose()
            Return productos
        End Function
    End Class
End Namespace
