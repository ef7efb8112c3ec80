' Pairs two lists, each created empty so neither starts as Nothing.
Namespace Models
    Public Class AllFacturasSyncModel
        Public Property AllFacturas As New List(Of FacturaSyncModel)
        Public Property AllVentas As New List(Of FacturaVentaSyncModel)
    End Class

End Namespace
