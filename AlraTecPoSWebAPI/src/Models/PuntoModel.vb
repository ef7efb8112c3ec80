Namespace Models

    ''' <summary>
    ''' A loyalty-points row saved with a sale (VentaController.savePuntos).
    ''' </summary>
    Public Class PuntoModel
        Public Property Folio As String
        Public Property PuntosAcumulados As Integer?
        Public Property PuntosCanjeados As Integer?
    End Class

End Namespace
