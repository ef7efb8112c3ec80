Namespace Models

    ''' <summary>
    ''' A payment row saved with a sale (VentaController.savePagos).
    ''' </summary>
    Public Class VentaPagoModel
        Public Property IdVentaPago As Integer
        Public Property IdTipoPago As String
        Public Property Monto As Double
    End Class

End Namespace
