' Resolves a scanned code into a priced sale line for a branch's point-of-sale register and
' returns it as JSON. The flow runs in a fixed order. It validates the token, then requires a
' register opening, then finds one active product at the branch. Next it picks a price list by
' delivery platform and computes the public price from IEPS and IVA. It then hands the model to
' one promotion helper and finally attaches points. Business failures come back as HTTP 200 with
' Ok=False and a Msg, and only a bad token yields 401. Every query goes through the shared
' _dbEntities context of the partial CajaController class.
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary
Imports System.Web

Namespace Controllers
    Partial Public Class CajaController
        Inherits System.Web.Http.ApiController

        ''' <summary>
        ''' Every argument, including the token, is a path segment, so the booleans must arrive as
        ''' text such as "true" or "false", and valeRestante must be a number that parses.
        ''' </summary>
        <HttpGet>
        <Route("caja/getProducto/{fechaTxt}/{idSucursal}/{codigo}/{otrosCodigos}/{uber}/{rappi}/{didi}/{cumple}/{idCupon}/{idVale}/{valeRestante}/{token}")>
        Public Function getProducto(<FromUri> fechaTxt As String, <FromUri> idSucursal As String, <FromUri> codigo As String, <FromUri> otrosCodigos As String, <FromUri> uber As Boolean, <FromUri> rappi As Boolean, <FromUri> didi As Boolean, <FromUri> cumple As Boolean, <FromUri> idCupon As Integer, <FromUri> idVale As Integer, <FromUri> valeRestante As Double, <FromUri> token As String) As HttpResponseMessage

            ' Rebuilds the requested path for the error body and the log entry; Boolean and
            ' numeric values are concatenated with their default string conversion.
            Dim pe_url As String = "caja/getProducto/" & fechaTxt & "/" & idSucursal & "/" & codigo & "/" & otrosCodigos & "/" & uber & "/" & rappi & "/" & didi & "/" & cumple & "/" & idCupon & "/" & idVale & "/" & valeRestante & "/" & token
            Dim pe_ip As String = HttpContext.Current.Request.UserHostAddress
            ' The token is checked twice, once here for validity and again below to read the user,
            ' and both calls receive the caller's IP.
            If Not ValidateToken(token, True, pe_ip).Valido Then
                Return Request.CreateResponse(HttpStatusCode.Unauthorized, CreateError(HttpStatusCode.Unauthorized, pe_url, "El token es inválido"))
            End If
            GlobalFunctions.Log(token, "CajaController.getProducto()", "url", pe_url, "codigo", codigo, Nothing, Nothing)

            Dim pe_usuario As String = ValidateToken(token, True, pe_ip).Usuario

            'verificar apertura
            Dim pe_aperturas = New CajaAperturaController().getAllCajaApertura2(fechaTxt, fechaTxt, pe_usuario, idSucursal, "PR")
            ' The date text is passed as both ends of the range, so only an opening for that
            ' single day, user and branch with filter "PR" allows selling.
            If pe_aperturas.Count = 0 Then
                Dim pe_Respuesta As New ProductoVentaModel
                pe_Respuesta.Ok = False
                pe_Respuesta.Msg = "No existe apertura de caja"
                Return Request.CreateResponse(HttpStatusCode.OK, pe_Respuesta)
            End If

            ' The time of day is copied onto a fixed date for time-only promotion checks, while
            ' pe_Fecha is truncated to midnight for date-range checks; for example, 15:30:10
            ' becomes 2000-01-01 15:30:10 plus today at 00:00.
            Dim pe_Fecha As DateTime = MexicoTime(Now)
            Dim pe_HoraCanje As DateTime = New DateTime(2000, 1, 1, pe_Fecha.Hour, pe_Fecha.Minute, pe_Fecha.Second)
            pe_Fecha = New DateTime(pe_Fecha.Year, pe_Fecha.Month, pe_Fecha.Day)

            ' A 13-character code is cut to its first 12 characters before being compared with
            ' both CodigoProducto and Barcode.
            If codigo.Length = 13 Then
                codigo = codigo.Substring(0, 12)
            End If

            Dim pe_Producto As New ProductoVentaModel

            ' Matches on either product code or barcode, but only where the branch row is active.
            ' Null Kit, IEPS and IVA default to False and 0, so the tax arithmetic below never
            ' meets Nothing.
            Dim pe_ListaProductos = (From p In _dbEntities.Producto
                                     Join sp In _dbEntities.SucursalProducto
                                         On p.CodigoProducto Equals sp.CodigoProducto
                                     Where (p.CodigoProducto = codigo Or p.Barcode = codigo) And
                                     sp.IdSucursal = idSucursal And
                                     sp.IdStatus = "A"
                                     Select New ProductoVentaModel With {
                                         .IdProducto = p.IdProducto,
                                         .ProductoTxt = p.Nombre,
                                         .CodigoProducto = p.CodigoProducto,
                                         .Barcode = p.Barcode,
                                         .IdCategoria = p.IdCategoria,
                                         .IdTipoSegmento = p.IdTipoSegmento,
                                         .IdStatus = p.IdStatus,
                                         .Kit = If(p.Kit Is Nothing, False, p.Kit),
                                         .Imagen = p.Imagen,
                                         .IEPSPorcentaje = If(p.IEPS Is Nothing, 0, p.IEPS),
                                         .IVAPorcentaje = If(p.IVA Is Nothing, 0, p.IVA),
                                        .IdClaveProdServicio = p.IdClaveProdServicio,
                                         .IdClaveUnidad = p.IdClaveUnidad
                                     }).ToList

            ' With no match, a birthday request still goes to the birthday promotion on an empty
            ' model, and any other request fails.
            If pe_ListaProductos.Count = 0 Then
                pe_Producto = New ProductoVentaModel
                If cumple Then
                    pe_Producto.Ok = True
                    pe_Producto = getPromocionCumpleañeros(pe_Producto, otrosCodigos, idSucursal, pe_Fecha)
                Else
                    pe_Producto.Ok = False
                    pe_Producto.Msg = "No existe producto"
                End If
            ElseIf pe_ListaProductos.Count = 1 Then
                pe_Producto = pe_ListaProductos(0)

                ' The product's own status is checked separately from the branch status filtered
                ' in the query.
                If pe_Producto.IdStatus = "I" Then
                    pe_Producto.Ok = False
                    pe_Producto.Msg = "El producto esta inactivo"
                Else
                    ' Stock figures are attached before pricing, and kits are passed through so
                    ' their stock can be computed differently.
                    pe_Producto.ValidarExistencias = validarExistencias(idSucursal)
                    pe_Producto.Existencias = getExistencias(idSucursal, pe_Producto.IdProducto, pe_Producto.Kit)

                    If pe_Producto.Imagen Is Nothing OrElse pe_Producto.Imagen = "" Then
                        pe_Producto.Imagen = "default.png"
                    End If

                    ' A scan always adds one unit.
                    pe_Producto.Cantidad = 1

                    ' Candidate lists must be linked to the branch, be active, and have a date
                    ' range that covers today's midnight date, with both ends inclusive.
                    Dim pe_ListaPrecios = (From l In _dbEntities.ListaPrecio
                                           Join suc In _dbEntities.ListaPrecioSucursal
                                            On l.IdListaPrecio Equals suc.IdListaPrecio
                                           Where suc.IdSucursal = idSucursal AndAlso
                                           pe_Fecha >= l.FechaInicial AndAlso
                                           pe_Fecha <= l.FechaFinal AndAlso
                                           l.IdStatus = "A"
                                           Select l).ToList()

                    Dim pe_ListaPrecio As ListaPrecio

                    ' Platform flags are tested in the order Uber, Rappi, Didi, so only the first
                    ' true flag counts. Among matching lists, the highest IdListaPrecio wins. A
                    ' store sale needs a list with all three platform flags false.
                    If uber Then
                        'Uber
                        pe_ListaPrecio = (From a In pe_ListaPrecios
                                              Where a.Uber = uber
                                              Order By a.IdListaPrecio Descending
                                          Select a).FirstOrDefault
                    ElseIf rappi Then
                        'Rappi
                        pe_ListaPrecio = (From a In pe_ListaPrecios
                                              Where a.Rappi = rappi
                                              Order By a.IdListaPrecio Descending
                                          Select a).FirstOrDefault
                    ElseIf didi Then
                        'Didi
                        pe_ListaPrecio = (From a In pe_ListaPrecios
                                              Where a.Didi = didi
                                              Order By a.IdListaPrecio Descending
                                          Select a).FirstOrDefault
                    Else
                        pe_ListaPrecio = (From a In pe_ListaPrecios
                                              Where a.Uber = False AndAlso a.Rappi = False AndAlso a.Didi = False
                                              Order By a.IdListaPrecio Descending
                                          Select a).FirstOrDefault
                    End If

                    ' Failure replaces the model, discarding the product data already filled in.
                    If pe_ListaPrecio Is Nothing Then
                        pe_Producto = New ProductoVentaModel
                        pe_Producto.Ok = False
                        pe_Producto.Msg = "No existe lista de precios para esta sucursal."
                    Else
                        pe_Producto.IdListaPrecio = pe_ListaPrecio.IdListaPrecio
                        pe_Producto.ListaPrecioTxt = pe_ListaPrecio.Nombre

                        Dim pe_ProductoxListaPrecio = (From p In _dbEntities.ListaPrecioProducto
                                                    Where p.IdListaPrecio = pe_Producto.IdListaPrecio AndAlso
                                                    p.IdProducto = pe_Producto.IdProducto
                                                    Select p).FirstOrDefault

                        If pe_ProductoxListaPrecio Is Nothing Then
                            pe_Producto = New ProductoVentaModel
                            pe_Producto.Ok = False
                            pe_Producto.Msg = "No existe precio para este producto."
                        Else
                            pe_Producto.PrecioLista = pe_ProductoxListaPrecio.PrecioLista
                            ' Each tax is computed from the list price and rounded to cents away
                            ' from zero, and then the total is rounded to whole units; for
                            ' example, 50.50 with 16% IVA gives 8.08, for a total of 58.58, which
                            ' becomes 59.
                            Dim pe_IEPS As Double = (Math.Round(pe_Producto.PrecioLista * pe_Producto.IEPSPorcentaje / 100, 2, MidpointRounding.AwayFromZero))
                            Dim pe_IVA As Double = (Math.Round(pe_Producto.PrecioLista * pe_Producto.IVAPorcentaje / 100, 2, MidpointRounding.AwayFromZero))

                            pe_Producto.PrecioPublico = pe_Producto.PrecioLista + pe_IEPS + pe_IVA
                            pe_Producto.PrecioPublico = Math.Round(pe_Producto.PrecioPublico, 0, MidpointRounding.AwayFromZero)

                            pe_Producto.Ok = True

                            ' Platform sales never get promotions. Otherwise exactly one helper
                            ' runs, in the priority voucher, coupon, birthday, then general. Only
                            ' the voucher and general helpers receive the time of day, and only
                            ' the voucher helper receives the remaining balance.
                            If Not (uber Or didi Or rappi) Then
                                'no criterio Plataformas
                                If idVale > 0 Then
                                    pe_Producto = getPromocionVale(idVale, valeRestante, pe_Producto, otrosCodigos, idSucursal, pe_Fecha, pe_HoraCanje)
                                ElseIf idCupon > 0 Then
                                    pe_Producto = getPromocionCupon(pe_Producto, idCupon, otrosCodigos, idSucursal, pe_Fecha)
                                ElseIf cumple Then
                                    pe_Producto = getPromocionCumpleañeros(pe_Producto, otrosCodigos, idSucursal, pe_Fecha)
                                Else
                                    pe_Producto = getPromocion(pe_Producto, otrosCodigos, idSucursal, pe_Fecha, pe_HoraCanje)
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf pe_ListaProductos.Count > 1 Then
                ' Several rows can arise when the code matches one product's code and another's
                ' barcode, or when a product has more than one active branch row. Both cases are
                ' rejected rather than guessed.
                pe_Producto = New ProductoVentaModel
                pe_Producto.Ok = False
                pe_Producto.Msg = "Multiples Productos"
            End If

            ' Points are looked up on every path, including failure models whose CodigoProducto
            ' was never set, and the result is still returned as HTTP 200.
            Dim pe_Puntos = getPuntos(pe_Producto.CodigoProducto, idSucursal)
            pe_Producto.PuntosAcumulables = pe_Puntos.PuntosAcumulables
            pe_Producto.PuntosCanjeables = pe_Puntos.PuntosCanjeables

            Return Request.CreateResponse(HttpStatusCode.OK, pe_Producto)
        End Function

    End Class
End Namespace
