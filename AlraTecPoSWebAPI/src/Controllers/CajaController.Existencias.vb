' Part of CajaController: it decides whether sales are limited to stock, works out available stock
' for one product or a list, fills prices from the branch's active price list, and exposes a
' logging endpoint. The helpers share the controller's _dbEntities context. Stock always comes
' from ExistenciasController.getExistenciasDia for the current day. A kit's stock is derived from
' its component rows in ProductoKit rather than read directly. The list helpers change the
' ProductoVentaModel objects they receive and return the same list, so they can be chained.
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Isla.Models
Imports AlraTec.PoS.WebAPI.Models

Namespace Controllers
    Partial Public Class CajaController
        Inherits ApiController

        ''' <summary>
        ''' Decides whether sales must be limited to stock on hand for the given branch. The global
        ''' VentaSoloExistencias row is read with Single, so exactly one row must exist or the query
        ''' throws. Any value other than "Sucursal" must be Boolean text such as "True" or "False"
        ''' for Convert.ToBoolean.
        ''' </summary>
        Private Function validarExistencias(ByVal idSucursal As String) As Boolean
            Dim valExist = (From c In _dbEntities.Configuracion
                            Where c.IdConfiguracion = "VentaSoloExistencias"
                            Select c).Single()

            If valExist.Valor <> "Sucursal" Then
                validarExistencias = Convert.ToBoolean(valExist.Valor)
            Else
                If valExist.Valor = "Sucursal" Then
                    ' With "Sucursal", the branch's own row decides, and a branch with no row
                    ' sells without the stock limit (False).
                    Dim sucursalExist = (From c In _dbEntities.SucursalConfiguracion
                                         Where c.IdConfiguracion = "VentaSoloExistencias" AndAlso c.IdSucursal = idSucursal
                                         Select c).SingleOrDefault()

                    If (sucursalExist Is Nothing) Then
                        validarExistencias = False
                    Else
                        validarExistencias = Convert.ToBoolean(sucursalExist.Valor)
                    End If

                End If

            End If

        End Function

        ''' <summary>
        ''' Returns the units available today in a branch for one product. For a kit, the figure is
        ''' how many whole kits its components can build: each component's stock is divided by the
        ''' quantity the kit uses and floored, and the smallest result wins. Example: components
        ''' with 10 units at 3 per kit and 7 units at 2 per kit give 3 and 3, so 3 kits.
        ''' </summary>
        Private Function getExistencias(ByVal idSucursal As String, ByVal idProducto As Integer, ByVal kit As Boolean) As Integer
            ' The server's local date with the time removed; getPrecioPublico dates its price
            ' lists by Mexico time instead.
            Dim today As Date = New Date(Now.Year, Now.Month, Now.Day)
            Dim _existenciasController As New ExistenciasController()
            If kit Then
                ' Stays Nothing until the first component is read, so the first quotient seeds the
                ' minimum. A kit with no component rows ends as Nothing and returns 0.
                Dim returnExistencias? As Integer = Nothing
                Dim kitsProducto As List(Of ProductoKit) = (From a In _dbEntities.ProductoKit
                                                            Where a.IdProductoCompra = idProducto
                                                            Select a).ToList()

                For Each kitProducto In kitsProducto
                    Dim codigoProducto As String = (From p In _dbEntities.Producto
                                                    Where p.IdProducto = kitProducto.IdProductoIncluido
                                                    Select Codigo = p.CodigoProducto).FirstOrDefault()

                    Dim existencias = _existenciasController.getExistenciasDia(idSucursal, kitProducto.IdProductoIncluido, codigoProducto, today)
                    ' A component with no stock row makes the whole kit unavailable, so the loop
                    ' stops at 0.
                    If existencias.Count = 0 Then
                        returnExistencias = 0
                        Exit For
                    Else
                        If returnExistencias Is Nothing Then
                            ' Only the first stock row returned for the component is used.
                            returnExistencias = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kitProducto.Cantidad))
                        Else
                            Dim temp As Integer = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kitProducto.Cantidad))
                            If temp < returnExistencias Then
                                returnExistencias = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kitProducto.Cantidad))
                            End If
                        End If
                    End If
                Next

                getExistencias = returnExistencias.GetValueOrDefault()

            Else
                Dim codigoProducto As String = (From p In _dbEntities.Producto
                                                Where p.IdProducto = idProducto
                                                Select Codigo = p.CodigoProducto).FirstOrDefault()
                Dim existencias = _existenciasController.getExistenciasDia(idSucursal, idProducto, codigoProducto, today)
                ' For a plain product only the first row counts here, whereas the list overload
                ' sums every row for the product.
                If existencias.Count = 0 Then
                    getExistencias = 0
                Else
                    getExistencias = existencias.Item(0).CantidadExistencias
                End If
            End If

            Return getExistencias
        End Function

        ''' <summary>
        ''' Sets Existencias on each product of the list in place and returns the same list. It
        ''' loads the branch's stock for the day in one call (product 0, no code) and reads all kit
        ''' rows once. It then applies the same kit rule as the single-product overload. Kit
        ''' components are still read one by one through getExistenciasDia.
        ''' </summary>
        Private Function getExistencias(ByVal idSucursal As String, ByVal allProductos As List(Of ProductoVentaModel)) As List(Of ProductoVentaModel)
            Dim today As Date = New Date(Now.Year, Now.Month, Now.Day)
            Dim _existenciasController As New ExistenciasController()
            Dim allExistencias = _existenciasController.getExistenciasDia(idSucursal, 0, Nothing, today)
            Dim allKitProductos As List(Of ProductoKit) = (From a In _dbEntities.ProductoKit
                                                           Select a).ToList()

            For Each producto In allProductos
                If producto.Kit Then
                    Dim returnExistencias? As Integer = Nothing
                    ' Filters the preloaded kit rows in memory instead of querying the database
                    ' for each product.
                    Dim kitsProducto As List(Of ProductoKit) = (From a In allKitProductos
                                                                Where a.IdProductoCompra = producto.IdProducto
                                                                Select a).ToList()

                    For Each kit In kitsProducto
                        Dim codigoProducto As String = (From p In _dbEntities.Producto
                                                        Where p.IdProducto = kit.IdProductoIncluido
                                                        Select Codigo = p.CodigoProducto).FirstOrDefault()

                        Dim existencias = _existenciasController.getExistenciasDia(idSucursal, kit.IdProductoIncluido, codigoProducto, today)
                        If existencias.Count = 0 Then
                            returnExistencias = 0
                            Exit For
                        Else
                            If returnExistencias Is Nothing Then
                                returnExistencias = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kit.Cantidad))
                            Else
                                Dim temp As Integer = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kit.Cantidad))
                                If temp < returnExistencias Then
                                    returnExistencias = Convert.ToInt32(Math.Floor(existencias.Item(0).CantidadExistencias / kit.Cantidad))
                                End If
                            End If
                        End If
                    Next

                    producto.Existencias = returnExistencias.GetValueOrDefault()
                Else
                    ' DefaultIfEmpty makes a product with no stock rows sum to 0; several rows for
                    ' one product are added together.
                    producto.Existencias = (From a In allExistencias
                                            Where a.IdProducto = producto.IdProducto).Select(Function(a) a.CantidadExistencias).DefaultIfEmpty().Sum()
                End If
            Next

            Return allProductos
        End Function

        ''' <summary>
        ''' Fills the list price and the public price of each product from the branch's price list
        ''' in force today, chosen and rounded as in getProducto. Products the list has no price for
        ''' keep 0; the same list instance is returned.
        ''' </summary>
        Private Function getPrecioPublico(ByVal idSucursal As String, ByVal allProductos As List(Of ProductoVentaModel), ByVal uber As Boolean, ByVal rappi As Boolean, ByVal didi As Boolean) As List(Of ProductoVentaModel)
            ' A list applies by the Mexico-time calendar date, with both FechaInicial and
            ' FechaFinal included, and only while its status is "A".
            Dim fecha As Date = GlobalFunctions.MexicoTime(Now).Date
            Dim listasPrecios = (From l In _dbEntities.ListaPrecio
                                 Join suc In _dbEntities.ListaPrecioSucursal On l.IdListaPrecio Equals suc.IdListaPrecio
                                 Where suc.IdSucursal = idSucursal AndAlso fecha >= l.FechaInicial AndAlso fecha <= l.FechaFinal AndAlso l.IdStatus = "A"
                                 Select l).ToList()
            ' Only the first platform flag set counts (Uber, Rappi, Didi); in-store sales take the
            ' lists flagged for no platform.
            Dim listaPrecio = (From a In listasPrecios
                               Where If(uber, a.Uber, If(rappi, a.Rappi, If(didi, a.Didi, Not (a.Uber Or a.Rappi Or a.Didi))))
                               Order By a.IdListaPrecio Descending
                               Select a).FirstOrDefault
            ' With no matching list, the products come back untouched, keeping whatever prices
            ' they already carried.
            If listaPrecio Is Nothing Then
                Return allProductos
            End If

            ' Copied to a plain Integer so the query below and the model assignment use the same
            ' value.
            Dim idListaPrecio As Integer = listaPrecio.IdListaPrecio
            Dim precios = (From p In _dbEntities.ListaPrecioProducto
                           Where p.IdListaPrecio = idListaPrecio
                           Select p).ToList()

            For Each producto In allProductos
                ' Copied to a local so the lambda compares against a fixed value for this product.
                Dim idProducto As Integer = producto.IdProducto
                Dim precio = precios.FirstOrDefault(Function(p) p.IdProducto = idProducto)
                If precio IsNot Nothing Then
                    producto.IdListaPrecio = idListaPrecio
                    producto.ListaPrecioTxt = listaPrecio.Nombre
                    producto.PrecioLista = precio.PrecioLista
                    ' IEPS and IVA are both taken on the list price, not on each other, and each
                    ' is rounded to cents. The sum is then rounded to a whole unit away from zero.
                    ' Example: list price 12.50 with 0% IEPS and 16% IVA gives 2.00 IVA and a
                    ' total of 14.50, which becomes 15 (banker's rounding would give 14).
                    Dim ieps As Double = Math.Round(producto.PrecioLista * producto.IEPSPorcentaje / 100, 2, MidpointRounding.AwayFromZero)
                    Dim iva As Double = Math.Round(producto.PrecioLista * producto.IVAPorcentaje / 100, 2, MidpointRounding.AwayFromZero)
                    producto.PrecioPublico = Math.Round(producto.PrecioLista + ieps + iva, 0, MidpointRounding.AwayFromZero)
                End If
            Next

            Return allProductos
        End Function

        ''' <summary>
        ''' Writes the posted text to the log under the given token, stamped with the current time,
        ''' and answers 200 with True.
        ''' </summary>
        <HttpPost>
        <Route("caja/logCajaPagoOpen/{UUID}/{token}")>
        Public Function logCajaPagoOpen(<FromBody> ByVal logTxt As String, <FromUri> ByVal UUID As String, <FromUri> ByVal token As String) As HttpResponseMessage
            GlobalFunctions.Log(token, "CajaController.logCajaPagoOpen()", "Fecha", GlobalFunctions.FechaHoraSegundosMayusculasMinusculas(Now), "ItemPago", logTxt, Nothing, Nothing)
            Return Request.CreateResponse(HttpStatusCode.OK, True)
        End Function

    End Class
End Namespace
