Namespace Models

    ''' <summary>
    ''' Plain record with auto-properties only, no logic or validation. Nothing here derives the
    ''' discount, tax or subtotal amounts from price and quantity, so whoever fills them must keep
    ''' them consistent.
    ''' </summary>
    Public Class ProductoSaveModel
        ''' <summary>
        ''' IdProducto is an Integer, while IdCategoria, IdTipoSegmento, IdStatus and the other
        ''' identifiers below are Strings. An unset String reads as Nothing, not as an empty string.
        ''' </summary>
        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property Barcode As String
        Public Property Imagen As String

        ''' <summary>
        ''' The Id, Txt and Orden members of each group are set independently, and nothing ties the
        ''' text or sort order to the identifier. Whoever changes one must update the others.
        ''' </summary>
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property OrdenCategoria As Integer

        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property OrdenTipoSegmento As Integer

        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property NumeroPartida As Integer

        ''' <summary>
        ''' An unset integer quantity reads as 0, which cannot be told apart from an explicit zero.
        ''' </summary>
        Public Property Cantidad As Integer

        '---------------------------------------------
        '2020-05-07
        Public Property IdListaPrecio As Integer
        Public Property ListaPrecioTxt As String
        ''' <summary>
        ''' Prices, percentages and amounts are Double, so decimal values such as 0.1 are held only
        ''' approximately. Comparisons of these fields should allow for rounding.
        ''' </summary>
        Public Property PrecioUnitario As Double
        Public Property IdPromocion As Integer
        Public Property PromocionTxt As String
        Public Property IdTipoPromocion As String
        Public Property IdTipoPublico As String

        Public Property DescuentoPorcentaje As Double
        Public Property DescuentoMontoUnitario As Double
        Public Property DescuentoMontoTotal As Double
        Public Property IEPSPorcentaje As Double
        Public Property IEPSMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property PrecioSubtotal As Double


        '---------------------------------------------
        '2019-07-30
        Public Property Recibido As Boolean
        ''' <summary>
        ''' CantidadRecibida is independent of the Recibido flag. Setting Recibido to False does not
        ''' reset the received count, and a nonzero count does not set the flag.
        ''' </summary>
        Public Property CantidadRecibida As Integer

        '---------------------------------------------
        '2019-09-16
        Public Property Fecha As String
        ''' <summary>
        ''' Dates here are plain strings with no parsing or formatting in this class. Fecha and
        ''' FechaTxt can disagree, and their format is whatever the code that fills them uses.
        ''' </summary>
        Public Property FechaTxt As String
        '---------------------------------------------
        Public Property IdPedidoProducto As Integer
        Public Property IdPedido As Integer
        Public Property Nombre As String

        '2021-08-06
        Public Property IdLote As String
        Public Property FechaElaboracion As String
        Public Property FechaElaboracionTxt As String
        ''' <summary>
        ''' An unset Boolean reads as False, so an absent FechaElaboracionAnterior cannot be told
        ''' apart from an explicit False.
        ''' </summary>
        Public Property FechaElaboracionAnterior As Boolean
        Public Property FechaCaducidad As String
        Public Property FechaCaducidadTxt As String

        '2021-08-06
        Public Property IdSucursal As String
        Public Property SucursalTxt As String

        '2021-08-25
        Public Property IdAlmacen As String
        Public Property IdStatus2 As String
        Public Property IdDefecto As String
        Public Property DefectoTxt As String
        Public Property FechaRegistroTag As String
        Public Property FechaRegistroTagTxt As String
        Public Property FechaRegistroAnterior As Boolean
        Public Property HoraRegistroTagTxt As String
        ''' <summary>
        ''' Despite its Txt-style name, HoraRegistroTagTxt2 is an Integer and reads as 0 when unset.
        ''' </summary>
        Public Property HoraRegistroTagTxt2 As Integer

        '2021-09-02
        Public Property CantidadPedido As Integer
        ''' <summary>
        ''' These counts are separate Integers with no checks here. Nothing keeps them non-negative
        ''' or within CantidadMax; that is left to callers.
        ''' </summary>
        Public Property CantidadPedidoSugerido As Integer
        Public Property CantidadArmado As Integer
        Public Property CantidadTraspaso As Integer
        Public Property CantidadExistencias As Integer
        '2021-09-07
        Public Property CantidadMax As Integer
        Public Property CantidadInventario As Integer

        '2019-09-19
        Public Property Armado As Boolean
        Public Property Enviado As Boolean

        '2019-09-21
        Public Property FechaCreacion As String
        Public Property UsuarioCreacion As String

        Public Property Collapsed As Boolean

        '2021-04-14
        Public Property AllTags As List(Of TagModel)

        '2021-04-28
        Public Property SAPGoodsReceipt As Boolean
        ''' <summary>
        ''' Each document-number string sits beside its Boolean flag with no rule linking them. A
        ''' True flag with a Nothing number, or the reverse, is not rejected here.
        ''' </summary>
        Public Property SAPGoodsReceiptDocNum As String

        '2022-08-09
        Public Property SAPGoodsReceiptDefecto As Boolean
        Public Property SAPGoodsReceiptDocNumDefecto As String

        '2021-05-06
        Public Property SAPStockTransfer As Boolean
        Public Property SAPStockTransferDocNum As String

        '2022-08-09
        Public Property SAPStockTransferDefecto As Boolean
        Public Property SAPStockTransferDocNumDefecto As String


        '2021-08-23
        Public Property Caducidad As Boolean
        Public Property CaducidadTxt As String
        ''' <summary>
        ''' DiasCaducidad is kept apart from the Caducidad flag and reads as 0 when unset, whatever
        ''' the flag holds.
        ''' </summary>
        Public Property DiasCaducidad As Integer
        '2022-06-23
        Public Property Refrigeracion As Boolean
        Public Property RefrigeracionTxt As String
        '2022-07-18
        Public Property NombreEtiqueta As String
        'CB_0007
        Public Property UtilizaTagRFID As Boolean
        ''' <summary>
        ''' ProductosPorTagRFID reads as 0 when unset, so any caller that divides by it must check
        ''' for zero first.
        ''' </summary>
        Public Property ProductosPorTagRFID As Integer
        '2022-12-06
        Public Property FechaVerificacion As String
        Public Property UsuarioVerificacion As String
        Public Property FechaVerificacionTxt As String
        ''' <summary>
        ''' FechaInactivoTxt has no raw date counterpart in this class, unlike FechaVerificacion and
        ''' FechaVerificacionTxt.
        ''' </summary>
        Public Property FechaInactivoTxt As String

        '2023-07-03
        Public Property NuevaEstiba As Boolean
        '2023-07-10
        Public Property IdTipoCompraDescuento As String
        ''' <summary>
        ''' These code and unit strings are carried as given. Nothing here checks them against a
        ''' catalogue or keeps UnidadTxt in step with IdClaveUnidad.
        ''' </summary>
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property UnidadTxt As String

    End Class

End Namespace
