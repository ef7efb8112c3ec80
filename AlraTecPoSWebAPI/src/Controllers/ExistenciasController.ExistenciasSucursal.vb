' Builds a branch's stock report covering five consecutive days ending on a requested date. Stock
' and max/med/min rows for those days come from getExistenciasDia and getMaxMinDia and are pooled
' into two lists, each row tagged with its Fecha. Active branch products are read from
' _dbEntities. Each product's day columns are then filled by matching pooled rows on product id
' and date. Kit handling happens in getExistenciasKit, and the list is finally sorted by product
' code.
Imports AlraTec.PoS.ClassLibrary
Imports System.Web.Http
Imports System.Net.Http
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits ApiController

        ''' <summary>
        ''' Returns one row per active branch product. The Dia1 to Dia5 columns hold the requested
        ''' date and the four days before it, in that order.
        ''' </summary>
        Public Function getAllExistencias2(ByVal idSucursal As String, ByVal fechaTxt As String) As List(Of ProductoExistenciaModel)

            ' The requested date. It anchors the five-day window and is matched against each
            ' pooled row's Fecha.
            Dim fechaActual As Date = GlobalFunctions.DateFromWebApp(fechaTxt)

            ' fechaTxt is parsed again for each offset. For a requested 10th, the window is the
            ' 10th, 9th, 8th, 7th and 6th.
            Dim fechaDia1 As Date = GlobalFunctions.DateFromWebApp(fechaTxt).AddDays(-1)
            Dim fechaDia2 As Date = GlobalFunctions.DateFromWebApp(fechaTxt).AddDays(-2)
            Dim fechaDia3 As Date = GlobalFunctions.DateFromWebApp(fechaTxt).AddDays(-3)
            Dim fechaDia4 As Date = GlobalFunctions.DateFromWebApp(fechaTxt).AddDays(-4)

            ' Rows for all five days go into one list. The loop tells them apart only by each
            ' row's Fecha, so getExistenciasDia must stamp rows with the exact date it was given.
            Dim existenciasDelDia As List(Of ProductoExistenciaModel) = New List(Of ProductoExistenciaModel)
            existenciasDelDia.AddRange(getExistenciasDia(idSucursal, 0, Nothing, fechaActual))
            existenciasDelDia.AddRange(getExistenciasDia(idSucursal, 0, Nothing, fechaDia1))
            existenciasDelDia.AddRange(getExistenciasDia(idSucursal, 0, Nothing, fechaDia2))
            existenciasDelDia.AddRange(getExistenciasDia(idSucursal, 0, Nothing, fechaDia3))
            existenciasDelDia.AddRange(getExistenciasDia(idSucursal, 0, Nothing, fechaDia4))

            ' Max/med/min rows for the same five dates, pooled the same way and separated later by
            ' Fecha.
            Dim maxMinDelDia As List(Of ProductoExistenciaModel) = New List(Of ProductoExistenciaModel)
            maxMinDelDia.AddRange(getMaxMinDia(idSucursal, 0, fechaActual))
            maxMinDelDia.AddRange(getMaxMinDia(idSucursal, 0, fechaDia1))
            maxMinDelDia.AddRange(getMaxMinDia(idSucursal, 0, fechaDia2))
            maxMinDelDia.AddRange(getMaxMinDia(idSucursal, 0, fechaDia3))
            maxMinDelDia.AddRange(getMaxMinDia(idSucursal, 0, fechaDia4))

            ' Only products whose branch link and product are both in status "A" and whose
            ' Sucursal flag is True are included. A null Kit becomes False, and a missing segment
            ' gets order 9999 rather than a null.
            Dim productos = (From ps In _dbEntities.SucursalProducto
                             Where ps.IdSucursal = idSucursal _
                             And ps.Producto.Sucursal = True _
                             And ps.Producto.IdStatus = "A" _
                             And ps.IdStatus = "A" _
                             Select New ProductoExistenciaModel With {
                                 .IdProducto = ps.IdProducto,
                                 .CodigoProducto = ps.CodigoProducto,
                                 .ProductoTxt = ps.Producto.Nombre,
                                 .IdCategoria = ps.Producto.IdCategoria,
                                 .CategoriaTxt = ps.Producto.Categoria.Nombre,
                                 .OrdenCategoria = ps.Producto.Categoria.Orden,
                                 .IdTipoSegmento = ps.Producto.IdTipoSegmento,
                                 .TipoSegmentoTxt = ps.Producto.TipoSegmento.Nombre,
                                 .Kit = If(ps.Producto.Kit Is Nothing, False, ps.Producto.Kit),
                                 .OrdenTipoSegmento = If(ps.Producto.TipoSegmento Is Nothing, 9999, ps.Producto.TipoSegmento.Orden)
                             }).Distinct().ToList()

            ' The server's current date at midnight. It ignores fechaTxt, so the undated
            ' CantidadMax/Med/Min columns always describe today, even when an earlier date is
            ' requested.
            Dim fechaHoy As Date = New Date(Now.Year, Now.Month, Now.Day)

            ' Loaded separately because today need not fall inside the requested five-day window.
            Dim maxMinActual As List(Of ProductoExistenciaModel) = getMaxMinDia(idSucursal, 0, fechaHoy)

            For Each producto In productos

                'Presentación del Día Actual
                producto.CantidadMax = (From p In maxMinActual Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaHoy Select p.CantidadMax).DefaultIfEmpty().Sum()
                ' DefaultIfEmpty().Sum() yields 0 when no row matches. If several rows share the
                ' product and date, their values are added together.
                producto.CantidadMed = (From p In maxMinActual Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaHoy Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMin = (From p In maxMinActual Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaHoy Select p.CantidadMin).DefaultIfEmpty().Sum()
                ' The day label is built from fechaActual, the same date used to filter the Dia1
                ' values.
                producto.FechaDiaTxt1 = GlobalFunctions.FechaMayusculasMinusculasSinAño(fechaActual)
                ' Date equality compares the time part too. A pooled row whose Fecha carries a
                ' time of day different from fechaActual is not matched, and the column falls back
                ' to 0.
                producto.CantidadExistenciasDia1 = (From p In existenciasDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaActual Select p.CantidadExistencias).DefaultIfEmpty().Sum()
                producto.CantidadMaxDia1 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaActual Select p.CantidadMax).DefaultIfEmpty().Sum()
                producto.CantidadMedDia1 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaActual Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMinDia1 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaActual Select p.CantidadMin).DefaultIfEmpty().Sum()

                'Presentaciones Días Anteriores
                producto.FechaDiaTxt2 = GlobalFunctions.FechaMayusculasMinusculasSinAño(fechaDia1)
                ' Column numbering is one ahead of the offset variable. Dia2 uses fechaDia1, so
                ' for a requested 10th it holds the 9th.
                producto.CantidadExistenciasDia2 = (From p In existenciasDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia1 Select p.CantidadExistencias).DefaultIfEmpty().Sum()
                producto.CantidadMaxDia2 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia1 Select p.CantidadMax).DefaultIfEmpty().Sum()
                producto.CantidadMedDia2 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia1 Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMinDia2 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia1 Select p.CantidadMin).DefaultIfEmpty().Sum()

                ' Dia3 is two days before the requested date.
                producto.FechaDiaTxt3 = GlobalFunctions.FechaMayusculasMinusculasSinAño(fechaDia2)
                producto.CantidadExistenciasDia3 = (From p In existenciasDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia2 Select p.CantidadExistencias).DefaultIfEmpty().Sum()
                producto.CantidadMaxDia3 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia2 Select p.CantidadMax).DefaultIfEmpty().Sum()
                producto.CantidadMedDia3 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia2 Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMinDia3 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia2 Select p.CantidadMin).DefaultIfEmpty().Sum()

                ' Dia4 is three days before the requested date.
                producto.FechaDiaTxt4 = GlobalFunctions.FechaMayusculasMinusculasSinAño(fechaDia3)
                producto.CantidadExistenciasDia4 = (From p In existenciasDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia3 Select p.CantidadExistencias).DefaultIfEmpty().Sum()
                producto.CantidadMaxDia4 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia3 Select p.CantidadMax).DefaultIfEmpty().Sum()
                producto.CantidadMedDia4 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia3 Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMinDia4 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia3 Select p.CantidadMin).DefaultIfEmpty().Sum()

                ' Dia5, four days back, is the oldest day in the window.
                producto.FechaDiaTxt5 = GlobalFunctions.FechaMayusculasMinusculasSinAño(fechaDia4)
                producto.CantidadExistenciasDia5 = (From p In existenciasDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia4 Select p.CantidadExistencias).DefaultIfEmpty().Sum()
                producto.CantidadMaxDia5 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia4 Select p.CantidadMax).DefaultIfEmpty().Sum()
                producto.CantidadMedDia5 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia4 Select p.CantidadMed).DefaultIfEmpty().Sum()
                producto.CantidadMinDia5 = (From p In maxMinDelDia Where p.IdProducto = producto.IdProducto AndAlso p.Fecha = fechaDia4 Select p.CantidadMin).DefaultIfEmpty().Sum()

            Next

            ' Receives the list with every day column already filled. Its result replaces
            ' productos, so whatever it returns is what gets sorted and sent back.
            productos = getExistenciasKit(idSucursal, productos)

            ' Sorting by code length first, then by code, puts shorter codes ahead. "9" comes
            ' before "10", whereas a plain string sort would put "10" first.
            productos = (From a In productos
                         Order By a.CodigoProducto.Length, a.CodigoProducto
                         Select a).ToList()

            ' The list may be empty when the branch has no active products. No error is raised in
            ' that case.
            Return productos

        End Function

    End Class
End Namespace
