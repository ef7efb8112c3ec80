' Builds the product lines of a store order, either as a fresh suggestion or by reading a saved
' order. For a new order, it takes today's stock from the existencias controller and keeps only
' four-character product codes. Each line's maximum then comes from the branch's active
' SucursalProducto settings for the requested season and level, and a suggested quantity is
' derived from that maximum. For a saved order, it reads PedidoProducto rows sorted by code length
' and then code. Those rows come from the warehouse connection when running as central server, or
' from the local context when running as branch server.
Imports AlraTec.PoS.ClassLibrary
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports Flurl
Imports Flurl.Http

Namespace Controllers
    Partial Public Class PedidoController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Returns one ProductoPedidoModel per product; idPedido 0 means there is no saved order
        ''' yet, so quantities are computed rather than loaded. If idPedido is nonzero and neither
        ''' server setting is on, the empty list created below is returned.
        ''' </summary>
        Public Function getAllProductos2(idSucursal As String, idPedido As Integer, idTemporada As String, idNivel As String, token As String) As List(Of ProductoPedidoModel)
            Dim fechaHoy As String
            Dim existencias As List(Of ProductoExistenciaModel)
            Dim sp As List(Of SucursalProducto)
            Dim items As New List(Of ProductoPedidoModel)

            If (idPedido = 0) Then

                ' The date has a zero time part so the stock lookup covers the current day, and it
                ' is converted to the string form the existencias call takes.
                fechaHoy = GlobalFunctions.DateTimeToWebAPI(New DateTime(Now.Year, Now.Month, Now.Day))
                'Obtener las existencias
                Dim ctlE As New ExistenciasController
                existencias = ctlE.getAllExistencias2(idSucursal, fechaHoy)
                ' Only products whose code has exactly four characters go into a new order.
                existencias = (From a As ProductoExistenciaModel In existencias
                               Where a.CodigoProducto.Length = 4
                               Select a).ToList

                ' Loaded once before the loop so each product's maximum is found in memory; only
                ' active (status A) settings for this branch count.
                sp = _dbEntities.SucursalProducto.Where(Function(p) p.IdSucursal = idSucursal And p.IdStatus = "A").ToList

                For Each row In existencias
                    Dim ppm As New ProductoPedidoModel

                    With ppm
                        .IdProducto = row.IdProducto
                        .CodigoProducto = row.CodigoProducto
                        .ProductoTxt = row.ProductoTxt
                        .IdCategoria = row.IdCategoria
                        .CategoriaTxt = row.CategoriaTxt
                        .OrdenCategoria = row.OrdenCategoria
                        .IdTipoSegmento = row.IdTipoSegmento
                        .TipoSegmentoTxt = row.TipoSegmentoTxt
                        .OrdenTipoSegmento = row.OrdenTipoSegmento
                        .IdStatus = row.IdStatus
                        ' Stock for the first day of the existencias result becomes the line's
                        ' current stock.
                        .CantidadExistencias = row.CantidadExistenciasDia1

                        If row.CodigoProducto.Length = "4" Then
                            ' idTemporada is lower-cased before comparing, so "Alta" and "ALTA"
                            ' both match, but it must not be Nothing; idNivel is compared without
                            ' conversion. A season or level that matches none of the cases leaves
                            ' CantidadMax at its default.
                            If idTemporada.ToLower = "alta" Then
                                Select Case idNivel
                                    Case "ALTO"
                                        ' SingleOrDefault gives the default value when the branch
                                        ' has no active row for the product and throws if more
                                        ' than one matches, so each product is expected to have at
                                        ' most one active row per branch.
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaAltaNivelAlto).SingleOrDefault
                                    Case "MEDIO"
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaAltaNivelMedio).SingleOrDefault
                                    Case "BAJO"
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaAltaNivelBajo).SingleOrDefault
                                End Select
                            ElseIf idTemporada.ToLower = "baja" Then
                                Select Case idNivel
                                    Case "ALTO"
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaBajaNivelAlto).SingleOrDefault
                                    Case "MEDIO"
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaBajaNivelMedio).SingleOrDefault
                                    Case "BAJO"
                                        .CantidadMax = (From m In sp
                                                        Where m.IdProducto = row.IdProducto
                                                        Order By m.FechaCreacion Descending
                                                        Select m.TemporadaBajaNivelBajo).SingleOrDefault
                                End Select
                            End If
                        Else
                            If idTemporada.ToLower = "alta" Then
                                .CantidadMax = (From m In sp
                                                Where m.IdProducto = row.IdProducto
                                                Order By m.FechaCreacion Descending
                                                Select m.TemporadaAltaNivelAlto).SingleOrDefault
                            ElseIf idTemporada.ToLower = "baja" Then
                                .CantidadMax = (From m In sp
                                                Where m.IdProducto = row.IdProducto
                                                Order By m.FechaCreacion Descending
                                                Select m.TemporadaBajaNivelAlto).SingleOrDefault
                            End If

                        End If

                        ' Negative stock is treated as nothing on hand, so the whole maximum is
                        ' suggested: with a maximum of 20, stock of 7 suggests 13 and stock of -3
                        ' suggests 20.
                        If ppm.CantidadExistencias < 0 Then
                            .CantidadPedidoSugerido = ppm.CantidadMax
                        Else
                            .CantidadPedidoSugerido = ppm.CantidadMax - ppm.CantidadExistencias
                        End If

                        ' A surplus never yields a negative suggestion: maximum 20 with stock 25
                        ' gives -5, which is clamped to 0.
                        If ppm.CantidadPedidoSugerido < 0 Then ppm.CantidadPedidoSugerido = 0


                        ' A new order starts with nothing ordered or transferred; only the
                        ' suggestion is filled in.
                        .CantidadPedido = 0
                        .CantidadTraspaso = 0
                    End With

                    items.Add(ppm)
                Next
            Else

                ' The central server reads the order lines through the AlraTecAlmacenCnx
                ' connection, allowing up to 300 seconds. Category and segment details then come
                ' from the local database, one query per line.
                If My.Settings.ServidorCentral Then
                    Using db As New AlraTecPoSEntities("AlraTecAlmacenCnx")
                    db.Database.CommandTimeout = 300
                    items = db.PedidoProducto.
                            Where(Function(p) p.IdPedido = idPedido).
                            OrderBy(Function(p) p.CodigoProducto.Length).
                            ThenBy(Function(p) p.CodigoProducto).
                            Select(Function(p) New ProductoPedidoModel With
                                      {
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

                    For Each row In items
                        ' Single throws unless exactly one local product has the order line's
                        ' code, so every code on the central order must exist once in this
                        ' database.
                        Dim r = _dbEntities.Producto.Where(Function(pp) pp.CodigoProducto = row.CodigoProducto).Single
                        row.IdCategoria = r.IdCategoria
                        row.CategoriaTxt = r.Categoria.Nombre
                        row.OrdenCategoria = r.Categoria.Orden

                        ' Segment fields stay unset for products without a segment id; the 9999
                        ' fallback covers a segment id whose TipoSegmento navigation is Nothing.
                        If r.IdTipoSegmento IsNot Nothing Then
                            row.IdTipoSegmento = r.IdTipoSegmento
                            row.TipoSegmentoTxt = r.TipoSegmento.Nombre
                            row.OrdenTipoSegmento = If((r.TipoSegmento) Is Nothing, 9999, r.TipoSegmento.Orden)
                        End If
                    Next

                ElseIf My.Settings.ServidorSucursal Then

                    ' The branch server reads the order lines together with product, category and
                    ' segment details in one query on its own context. Products with no segment
                    ' get 9999 as their segment order value.
                    items = _dbEntities.PedidoProducto.
                                       Where(Function(p) p.IdPedido = idPedido).
                                       OrderBy(Function(p) p.CodigoProducto.Length).
                                       ThenBy(Function(p) p.CodigoProducto).
                                       Select(Function(p) New ProductoPedidoModel With
                                              {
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
            End If

            ' The list is never Nothing; it is empty when there is no stock, no order line or no
            ' server mode that applies.
            Return items

        End Function


    End Class
End Namespace
