' Builds the product lines of three kinds of transfer as lists of ProductoTraspasoModel: branch
' (Sucursal), finished-product (PT) and buy-sell (CV). For branch transfers, the id "-" stands for
' a transfer not yet saved, and its lines are seeded from today's stock of the active branch. Any
' other id loads the saved lines from the database. The PT and CV methods load their saved lines
' with the same projection, then pass them to completarTraspasoProductos. That method does the
' same finishing the branch method does inline: it collapses each line, gives it an empty tag list
' and fills in the segment name and order.
Imports System.Data.Entity.Migrations
Imports System.Web.Http.ModelBinding
Imports System.Web.Mvc
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
Partial Public Class TraspasoController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' idTraspasoSuc is a string, so the value "-" can choose the seeding path. Any other value is
    ''' compared with IdTraspasoSucursal in the query.
    ''' </summary>
    Public Function getAllTraspasoSucProductos(idTraspasoSuc As String) As List(Of ProductoTraspasoModel)
        Dim rtn As New List(Of ProductoTraspasoModel)

        If idTraspasoSuc = "-" Then
            ' FirstOrDefault takes the first SucursalActiva row. If the table is empty, the
            ' default id is what goes to getAllExistencias2.
            Dim idSucursal = _dbEntities.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault
            ' Today's date at midnight, so the time of the request has no effect. It is converted
            ' with DateTimeToWebAPI before the stock query.
            Dim fecha = DateTimeToWebAPI(New DateTime(Now.Year, Now.Month, Now.Day))
            Dim contExist As New ExistenciasController
            Dim exExistencias As List(Of ProductoExistenciaModel) = contExist.getAllExistencias2(idSucursal, fecha)
            For Each exExistencia As ProductoExistenciaModel In exExistencias

                Dim exProducto As New ProductoTraspasoModel
                ' Both ids are zero because these lines exist in no saved transfer yet.
                exProducto.IdTraspasoSucursalProducto = 0
                exProducto.IdTraspasoSucursal = 0

                exProducto.IdProducto = exExistencia.IdProducto
                exProducto.CodigoProducto = exExistencia.CodigoProducto
                exProducto.ProductoTxt = exExistencia.ProductoTxt
                exProducto.IdCategoria = exExistencia.IdCategoria
                exProducto.CategoriaTxt = exExistencia.CategoriaTxt
                exProducto.OrdenCategoria = exExistencia.OrdenCategoria
                exProducto.IdTipoSegmento = exExistencia.IdTipoSegmento
                exProducto.IdStatus = exExistencia.IdStatus
                ' The status text is "-" because there is no transfer status to name yet.
                exProducto.StatusTxt = "-"
                ' The stock on hand comes from CantidadExistenciasDia1. The transfer and received
                ' quantities both start at 0.
                exProducto.CantidadExistencias = exExistencia.CantidadExistenciasDia1
                exProducto.CantidadTraspaso = 0
                exProducto.CantidadRecibida = 0

                rtn.Add(exProducto)
            Next
        Else
            ' The projection runs as part of the database query, ordered by product code, and a
            ' null CantidadRecibida becomes 0. CantidadExistencias is not set on this path.
            Dim exProductos = _dbEntities. _
                TraspasoSucursalProducto. _
                Where(Function(p) p.IdTraspasoSucursal = idTraspasoSuc). _
                OrderBy(Function(p) p.CodigoProducto). _
                Select(Function(p) New ProductoTraspasoModel With {
                    .IdTraspasoSucursalProducto = p.IdTraspasoSucursalProducto,
                    .IdTraspasoSucursal = p.IdTraspasoSucursal,
                    .IdProducto = p.IdProducto,
                    .CodigoProducto = p.CodigoProducto,
                    .ProductoTxt = p.Producto.Nombre,
                    .IdCategoria = p.Producto.IdCategoria,
                    .CategoriaTxt = p.Producto.Categoria.Nombre,
                    .OrdenCategoria = p.Producto.Categoria.Orden,
                    .IdTipoSegmento = p.Producto.IdTipoSegmento,
                    .IdStatus = p.TraspasoSucursal.IdStatus,
                    .StatusTxt = p.TraspasoSucursal.Status.Nombre,
                    .CantidadTraspaso = p.CantidadTraspaso,
                    .CantidadRecibida = If(p.CantidadRecibida Is Nothing, 0, p.CantidadRecibida)
                })
            rtn = exProductos.ToList

            ' Only saved lines are collapsed with an empty tag list. Seeded lines keep the
            ' Collapsed and AllTags defaults of the model.
            For Each exProducto In rtn
                exProducto.Collapsed = True
                exProducto.AllTags = New List(Of TagModel)
            Next
        End If

        'Se ponen los datos de "Segmento"
        Dim exTiposSegmento = _dbEntities.TipoSegmento.Select(Function(a) a).ToList
        For Each exProducto In rtn
            ' The in-memory segment list is scanned twice for each line. If no segment matches,
            ' FirstOrDefault sets the name to Nothing and the order to its type's default.
            exProducto.TipoSegmentoTxt = exTiposSegmento.Where(Function(a) a.IdTipoSegmento = exProducto.IdTipoSegmento).Select(Function(a) a.Nombre).FirstOrDefault
            exProducto.OrdenTipoSegmento = exTiposSegmento.Where(Function(a) a.IdTipoSegmento = exProducto.IdTipoSegmento).Select(Function(a) a.Orden).FirstOrDefault
        Next

        Return rtn
    End Function

    ''' <summary>
    ''' Lines of a finished-product transfer without an order, in the shape of the saved lines of
    ''' getAllTraspasoSucProductos.
    ''' </summary>
    Public Function getAllTraspasoPTProductos(idTraspasoPT As Integer) As List(Of ProductoTraspasoModel)
        ' Same fields as the saved branch lines, but keyed on the integer IdTraspasoPT and on the
        ' PT id columns. CantidadExistencias is left unset.
        Dim rtn = _dbEntities.TraspasoPTProducto.
            Where(Function(p) p.IdTraspasoPT = idTraspasoPT).
            OrderBy(Function(p) p.CodigoProducto).
            Select(Function(p) New ProductoTraspasoModel With {
                .IdTraspasoPTProducto = p.IdTraspasoPTProducto,
                .IdTraspasoPT = p.IdTraspasoPT,
                .IdProducto = p.IdProducto,
                .CodigoProducto = p.CodigoProducto,
                .ProductoTxt = p.Producto.Nombre,
                .IdCategoria = p.Producto.IdCategoria,
                .CategoriaTxt = p.Producto.Categoria.Nombre,
                .OrdenCategoria = p.Producto.Categoria.Orden,
                .IdTipoSegmento = p.Producto.IdTipoSegmento,
                .IdStatus = p.TraspasoPT.IdStatus,
                .StatusTxt = p.TraspasoPT.Status.Nombre,
                .CantidadTraspaso = p.CantidadTraspaso,
                .CantidadRecibida = If(p.CantidadRecibida Is Nothing, 0, p.CantidadRecibida)
            }).ToList
        Return completarTraspasoProductos(rtn)
    End Function

    ''' <summary>
    ''' Lines of a buy-sell (compra-venta) transfer, in the shape of the saved lines of
    ''' getAllTraspasoSucProductos.
    ''' </summary>
    Public Function getAllTraspasoCVProductos(idTraspasoCV As Integer) As List(Of ProductoTraspasoModel)
        ' Same projection again, keyed on IdTraspasoCV and taking status from the TraspasoCV row.
        Dim rtn = _dbEntities.TraspasoCVProducto.
            Where(Function(p) p.IdTraspasoCV = idTraspasoCV).
            OrderBy(Function(p) p.CodigoProducto).
            Select(Function(p) New ProductoTraspasoModel With {
                .IdTraspasoCVProducto = p.IdTraspasoCVProducto,
                .IdTraspasoCV = p.IdTraspasoCV,
                .IdProducto = p.IdProducto,
                .CodigoProducto = p.CodigoProducto,
                .ProductoTxt = p.Producto.Nombre,
                .IdCategoria = p.Producto.IdCategoria,
                .CategoriaTxt = p.Producto.Categoria.Nombre,
                .OrdenCategoria = p.Producto.Categoria.Orden,
                .IdTipoSegmento = p.Producto.IdTipoSegmento,
                .IdStatus = p.TraspasoCV.IdStatus,
                .StatusTxt = p.TraspasoCV.Status.Nombre,
                .CantidadTraspaso = p.CantidadTraspaso,
                .CantidadRecibida = If(p.CantidadRecibida Is Nothing, 0, p.CantidadRecibida)
            }).ToList
        Return completarTraspasoProductos(rtn)
    End Function

    ''' <summary>
    ''' Marks saved lines collapsed with an empty tag list and adds the segment name and order, as
    ''' getAllTraspasoSucProductos does.
    ''' </summary>
    Private Function completarTraspasoProductos(rtn As List(Of ProductoTraspasoModel)) As List(Of ProductoTraspasoModel)
        ' All segment types are loaded once, so the lookups for each line run in memory and not as
        ' one query per line.
        Dim exTiposSegmento = _dbEntities.TipoSegmento.Select(Function(a) a).ToList
        For Each exProducto In rtn
            exProducto.Collapsed = True
            exProducto.AllTags = New List(Of TagModel)
            Dim idTipoSegmento As String = exProducto.IdTipoSegmento
            Dim segmento = exTiposSegmento.FirstOrDefault(Function(a) a.IdTipoSegmento = idTipoSegmento)
            ' Unlike the inline loop of getAllTraspasoSucProductos, a line with no matching
            ' segment keeps its current TipoSegmentoTxt and OrdenTipoSegmento values instead of
            ' having them overwritten.
            If segmento IsNot Nothing Then
                exProducto.TipoSegmentoTxt = segmento.Nombre
                exProducto.OrdenTipoSegmento = segmento.Orden
            End If
        Next
        ' The list that came in is changed in place and returned as the same instance.
        Return rtn
    End Function

End Class
End Namespace
