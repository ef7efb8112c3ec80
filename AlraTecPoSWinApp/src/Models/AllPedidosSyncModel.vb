' What the Web API's sync/getAllPedidos/v1 route sends, with the members the WinApp reads (same JSON names).
Namespace Models
    ''' <summary>
    ''' Orders, their product lines and the records they refer to, joined only through shared Id
    ''' members: PedidoProductoSyncModel.IdPedido points to PedidoSyncModel.IdPedido, and
    ''' TagSyncModel.IdPedido and IdPedidoProducto point to both. AllArchivos uses ArchivoSyncModel,
    ''' the same type that AllPromocionSyncModel uses.
    ''' </summary>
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

    ''' <summary>
    ''' IdArchivo, IdChofer and Orden are nullable, so an order can lack them. IdRutaConfiguracion
    ''' and IdCamion are Strings and are Nothing when unset. The stage flags EnArmado, Armado, the
    ''' two EnTraspaso_Ant_* members and Enviado are plain Booleans, so an unset flag reads as
    ''' False.
    ''' </summary>
    Public Class PedidoSyncModel
        Public Property IdPedido As Integer
        Public Property Folio As String
        Public Property IdTipoPedido As String
        ''' <summary>
        ''' Fecha is a non-nullable Date and falls back to Date.MinValue, while FechaCreacion,
        ''' FechaEnvio and FechaEdicion are nullable.
        ''' </summary>
        Public Property Fecha As Date
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property IdArchivo As Integer?
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        ''' <summary>
        ''' The underscores are part of these names; renaming either member stops it matching the
        ''' JSON name the route sends.
        ''' </summary>
        Public Property EnTraspaso_Ant_Tunel As Boolean
        Public Property EnTraspaso_Ant_Aduana As Boolean
        Public Property Enviado As Boolean
        Public Property IdRutaConfiguracion As String
        Public Property IdCamion As String
        Public Property IdChofer As Integer?
        Public Property Orden As Integer?
        Public Property FechaCreacion As Date?
        Public Property UsuarioCreacion As String
        Public Property FechaEnvio As Date?
        Public Property UsuarioEnvio As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' A product line of an order. IdPedido and IdSucursal repeat values from its header. Cantidad,
    ''' CantidadArmado and CantidadTraspaso are separate Integer counts, each with its own plain
    ''' Boolean flags, so fractional quantities cannot be carried.
    ''' </summary>
    Public Class PedidoProductoSyncModel
        Public Property IdPedidoProducto As Integer
        Public Property IdPedido As Integer
        Public Property Fecha As Date
        Public Property IdSucursal As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property Cantidad As Integer
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        Public Property CantidadArmado As Integer
        Public Property EnTraspaso As Boolean
        Public Property Enviado As Boolean
        Public Property CantidadTraspaso As Integer
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property Orden As Integer?
        ''' <summary>
        ''' Orden arrives both as a nullable Integer and as the text OrdenTxt. Nothing here keeps
        ''' the two in step, so the reader has to choose which one to use.
        ''' </summary>
        Public Property OrdenTxt As String
    End Class

    ''' <summary>
    ''' A narrower order-type row than CatalogoSyncModel, with Orden nullable here.
    ''' </summary>
    Public Class TipoPedidoSyncModel
        Public Property IdTipoPedido As String
        Public Property Nombre As String
        Public Property Orden As Integer?
    End Class

    Public Class TagSyncModel
        Public Property IdTag As Integer
        ''' <summary>
        ''' Fecha and Hora are separate DateTime members, so code that needs one moment has to
        ''' combine the date part of one with the time part of the other.
        ''' </summary>
        Public Property Fecha As DateTime
        Public Property Hora As DateTime
        Public Property IdTipoProceso As String
        Public Property IdStatus As String
        Public Property IdStatus2 As String
        Public Property IdPedido As Integer?
        Public Property IdPedidoProducto As Integer?
        Public Property Tag As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property IdLote As String
        Public Property Cantidad As Integer
        Public Property FechaElaboracion As DateTime?
        Public Property FechaCaducidad As DateTime?
        ''' <summary>
        ''' Each SAP* Boolean has a matching *DocNum String with the same stem. They are independent
        ''' members, and a plain Boolean reads as False whenever the sender leaves it out.
        ''' </summary>
        Public Property SAPGoodsReceipt As Boolean
        Public Property SAPGoodsReceiptDocNum As String
        Public Property SAPGoodsReceiptDefecto As Boolean
        Public Property SAPGoodsReceiptDocNumDefecto As String
        Public Property SAPStockTransfer As Boolean
        Public Property SAPStockTransferDocNum As String
        Public Property SAPStockTransferDefecto As Boolean
        Public Property SAPStockTransferDocNumDefecto As String
        Public Property SAPStockTransferDocNumCancelacion As String
        Public Property SAPStockTransferDocNumCancelado As String
        Public Property SAPStockTransferDocNumTodosCancelados As String
        Public Property SAPStockTransferDevolucion As Boolean
        Public Property SAPStockTransferDocNumDevolucion As String
        Public Property SAPStockTransferMovimiento As Boolean
        Public Property SAPStockTransferDocNumMovimiento As String
        Public Property SAPGoodsIssue As Boolean
        Public Property SAPGoodsIssueDocNum As String
        ''' <summary>
        ''' FechaCreacion, Fecha and Hora are the only non-nullable timestamps here. Every other
        ''' Fecha* member is nullable and sits next to its Usuario* String.
        ''' </summary>
        Public Property FechaCreacion As DateTime
        Public Property UsuarioCreacion As String
        Public Property FechaProductoTerminado As DateTime?
        Public Property UsuarioProductoTerminado As String
        Public Property FechaTraspaso As DateTime?
        Public Property UsuarioTraspaso As String
        Public Property FechaDefecto As DateTime?
        Public Property UsuarioDefecto As String
        Public Property Caducidad As Boolean?
        Public Property DiasCaducidad As Integer?
        Public Property Refrigeracion As Boolean?
        Public Property FechaVerificacion As DateTime?
        Public Property UsuarioVerificacion As String
        Public Property FechaInactivo As DateTime?
        Public Property UsuarioInactivo As String
        Public Property FechaSurtido As DateTime?
        Public Property UsuarioSurtido As String
        Public Property IdTipoDevolucion As String
        Public Property FechaDevolucion As DateTime?
        Public Property UsuarioDevolucion As String
        ''' <summary>
        ''' IdTagDevolucion and IdTagMovimiento are nullable Integers of the same type as IdTag, so
        ''' each can hold another tag's key or nothing.
        ''' </summary>
        Public Property IdTagDevolucion As Integer?
        Public Property IdTagMovimiento As Integer?
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        Public Property FechaSalida As DateTime?
        Public Property UsuarioSalida As String
        Public Property IdTipoSalida As String
        Public Property RegistradoEnTraspaso As Boolean?
        Public Property IdPedidoTemporal As Integer?
        Public Property RecepcionEnSucursal As Boolean?
        Public Property CantidadRecibidaEnSucursal As Integer?
        Public Property FechaRecepcion As DateTime?
        Public Property UsuarioRecepcion As String
        Public Property FechaEdicion As DateTime?
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' Route configuration rows, referenced by PedidoSyncModel.IdRutaConfiguracion through a String
    ''' key. Only FechaCreacion is a non-nullable date.
    ''' </summary>
    Public Class RutaConfiguracionSyncModel
        Public Property IdRutaConfiguracion As String
        Public Property Nombre As String
        Public Property IdTipoRuta As String
        Public Property IdTipoFrecuencia As String
        Public Property IdAlmacen As String
        Public Property Orden As Integer?
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
End Namespace
