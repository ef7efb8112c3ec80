' An order of AllPedidosSyncModel2; no code of the WinApp reads its members.
Namespace Models
    Public Class PedidoSyncModel2
    End Class
End Namespace
