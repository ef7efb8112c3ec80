' The invoices and invoice-sale links AllFacturasSyncModel holds; no code of the WinApp reads their members.
Namespace Models
    Public Class FacturaSyncModel
    End Class

    Public Class FacturaVentaSyncModel
    End Class
End Namespace
