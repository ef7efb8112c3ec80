' Declares one wide product record that gathers catalogue, pricing, promotion, tax, order, lot,
' tag, document and stock-level data in a single object with no logic. Several values appear
' twice, as a DateTime and as a Txt string. The class does not keep each pair in step: setting
' Fecha leaves FechaTxt unchanged, so whoever fills the object must set both. Nullable fields may
' be left Nothing, while non-nullable ones fall back to their type default, which matters when
' telling "unset" from a real zero or False.
Namespace Models
    Public Class ProductoModel

        Public Property IdProducto As Integer
        Public Property ProductoTxt As String
        Public Property CodigoProducto As String
        Public Property Barcode As String
        Public Property Imagen As String
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property IdStatus As String
        Public Property StatusTxt As String

        Public Property NumeroPartida As Integer
        Public Property Cantidad As Integer

        Public Property IdListaPrecio As Integer
        Public Property ListaPrecioTxt As String
        Public Property PrecioUnitario As Double

        ''' <summary>
        ''' IdPromocion is a plain Integer here, so an unset promotion reads as 0, unlike the
        ''' nullable id in ProductoVentaModel.
        ''' </summary>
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

        Public Property Recibido As Boolean
        Public Property CantidadRecibida As Integer
        ''' <summary>
        ''' Fecha, FechaElaboracion and FechaRegistroTag are non-nullable, so an unset value is
        ''' DateTime.MinValue rather than Nothing. FechaCaducidad, FechaCreacion and
        ''' FechaVerificacion are nullable and can be Nothing.
        ''' </summary>
        Public Property Fecha As DateTime
        Public Property FechaTxt As String

        Public Property IdPedidoProducto As Integer
        Public Property IdPedido As Integer

        Public Property Nombre As String
        Public Property IdLote As String

        Public Property FechaElaboracion As DateTime
        Public Property FechaElaboracionTxt As String
        Public Property FechaElaboracionAnterior As Boolean

        Public Property FechaCaducidad As DateTime?
        Public Property FechaCaducidadTxt As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdAlmacen As String
        Public Property IdStatus2 As String
        Public Property IdDefecto As String
        Public Property DefectoTxt As String
        Public Property FechaRegistroTag As DateTime
        Public Property FechaRegistroTagTxt As String
        Public Property FechaRegistroAnterior As Boolean
        Public Property HoraRegistroTagTxt As String
        ''' <summary>
        ''' HoraRegistroTagTxt2 is an Integer, so it holds a number, not text, despite the Txt in
        ''' its name.
        ''' </summary>
        Public Property HoraRegistroTagTxt2 As Integer

        Public Property CantidadPedido As Integer
        Public Property CantidadArmado As Integer
        Public Property CantidadTraspaso As Integer

        Public Property CantidadExistencias As Integer
        Public Property CantidadInventario As Integer

        ''' <summary>
        ''' The maximum, middle and minimum quantities are not checked against each other, so
        ''' nothing stops CantidadMin from exceeding CantidadMax.
        ''' </summary>
        Public Property CantidadMax As Integer
        Public Property CantidadMed As Integer
        Public Property CantidadMin As Integer

        Public Property Armado As Boolean
        Public Property Enviado As Boolean

        Public Property FechaCreacion As DateTime?
        Public Property UsuarioCreacion As String

        Public Property Collapsed As Boolean

        ''' <summary>
        ''' AllTags has no initializer and stays Nothing until assigned, so a For Each over it on a
        ''' fresh object throws NullReferenceException.
        ''' </summary>
        Public Property AllTags As List(Of TagModel)

        ''' <summary>
        ''' Each Boolean flag in this block is paired with a String document number. The class does
        ''' not require the number to be set when the flag is True.
        ''' </summary>
        Public Property SAPGoodsReceipt As Boolean
        Public Property SAPGoodsReceiptDocNum As String
        Public Property SAPGoodsReceiptDefecto As Boolean
        Public Property SAPGoodsReceiptDocNumDefecto As String
        Public Property SAPStockTransfer As Boolean
        Public Property SAPStockTransferDocNum As String
        Public Property SAPStockTransferDefecto As Boolean
        Public Property SAPStockTransferDocNumDefecto As String

        ''' <summary>
        ''' Caducidad and Refrigeracion are Boolean?, giving three states (True, False, Nothing), so
        ''' "unknown" differs from False. DiasCaducidad is nullable for the same reason.
        ''' </summary>
        Public Property Caducidad As Boolean?
        Public Property CaducidadTxt As String
        Public Property DiasCaducidad As Integer?

        Public Property Refrigeracion As Boolean?
        Public Property RefrigeracionTxt As String
        Public Property NombreEtiqueta As String

        Public Property UtilizaTagRFID As Boolean
        ''' <summary>
        ''' ProductosPorTagRFID defaults to 0 and is not tied to UtilizaTagRFID by the class.
        ''' </summary>
        Public Property ProductosPorTagRFID As Integer
        Public Property FechaVerificacion As DateTime?
        Public Property UsuarioVerificacion As String
        Public Property FechaVerificacionTxt As String

        Public Property FechaInactivoTxt As String

        Public Property NuevaEstiba As Boolean

        Public Property IdTipoCompraDescuento As String

        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property UnidadTxt As String

    End Class
End Namespace
