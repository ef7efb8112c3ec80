''' <summary>
''' Clase para el modelo "VentaProducto" (Detalle de producto vendidos)
''' </summary>
Public Class VentaProducto

    ''' <summary>
    ''' Leaves every property at its default: numeric fields 0, Kit and the other nullable fields
    ''' Nothing, strings and references Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Each reference below has a matching key field further down, such as Producto with IdProducto
    ''' and Venta with IdVenta; this class does not keep the pair in step, so setting one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Overridable Property Almacen() As Almacen
    Public Overridable Property ListaPrecio() As ListaPrecio
    Public Overridable Property Producto() As Producto
    Public Overridable Property Promocion() As Promocion
    Public Overridable Property SATProductoServicio() As SATProductoServicio
    Public Overridable Property SATUnidad() As SATUnidad
    Public Overridable Property Venta() As Venta

    Property IdVentaProducto As Integer
    Property IdVenta As Integer
    Property NumeroPartida As Integer
    Property IdProducto As Integer
    Property CodigoProducto As String
    Property Kit As Boolean?
    Property Cantidad As Double
    Property IdListaPrecio As Integer
    Property PrecioLista As Double
    Property PrecioPublico As Double
    ''' <summary>
    ''' Nullable, unlike IdListaPrecio, so a line can carry no promotion key at all.
    ''' </summary>
    Property IdPromocion As Integer?
    Property DescuentoMontoUnitario As Double
    Property DescuentoMontoTotal As Double
    Property DescuentoPorcentaje As Double
    Property IEPSMonto As Double
    Property IEPSPorcentaje As Double
    Property IVAMonto As Double
    Property IVAPorcentaje As Double
    Property SubtotalAntesDeImpuestos As Double
    Property Subtotal As Double
    Property IdClaveProdServicio As String
    Property IdClaveUnidad As String

    ''' <summary>
    ''' The same three sync fields appear on VentaPago, typed the same way.
    ''' </summary>
    Property Sync As Boolean?
    Property FechaSync As DateTime?
    Property IdSync As Integer?

    Property CodigoPromocion As String

    Property IdAlmacenTraspaso As String
    Property SAPStockTransferDocEntry As String 'Oculto en v. web 
    Property SAPStockTransferDocNum As String   'Oculto en v. web 
    Property SAPStockTransferMsg As String
    Property SAPStockTransferCancelDocEntry As String
    Property SAPStockTransferCancelDocNum As String
    Property SAPStockTransferCancelMsg As String

    'Montos con precio de lista (creado en la versión 1.2)
    Property IEPSMontoPrecioLista As Double?
    ''' <summary>
    ''' These amounts are Double? rather than Double, so in VB arithmetic with any of them yields
    ''' Nothing when one operand is Nothing; read them with HasValue or GetValueOrDefault.
    ''' </summary>
    Property IVAMontoPrecioLista As Double?
    Property SubtotalAntesDeImpuestosPrecioLista As Double?
    Property SubtotalPrecioLista As Double?

    'Usuario web y puntos (Creado en la versión Web 1.2)
    Property IdUsuarioWeb As Integer?
    Property FolioUsuarioWeb As String
    Property PuntosAcumulados As Integer?
    Property PuntosCanjeados As Integer?

    'Comisiones
    Property ComisionPT As Double?
    Property ComisionCV As Double?

    'Importes con y sin comisiones (Creado en la versión web 1.2)
    Property SubTotalConComisiones As Double?
    ''' <summary>
    ''' Like the figures above, each of these is Double?, so a total built from them stays Nothing
    ''' unless every term has a value.
    ''' </summary>
    Property IVAImporteConComisiones As Double?
    Property IEPSImporteConComisiones As Double?
    Property TotalConComisiones As Double?
    Property SubTotalSinComisiones As Double?
    Property DescuentoSinComisiones As Double?
    Property IVAImporteSinComisiones As Double?
    Property IEPSImporteSinComisiones As Double?
    Property TotalImpuestosTrasladadosSinComisiones As Double?
    Property TotalSinComisiones As Double?

End Class
