' Groups lists of sync records into single containers. The first class holds orders, order
' products, order types, files, tags, route configurations, trucks and drivers. The second holds
' only orders, order products and tags, in their second-version shapes.
Imports AlraTec.PoS.LogicaDB
Imports SKIA.FuncionesComunes.v14
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports AlraTec.PoS.DAL
Imports AlraTec.PoS.Servicio.WCFServicioEFactura
Imports System.Web.Http
Imports AlraTec.PoS.GSuite
Namespace Models
    Public Class AllPedidosSyncModel
        Public Property AllPedidos As List(Of PedidoSyncModel)
        Public Property AllPedidosProducto As List(Of PedidoProductoSyncModel)
        Public Property AllTipoPedido As List(Of TipoPedidoSyncModel)
        Public Property AllArchivos As List(Of ArchivoSyncModel)
        Public Property AllTags As List(Of TagSyncModel)
        Public Property AllRutaConfiguracion As List(Of RutaConfiguracionSyncModel)
        Public Property AllCamiones As List(Of CamionSyncModel)
        Public Property AllChoferes As List(Of ChoferSyncModel)
    End Class

    Public Class AllPedidosSyncModel2
        Public Property AllPedidos As List(Of PedidoSyncModel2)
        ''' <summary>
        ''' This is the only list created up front, so it starts empty rather than Nothing. Its
        ''' plural name differs from AllPedidosProducto in the first class.
        ''' </summary>
        Public Property AllPedidosProductos As New List(Of PedidoProductoSyncModel2)
        Public Property AllTags As List(Of TagSyncModel2)
    End Class

End Namespace
