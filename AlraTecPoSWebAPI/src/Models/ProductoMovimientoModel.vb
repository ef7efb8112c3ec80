Namespace Models

    ''' <summary>
    ''' One line of a product's stock movements in a branch (existencias/getAllMovimientos):
    ''' the opening stock, counts, entries, exits and cancellations, with the running stock.
    ''' </summary>
    Public Class ProductoMovimientoModel
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property IdTipoMovimiento As String
        Public Property IdTipoProceso As String
        Public Property MovimientoTxt As String
        Public Property CantidadEntrada As Integer
        Public Property CantidadSalida As Integer
        Public Property CantidadExistencias As Integer
        Public Property SAPTxt As String
        Public Property SAPOk As String
    End Class

End Namespace
