' Web API endpoints that report a product's stock levels. The first endpoint looks up a product
' code and collects today's stock rows from every active branch, tagging each row with its branch.
' The second endpoint builds a four-series chart payload (stock, minimum, medium, maximum) for one
' branch and product across an inclusive date range, with one point per day. Both endpoints
' validate the token against the caller's IP before doing anything else, and they answer
' Unauthorized on failure. They share the class's _dbEntities context and the per-day helpers
' getExistenciasDia and getMaxMinDia.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.CFDI
Imports AlraTec.PoS.CFDI_v4
Imports AlraTec.PoS.WebAPI.Models
Imports SKIA.PrintTicket
Imports System.Web
Imports OfficeOpenXml
Imports SKIA.FuncionesComunes.STANDARD


Namespace Controllers
    Partial Public Class ExistenciasController
        Inherits System.Web.Http.ApiController


        <HttpGet> <Route("existencias/getAllExistenciasAllSucursales/{codigo}/{token}")>
        Public Function getAllExistenciasAllSucursales(<FromUri> codigo As String, <FromUri> token As String) As HttpResponseMessage
            ' Label passed to CreateError so error responses identify the request; it embeds the
            ' raw code and token.
            Dim NombreMetodo As String = "existencias/getExistenciasAllSucursales/" & codigo & "/" & token
            Dim IP As String = HttpContext.Current.Request.UserHostAddress

            ' The second argument is False here but True in the chart endpoint, so the two
            ' endpoints validate tokens differently.
            Dim TokenResult As TokenModel = GlobalFunctions.ValidateToken(token, False, IP)
            If Not TokenResult.Valido Then
                Return Me.Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                 GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, NombreMetodo, "El token es inválido"))
            End If

            ' Strips the time of day so the per-day lookup receives a midnight date for today.
            Dim Hoy As New Date(Now.Year, Now.Month, Now.Day)

            ' If no product has this code, or if more than one does, an error response is returned.
            Dim IdsProducto As List(Of Integer) = (From p In _dbEntities.Producto
                                                   Where p.CodigoProducto = codigo
                                                   Select id = p.IdProducto).Take(2).ToList
            ' Take(2) is enough to tell zero, one or many matches: three products sharing the code
            ' load only two ids, Count is 2, and NotFound is returned.
            If IdsProducto.Count <> 1 Then
                Return Me.Request.CreateResponse(HttpStatusCode.NotFound,
                                                 GlobalFunctions.CreateError(HttpStatusCode.NotFound, NombreMetodo, "El código de producto no es válido"))
            End If
            Dim IdProducto As Integer = IdsProducto(0)

            ' Only branches with status "A" are queried, and their Orden value fixes the order of
            ' rows in the response.
            Dim ListaDeSucursales As List(Of Sucursal) = (From s In _dbEntities.Sucursal
                                                          Where s.IdStatus = "A"
                                                          Order By s.Orden
                                                          Select s).ToList

            Dim lista As New List(Of ProductoExistenciaModel)
            For Each SucursalInfo In ListaDeSucursales
                ' The product code is passed alongside the id that was resolved from it.
                Dim listaSucursalInfo As List(Of ProductoExistenciaModel) = getExistenciasDia(SucursalInfo.IdSucursal, IdProducto, codigo, Hoy)
                For Each a In listaSucursalInfo
                    ' Every returned row is overwritten with its branch; SucursalTxt joins
                    ' IdAlmacen and Nombre, so "01" and "Centro" give "01 - Centro".
                    a.IdSucursal = SucursalInfo.IdSucursal
                    a.SucursalTxt = SucursalInfo.IdAlmacen & " - " & SucursalInfo.Nombre
                Next
                ' A branch with no rows adds nothing; with no active branches the response is an
                ' empty list with status 200.
                lista.AddRange(listaSucursalInfo)
            Next

            Return Me.Request.CreateResponse(HttpStatusCode.OK, lista)

        End Function

        ''' <summary>Este método consulta la lista de existencias de un producto en particular y lo devuelve como modelo de 4 conjuntos de datos , utiliza la función getExistenciasDia del archivo de Funciones</summary> 
        <HttpGet> <Route("existencias/getAllDatosParaChart/{idSucursal}/{idProducto}/{fechaInicialTxt}/{fechaFinalTxt}/{token}")>
        Public Function getAllDatosParaChart(<FromUri> idSucursal As String, <FromUri> idProducto As Integer, <FromUri> fechaInicialTxt As String, <FromUri> fechaFinalTxt As String, <FromUri> token As String) As HttpResponseMessage
            Dim NombreMetodo As String = "existencias/getAllDatosParaChart/" & idSucursal & "/" & idProducto & "/" & fechaInicialTxt & "/" & fechaFinalTxt & "/" & token
            Dim IP As String = HttpContext.Current.Request.UserHostAddress

            Dim TokenResult As TokenModel = GlobalFunctions.ValidateToken(token, True, IP)
            If Not TokenResult.Valido Then
                Return Me.Request.CreateResponse(HttpStatusCode.Unauthorized,
                                                 GlobalFunctions.CreateError(HttpStatusCode.Unauthorized, NombreMetodo, "El token es inválido"))
            End If


            ' The four datasets are added in a fixed order (stock, minimum, medium, maximum), and
            ' each dataset's data list is filled day by day in the loop below.
            Dim chartData As New ChartDataModel
            chartData.datasets = New List(Of ChartDatasetModel)

            Dim chartDatasetExistencia = New ChartDatasetModel
            chartDatasetExistencia.label = "Existencias"
            chartDatasetExistencia.backgroundColor = "rgba(24,60,110,0.8)"
            chartDatasetExistencia.borderColor = "#183C6E"
            chartDatasetExistencia.borderWidth = 3
            chartDatasetExistencia.data = New List(Of ChartPointModel)
            chartData.datasets.Add(chartDatasetExistencia)

            Dim chartDatasetMinimo = New ChartDatasetModel
            chartDatasetMinimo.label = "Mínimo"
            chartDatasetMinimo.backgroundColor = "rgba(192,0,0,0.6)"
            chartDatasetMinimo.borderColor = "#c00000"
            chartDatasetMinimo.borderWidth = 1
            chartDatasetMinimo.data = New List(Of ChartPointModel)
            chartData.datasets.Add(chartDatasetMinimo)

            Dim chartDatasetMedio = New ChartDatasetModel
            chartDatasetMedio.label = "Medio"
            chartDatasetMedio.backgroundColor = "rgba(255,255,0,0.6)"
            chartDatasetMedio.borderColor = "#ffff00"
            chartDatasetMedio.borderWidth = 1
            chartDatasetMedio.data = New List(Of ChartPointModel)
            chartData.datasets.Add(chartDatasetMedio)

            Dim chartDatasetMaximo = New ChartDatasetModel
            chartDatasetMaximo.label = "Máximo"
            chartDatasetMaximo.backgroundColor = "rgba(0,136,0,0.6)"
            chartDatasetMaximo.borderColor = "#008800"
            chartDatasetMaximo.borderWidth = 1
            chartDatasetMaximo.data = New List(Of ChartPointModel)
            chartData.datasets.Add(chartDatasetMaximo)

            ' Both range limits arrive as URL text and are converted by DateFromWebApp.
            Dim fechaIni As Date = GlobalFunctions.DateFromWebApp(fechaInicialTxt)
            Dim fechaFin As Date = GlobalFunctions.DateFromWebApp(fechaFinalTxt)

            Dim codigoProducto As String = Nothing
            ' The code is looked up only for a positive id; otherwise, or when no product matches,
            ' Nothing is passed to getExistenciasDia.
            If idProducto > 0 Then codigoProducto = (From p In _dbEntities.Producto
                                                     Where p.IdProducto = idProducto
                                                     Select cod = p.CodigoProducto).FirstOrDefault
            ' Walks the range one day at a time, inclusive of both ends, so three calendar days
            ' yield three points per series; if the end precedes the start, the loop never runs
            ' and all four datasets stay empty.
            Dim f As Date = fechaIni
            While f <= fechaFin
                Dim lista As List(Of ProductoExistenciaModel) = getExistenciasDia(idSucursal, idProducto, codigoProducto, f)

                Dim pExistencia As New ChartPointModel
                ' Every series uses the same yyyy-MM-dd label for a given day, which keeps the
                ' four series aligned on the x axis.
                pExistencia.x = f.ToString("yyyy-MM-dd")
                If lista.Count = 0 Then
                    pExistencia.y = 0
                Else
                    ' Only the first row for the day is charted; a day with no rows plots 0.
                    pExistencia.y = lista(0).CantidadExistencias
                End If
                chartDatasetExistencia.data.Add(pExistencia)


                ' Queried once per day; its first row feeds all three threshold series below.
                Dim lista2 As List(Of ProductoExistenciaModel) = getMaxMinDia(idSucursal, idProducto, f)

                Dim pMinimo As New ChartPointModel
                pMinimo.x = f.ToString("yyyy-MM-dd")
                ' With no row, minimum, medium and maximum each plot 0 for that day rather than
                ' being skipped, so every series keeps one point per day.
                If lista2.Count = 0 Then
                    pMinimo.y = 0
                Else
                    pMinimo.y = lista2(0).CantidadMin
                End If
                chartDatasetMinimo.data.Add(pMinimo)

                Dim pMedio As New ChartPointModel
                pMedio.x = f.ToString("yyyy-MM-dd")
                If lista2.Count = 0 Then
                    pMedio.y = 0
                Else
                    pMedio.y = lista2(0).CantidadMed
                End If
                chartDatasetMedio.data.Add(pMedio)

                Dim pMaximo As New ChartPointModel
                pMaximo.x = f.ToString("yyyy-MM-dd")
                If lista2.Count = 0 Then
                    pMaximo.y = 0
                Else
                    pMaximo.y = lista2(0).CantidadMax
                End If
                chartDatasetMaximo.data.Add(pMaximo)

                f = f.AddDays(1)
            End While

            ' Status 200 is returned even when every point is 0.
            Return Me.Request.CreateResponse(HttpStatusCode.OK, chartData)
        End Function

    End Class

End Namespace
