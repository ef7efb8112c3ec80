' Payment data shapes. PagoModel holds cash figures with a list of cards, and PagoVentaModel
' describes a single payment row tied to IdVenta.
Namespace Models
Public Class PagoModel
    Public Property Id As Integer
    Public Property IdPago As Integer
    Public Property Efectivo As Double
    Public Property EfectivoRecibido As Double
    Public Property Cambio As Double
    Public Property AllTarjetas As List(Of TarjetaModel)
    Public Property Ok As Boolean
End Class

Public Class PagoVentaModel
    Public Property IdVentaPago As Integer
    Public Property IdVenta As Integer
    Public Property IdTipoPago As String
    Public Property TipoPagoTxt As String
    ''' <summary>
    ''' Monto, EfectivoRecibido and Cambio are nullable, so an unset amount stays Nothing instead of
    ''' reading as zero.
    ''' </summary>
    Public Property Monto As Double?
    Public Property MostrarTerminacionTicket As Boolean
    Public Property Terminacion As String
    Public Property Aprobacion As String
    Public Property EfectivoRecibido As Double?
    Public Property Cambio As Double?
End Class
End Namespace
