''' <summary>
''' Clase para los pago de la venta
''' </summary>
Public Class VentaPago

    Public Sub New()
    End Sub

    Property IdVentaPago As Integer 'PK
    Property IdVenta As Integer 'PK
    Property IdTipoPago As String
    Property Monto As Double
    Property Terminacion As String
    Property Aprobacion As String
    ''' <summary>
    ''' Nullable, unlike Monto, so readers must handle Nothing in these cash fields.
    ''' </summary>
    Property EfectivoRecibido As Nullable(Of Double)
    Property Cambio As Nullable(Of Double)

    Property Sync As Boolean?
    Property FechaSync As DateTime?
    Property IdSync As Integer?

    'Llaves
    Public Overridable Property TipoPago As TipoPago
    Public Overridable Property Venta() As Venta

End Class
