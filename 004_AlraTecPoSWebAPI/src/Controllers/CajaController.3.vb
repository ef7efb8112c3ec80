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

    End Class
End Namespace
