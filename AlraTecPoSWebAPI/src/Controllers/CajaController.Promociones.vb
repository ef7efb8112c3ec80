Imports System.Data.SqlClient
Imports System.Web.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports MITETIX.FuncionesComunes

Namespace Controllers
    Partial Public Class CajaController
        Inherits System.Web.Http.ApiController


        ''' <summary>
        ''' Only one promotion is used even if several match; the date range includes both its start
        ''' and end dates.
        ''' </summary>
        Private Function getPromocionCumpleañeros(itemProd As ProductoVentaModel, otrosCodigos As String, idSucursal As String, fecha As Date) As ProductoVentaModel
            'Recupera todas las promo de cumpleañero 
            Dim lstPromocionesCumpl = (From p In _dbEntities.Promocion
                                  Join suc In _dbEntities.PromocionSucursal On p.IdPromocion Equals suc.IdPromocion
                                  Where p.IdTipoPromocion = "CUMPL" AndAlso suc.IdSucursal = idSucursal _
                                     AndAlso p.IdStatus = "A" _
                                  AndAlso fecha >= p.FechaInicial AndAlso fecha <= p.FechaFinal
                                  Select p).FirstOrDefault

            ' With no active promotion the product is returned unchanged.
            If lstPromocionesCumpl IsNot Nothing Then
                'Revisar la promo de PRODUCTOS
                'Recupera todos los Productos relacionados a esta promocion (la que se aplicará)
                Dim itemPromo = (From p In _dbEntities.Producto
                                 Join pp In _dbEntities.PromocionProducto On p.IdProducto Equals pp.IdProducto
                                 Where pp.IdPromocion = lstPromocionesCumpl.IdPromocion _
                                    And pp.IdTipoCompraDescuento = "DESC"
                                 Select p.CodigoProducto)

                'Luego revisar la promo de CATEGORIAS
                'Recupera todas las categorías relacionadas a esta promocion
                Dim itemPromoCateg = (From p In _dbEntities.Producto
                                      Join pc In _dbEntities.PromocionCategoria On p.IdCategoria Equals pc.IdCategoria
                                      Where pc.IdPromocion = lstPromocionesCumpl.IdPromocion _
                                    And pc.IdTipoCompraDescuento = "DESC"
                                      Select p.CodigoProducto)

                'Enseguida revisar la promo de SEGMENTO
                'Recupera todos los segmentos de la promo
                Dim itemPromoSegmento = (From p In _dbEntities.Producto
                                         Join ps In _dbEntities.PromocionSegmento On p.IdTipoSegmento Equals ps.IdTipoSegmento
                                         Where ps.IdPromocion = lstPromocionesCumpl.IdPromocion _
                                    And ps.IdTipoCompraDescuento = "DESC"
                                         Select p.CodigoProducto)

                ' Union drops repeated codes, so a product matched by product, category and
                ' segment rules still counts once.
                Dim itemPromoTotCodigos = itemPromo.Union(itemPromoCateg).Union(itemPromoSegmento).ToList.Where(Function(a) a = itemProd.CodigoProducto).Select(Function(a) a)
                If itemPromoTotCodigos.Count > 0 Then
                    itemProd.IdPromocion = lstPromocionesCumpl.IdPromocion
                    itemProd.IdTipoPromocion = lstPromocionesCumpl.IdTipoPromocion
                    itemProd.IdTipoPublico = lstPromocionesCumpl.IdTipoPublico
                    itemProd.PromocionTxt = lstPromocionesCumpl.Nombre & vbCrLf & "(" & lstPromocionesCumpl.Texto & ")"
                    ' A missing percentage or amount becomes 0.
                    itemProd.DescuentoPorcentaje = If(lstPromocionesCumpl.Porcentaje Is Nothing, 0, lstPromocionesCumpl.Porcentaje)
                    itemProd.DescuentoMontoUnitario = If(lstPromocionesCumpl.Monto Is Nothing, 0, lstPromocionesCumpl.Monto)
                    itemProd.NoEditable = True
                End If

                ' Products with type "REG" in this promotion are the ones that may be given free.
                Dim itemPromoOtrProd = (From p In _dbEntities.PromocionProducto
                                        Where p.IdPromocion = lstPromocionesCumpl.IdPromocion _
                                        And p.IdTipoCompraDescuento = "REG").Select(Function(p) p.CodigoProducto).ToList

                ' otrosCodigos holds entries joined by "-", each as code:quantity; "A1:2-B7:1"
                ' yields A1 and B7, and entries without ":" are skipped.
                Dim lstCodigosComprados = otrosCodigos.Split("-").ToList
                Dim lstCodigosCompradosSinCantidad As New List(Of String)
                For Each itemp In lstCodigosComprados
                    If itemp.Contains(":") Then
                        lstCodigosCompradosSinCantidad.Add(itemp.Split(":")(0))
                    End If
                Next
                ' The sold product is added last, so it can be the free product itself, but only
                ' when no other purchased code qualifies.
                lstCodigosCompradosSinCantidad.Add(itemProd.CodigoProducto)
                ' Only one free product is granted, the first qualifying code in list order.
                Dim codigoOtroProducto = lstCodigosCompradosSinCantidad.Where(Function(c) itemPromoOtrProd.Contains(c)).Select(Function(p) p).FirstOrDefault

                If codigoOtroProducto IsNot Nothing Then

                    Dim descOtrProduc As New DescuentoOtroProducto
                    descOtrProduc.CodigoProducto = codigoOtroProducto
                    descOtrProduc.IdPromocion = lstPromocionesCumpl.IdPromocion
                    descOtrProduc.IdTipoPromocion = lstPromocionesCumpl.IdTipoPromocion
                    descOtrProduc.IdTipoPublico = lstPromocionesCumpl.IdTipoPublico
                    descOtrProduc.AplicaProductoMenorPrecio = lstPromocionesCumpl.AplicaProductoMenorPrecio
                    descOtrProduc.PromocionTxt = lstPromocionesCumpl.Nombre & " (" & lstPromocionesCumpl.Texto & ")"
                    ' A 100 percent discount with no unit amount makes the other product free of
                    ' charge.
                    descOtrProduc.DescuentoPorcentaje = 100
                    descOtrProduc.DescuentoMontoUnitario = 0
                    itemProd.DescOtroProducto = descOtrProduc

                End If

            End If
            ' itemProd is changed in place and also returned.
            Return itemProd
        End Function

        ''' <summary>
        ''' Promociones para el público ("PUB") activas en el PoS de la sucursal, vigentes en la
        ''' fecha, el día y la hora de la venta; cumpleañeros y cupones tienen su propia función.
        ''' Se aplica la más reciente que alcance al producto.
        ''' </summary>
        Private Function getPromocion(itemProd As ProductoVentaModel, otrosCodigos As String, idSucursal As String, fecha As Date, horaCanje As Date) As ProductoVentaModel
            Dim lstPromociones = (From p In _dbEntities.Promocion
                                  Join suc In _dbEntities.PromocionSucursal On p.IdPromocion Equals suc.IdPromocion
                                  Where suc.IdSucursal = idSucursal AndAlso p.IdStatus = "A" AndAlso p.PoS = True _
                                     AndAlso p.IdTipoPublico = "PUB" AndAlso p.IdTipoPromocion <> "CUMPL" AndAlso p.IdTipoPromocion <> "CUPON" _
                                     AndAlso fecha >= p.FechaInicial AndAlso fecha <= p.FechaFinal
                                  Order By p.IdPromocion Descending
                                  Select p).ToList

            For Each promo In lstPromociones
                If promocionVigente(promo, fecha, horaCanje) AndAlso aplicarPromocion(itemProd, promo, otrosCodigos) Then
                    Exit For
                End If
            Next
            Return itemProd
        End Function

        ''' <summary>
        ''' El cupón elegido en caja (idCupon es su IdPromocion) se aplica si está activo en la
        ''' sucursal y en sus fechas; su día y hora no se revisan.
        ''' </summary>
        Private Function getPromocionCupon(itemProd As ProductoVentaModel, idCupon As Integer, otrosCodigos As String, idSucursal As String, fecha As Date) As ProductoVentaModel
            Dim promo = getPromocionSucursal(idCupon, idSucursal, fecha)
            If promo IsNot Nothing Then
                aplicarPromocion(itemProd, promo, otrosCodigos)
            End If
            Return itemProd
        End Function

        ''' <summary>
        ''' Vale empresarial (idVale es su IdPromocion). Un vale por monto cubre el precio público
        ''' hasta lo que le resta (valeRestante) y devuelve el saldo en ValeRestante; un vale por
        ''' porcentaje descuenta como cualquier promoción.
        ''' </summary>
        Private Function getPromocionVale(idVale As Integer, valeRestante As Double, itemProd As ProductoVentaModel, otrosCodigos As String, idSucursal As String, fecha As Date, horaCanje As Date) As ProductoVentaModel
            itemProd.ValeRestante = valeRestante
            Dim promo = getPromocionSucursal(idVale, idSucursal, fecha)
            If promo IsNot Nothing AndAlso promocionVigente(promo, fecha, horaCanje) AndAlso aplicarPromocion(itemProd, promo, otrosCodigos) Then
                itemProd.ValeEmpresarial = True
                If promo.Monto.HasValue AndAlso promo.Monto > 0 Then
                    itemProd.DescuentoPorcentaje = 0
                    itemProd.DescuentoMontoUnitario = Math.Max(0, Math.Min(itemProd.PrecioPublico, valeRestante))
                    itemProd.ValeRestante = valeRestante - itemProd.DescuentoMontoUnitario
                End If
            End If
            Return itemProd
        End Function

        Private Function getPromocionSucursal(idPromocion As Integer, idSucursal As String, fecha As Date) As Promocion
            Return (From p In _dbEntities.Promocion
                    Join suc In _dbEntities.PromocionSucursal On p.IdPromocion Equals suc.IdPromocion
                    Where p.IdPromocion = idPromocion AndAlso suc.IdSucursal = idSucursal AndAlso p.IdStatus = "A" _
                       AndAlso fecha >= p.FechaInicial AndAlso fecha <= p.FechaFinal
                    Select p).FirstOrDefault
        End Function

        ''' <summary>
        ''' Días de la semana de la promoción y, si las tiene, su hora inicial y final; las horas se
        ''' guardan sobre el 1/1/2000 (ConvertToHour), igual que horaCanje.
        ''' </summary>
        Private Function promocionVigente(promo As Promocion, fecha As Date, horaCanje As Date) As Boolean
            Dim dias = {promo.Domingo, promo.Lunes, promo.Martes, promo.Miercoles, promo.Jueves, promo.Viernes, promo.Sabado}
            Return dias(fecha.DayOfWeek) _
                AndAlso Not (promo.HoraInicial.HasValue AndAlso horaCanje < promo.HoraInicial.Value) _
                AndAlso Not (promo.HoraFinal.HasValue AndAlso horaCanje > promo.HoraFinal.Value)
        End Function

        ''' <summary>
        ''' Aplica promo al producto cuando éste es de descuento (DESC, o todos con "all") y, si la
        ''' promoción pide compra (COM, "all", o PORC2: el 2o producto del grupo), otro producto de
        ''' la venta la cumple; con PORC2 cada segundo producto lleva el descuento. Si el producto es
        ''' el de compra, el descuento va en DescOtroProducto al de descuento ya vendido, y un
        ''' producto de regalo (REG) de la venta va al 100%, como en getPromocionCumpleañeros.
        ''' </summary>
        Private Function aplicarPromocion(itemProd As ProductoVentaModel, promo As Promocion, otrosCodigos As String) As Boolean
            ' otrosCodigos: "A1:2-B7:1" (código:cantidad), como en getPromocionCumpleañeros
            Dim lstComprados = otrosCodigos.Split("-"c).Where(Function(c) c.Contains(":")).
                Select(Function(c) New With {.Codigo = c.Split(":"c)(0), .Cantidad = Val(c.Split(":"c)(1))}).ToList
            Dim idPromocion As Integer = promo.IdPromocion

            Dim tipoCompra As String = promo.IdTipoCatProdSegCompra
            Dim idTipoCompra As String = "COM"
            Dim requiereCompra As Boolean = tipoCompra = "all" OrElse
                _dbEntities.PromocionProducto.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = "COM") OrElse
                _dbEntities.PromocionCategoria.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = "COM") OrElse
                _dbEntities.PromocionSegmento.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = "COM")
            If promo.IdTipoPromocion = "PORC2" AndAlso Not requiereCompra Then
                tipoCompra = promo.IdTipoCatProdSegDescuento
                idTipoCompra = "DESC"
                requiereCompra = True
            End If

            Dim cantidadCompra = lstComprados.Where(Function(c) productoEnPromocion(idPromocion, tipoCompra, idTipoCompra, c.Codigo)).Sum(Function(c) c.Cantidad)
            Dim compraCumplida As Boolean = Not requiereCompra OrElse
                If(promo.IdTipoPromocion = "PORC2", cantidadCompra Mod 2 = 1, cantidadCompra > 0)
            Dim esCompra As Boolean = requiereCompra AndAlso productoEnPromocion(idPromocion, tipoCompra, idTipoCompra, itemProd.CodigoProducto)

            Dim aplicada As Boolean = compraCumplida AndAlso productoEnPromocion(idPromocion, promo.IdTipoCatProdSegDescuento, "DESC", itemProd.CodigoProducto)
            If aplicada Then
                itemProd.IdPromocion = promo.IdPromocion
                itemProd.IdTipoPromocion = promo.IdTipoPromocion
                itemProd.IdTipoPublico = promo.IdTipoPublico
                itemProd.AplicaProductoMenorPrecio = promo.AplicaProductoMenorPrecio
                itemProd.IdAlmacenTraspaso = promo.IdAlmacenTraspaso
                itemProd.PromocionTxt = promo.Nombre & vbCrLf & "(" & promo.Texto & ")"
                itemProd.DescuentoPorcentaje = If(promo.Porcentaje Is Nothing, 0, promo.Porcentaje)
                itemProd.DescuentoMontoUnitario = If(promo.Monto Is Nothing, 0, promo.Monto)
                itemProd.NoEditable = True
            End If

            Dim codigoOtroProducto As String = Nothing
            Dim porcentajeOtro As Double = If(promo.Porcentaje Is Nothing, 0, promo.Porcentaje)
            Dim montoOtro As Double = If(promo.Monto Is Nothing, 0, promo.Monto)
            ' (Con PORC2 de un solo grupo el par ya se resolvió arriba.)
            If Not aplicada AndAlso esCompra AndAlso idTipoCompra = "COM" Then
                codigoOtroProducto = lstComprados.Select(Function(c) c.Codigo).
                    FirstOrDefault(Function(c) productoEnPromocion(idPromocion, promo.IdTipoCatProdSegDescuento, "DESC", c))
            End If
            If codigoOtroProducto Is Nothing AndAlso (compraCumplida OrElse esCompra) Then
                Dim lstRegalos = (From p In _dbEntities.PromocionProducto
                                  Where p.IdPromocion = idPromocion AndAlso p.IdTipoCompraDescuento = "REG"
                                  Select p.CodigoProducto).ToList
                codigoOtroProducto = lstComprados.Select(Function(c) c.Codigo).Concat({itemProd.CodigoProducto}).
                    FirstOrDefault(Function(c) lstRegalos.Contains(c))
                porcentajeOtro = 100
                montoOtro = 0
            End If

            If codigoOtroProducto IsNot Nothing Then
                itemProd.DescOtroProducto = New DescuentoOtroProducto With {
                    .CodigoProducto = codigoOtroProducto,
                    .IdPromocion = promo.IdPromocion,
                    .IdTipoPromocion = promo.IdTipoPromocion,
                    .IdTipoPublico = promo.IdTipoPublico,
                    .AplicaProductoMenorPrecio = promo.AplicaProductoMenorPrecio,
                    .IdAlmacenTraspaso = promo.IdAlmacenTraspaso,
                    .PromocionTxt = promo.Nombre & " (" & promo.Texto & ")",
                    .DescuentoPorcentaje = porcentajeOtro,
                    .DescuentoMontoUnitario = montoOtro
                }
            End If

            Return aplicada OrElse codigoOtroProducto IsNot Nothing
        End Function

        ''' <summary>
        ''' True si el producto está en los productos, categorías o segmentos de la promoción del
        ''' tipo dado (COM o DESC); tipoCatProdSeg (PROD, CAT, SEG) limita a una de las tres listas,
        ''' y "all" abarca todos los productos.
        ''' </summary>
        Private Function productoEnPromocion(idPromocion As Integer, tipoCatProdSeg As String, idTipoCompraDescuento As String, codigo As String) As Boolean
            If tipoCatProdSeg = "all" Then Return True
            Dim prod = (From p In _dbEntities.Producto Where p.CodigoProducto = codigo Select p).FirstOrDefault
            If prod Is Nothing Then Return False
            Dim idProducto As Integer = prod.IdProducto
            Dim idCategoria As String = prod.IdCategoria
            Dim idTipoSegmento As String = prod.IdTipoSegmento
            Dim todas As Boolean = String.IsNullOrEmpty(tipoCatProdSeg)

            Return ((todas OrElse tipoCatProdSeg = "PROD") AndAlso _dbEntities.PromocionProducto.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = idTipoCompraDescuento AndAlso a.IdProducto = idProducto)) OrElse
                ((todas OrElse tipoCatProdSeg = "CAT") AndAlso _dbEntities.PromocionCategoria.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = idTipoCompraDescuento AndAlso a.IdCategoria = idCategoria)) OrElse
                ((todas OrElse tipoCatProdSeg = "SEG") AndAlso _dbEntities.PromocionSegmento.Any(Function(a) a.IdPromocion = idPromocion AndAlso a.IdTipoCompraDescuento = idTipoCompraDescuento AndAlso a.IdTipoSegmento = idTipoSegmento))
        End Function

    End Class
End Namespace
