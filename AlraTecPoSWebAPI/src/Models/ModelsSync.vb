' Two plain property classes hold one sale's payment rows and product rows, with IdVenta shared by
' both and no behaviour of their own.
Imports System.ComponentModel.DataAnnotations

Namespace Models

    ''' <summary>
    ''' One payment entry of a sale, matched to its sale through IdVenta.
    ''' </summary>
    Public Class VentaPagoSyncModel

        Public Property IdVentaPago As Integer
        Public Property IdVenta As Integer
        ''' <summary>
        ''' Unlike the integer identifiers beside it, the payment type identifier is held as a
        ''' String.
        ''' </summary>
        Public Property IdTipoPago As String
        Public Property Monto As Double
        Public Property Terminacion As String
        Public Property Aprobacion As String
        ''' <summary>
        ''' These two amounts can be Nothing, so readers must check HasValue before using them.
        ''' </summary>
        Public Property EfectivoRecibido As Nullable(Of Double)
        Public Property Cambio As Nullable(Of Double)
        ''' <summary>
        ''' The sync flag, the sync date kept as plain text rather than a DateTime, and the sync
        ''' identifier may all be absent.
        ''' </summary>
        Public Property Sync As Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As Nullable(Of Integer)
    End Class

    ''' <summary>
    ''' One product line of a sale, linked to its payments through the same IdVenta value.
    ''' </summary>
    Public Class VentaProductoSyncModel
        Public Property IdVentaProducto As Integer
        Public Property IdVenta As Integer
        Public Property NumeroPartida As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property Kit As Nullable(Of Boolean)
        Public Property Cantidad As Double
        Public Property IdListaPrecio As Integer
        Public Property PrecioLista As Double
        Public Property PrecioPublico As Double
        Public Property IdPromocion As Nullable(Of Integer)
        Public Property CodigoPromocion As String
        Public Property DescuentoMontoUnitario As Double
        Public Property DescuentoMontoTotal As Double
        Public Property DescuentoPorcentaje As Double
        Public Property IEPSMonto As Double
        Public Property IEPSPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Subtotal As Double
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property IdAlmacenTraspaso As String
        Public Property Sync As Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As Nullable(Of Integer)
        ''' <summary>
        ''' The list-price figures are nullable, while the matching amounts above always hold a
        ''' Double.
        ''' </summary>
        Public Property SubtotalAntesDeImpuestosPrecioLista As Nullable(Of Double)
        Public Property IEPSMontoPrecioLista As Nullable(Of Double)
        Public Property IVAMontoPrecioLista As Nullable(Of Double)
        Public Property SubtotalPrecioLista As Nullable(Of Double)
        ''' <summary>
        ''' Point totals may be Nothing rather than zero.
        ''' </summary>
        Public Property PuntosAcumulados As Nullable(Of Integer)
        Public Property PuntosCanjeados As Nullable(Of Integer)
        Public Property IdUsuarioWeb As Nullable(Of Integer)
        Public Property FolioUsuarioWeb As String
    End Class
End Namespace
