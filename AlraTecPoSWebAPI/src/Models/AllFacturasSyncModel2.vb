' Same pairing, but its first list holds FacturaSyncModel2 items; both start empty.
Namespace Models
    Public Class AllFacturasSyncModel2
        Public Property AllFacturas As New List(Of FacturaSyncModel2)
        Public Property AllVentas As New List(Of FacturaVentaSyncModel)
    End Class

End Namespace
