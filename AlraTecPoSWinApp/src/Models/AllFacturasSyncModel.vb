' Holds two lists of sync records, facturas and ventas, together in one object, both starting
' empty.
Namespace Models

Public Class AllFacturasSyncModel

    ''' <summary>
    ''' Both lists are created here, so callers can add items right after construction.
    ''' </summary>
    Public Sub New()
        AllFacturas = New List(Of FacturaSyncModel)
        AllVentas = New List(Of FacturaVentaSyncModel)
    End Sub
    Public Property AllFacturas As List(Of FacturaSyncModel)
    Public Property AllVentas As List(Of FacturaVentaSyncModel)

End Class

End Namespace
