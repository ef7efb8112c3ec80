' Holds PedidoSyncModel2 and TagSyncModel2 lists together in one object.
Namespace Models

Public Class AllPedidosSyncModel2

    ''' <summary>
    ''' Both lists start empty, not Nothing, on each new instance.
    ''' </summary>
    Public Property AllPedidos As New List(Of PedidoSyncModel2)
    Public Property AllTags As New List(Of TagSyncModel2)

End Class

End Namespace
