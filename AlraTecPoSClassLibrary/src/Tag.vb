' Tag is a data record for one tagged product unit. It holds its product, lot, quantity, expiry
' data and warehouses, the date and user of each stage it goes through, paired flag and
' document-number fields for SAP postings, and object references to related records. Properties
' are auto-implemented with no validation, so callers and any other Partial declarations of Tag
' must keep related fields consistent.
Public Partial Class Tag
    Public Property IdTag As Integer
    Public Property Fecha As Date
    ''' <summary>
    ''' Hora is a full Date just like Fecha, and nothing here limits it to its time portion.
    ''' </summary>
    Public Property Hora As Date
    Public Property IdTipoProceso As String
    Public Property IdStatus As String
    Public Property IdStatus2 As String
    ''' <summary>
    ''' Nullable keys stay Nothing until a value is assigned, unlike IdProducto, which defaults to
    ''' 0.
    ''' </summary>
    Public Property IdPedido As Nullable(Of Integer)
    Public Property IdPedidoProducto As Nullable(Of Integer)
    Public Property Tag1 As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property IdLote As String
    Public Property Cantidad As Integer
    Public Property FechaElaboracion As Nullable(Of Date)
    Public Property FechaCaducidad As Nullable(Of Date)
    ''' <summary>
    ''' Each Boolean here is paired with a DocNum string, and nothing links them, so a True flag
    ''' with an empty DocNum is possible unless callers set both.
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
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Each nullable Fecha field has a matching Usuario string, and Nothing marks a stage that was
    ''' never recorded. Updating one without the other leaves them out of step.
    ''' </summary>
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property FechaProductoTerminado As Nullable(Of Date)
    Public Property UsuarioProductoTerminado As String
    Public Property FechaTraspaso As Nullable(Of Date)
    Public Property UsuarioTraspaso As String
    Public Property FechaDefecto As Nullable(Of Date)
    Public Property UsuarioDefecto As String
    ''' <summary>
    ''' Nullable(Of Boolean) gives three states, so Nothing must be handled apart from False.
    ''' </summary>
    Public Property Caducidad As Nullable(Of Boolean)
    Public Property DiasCaducidad As Nullable(Of Integer)
    Public Property Refrigeracion As Nullable(Of Boolean)
    Public Property FechaVerificacion As Nullable(Of Date)
    Public Property UsuarioVerificacion As String
    Public Property FechaInactivo As Nullable(Of Date)
    Public Property UsuarioInactivo As String
    Public Property FechaSurtido As Nullable(Of Date)
    Public Property UsuarioSurtido As String
    Public Property IdTipoDevolucion As String
    Public Property FechaDevolucion As Nullable(Of Date)
    Public Property UsuarioDevolucion As String
    Public Property IdTagDevolucion As Nullable(Of Integer)
    Public Property IdTagMovimiento As Nullable(Of Integer)
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property FechaSalida As Nullable(Of Date)
    Public Property UsuarioSalida As String
    Public Property IdTipoSalida As String
    Public Property RegistradoEnTraspaso As Nullable(Of Boolean)
    Public Property IdPedidoTemporal As Nullable(Of Integer)
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    ''' <summary>
    ''' This nullable quantity has no enforced relation to Cantidad, so a received amount may differ
    ''' from it or be missing.
    ''' </summary>
    Public Property CantidadRecibidaEnSucursal As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)
    Public Property IdLineaEmpaque As String
    Public Property PreVerificado As Nullable(Of Boolean)
    Public Property FechaPreVerificacion As Nullable(Of Date)
    Public Property UsuarioPreVerificacion As String

    ''' <summary>
    ''' Overridable lets a derived type replace these accessors, for example to fill references on
    ''' first use. Nothing here synchronizes them with the Id scalar properties.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Pedido As Pedido
    ''' <summary>
    ''' Pedido and Pedido1 share one type, as do Status and Status1, so which key feeds each is not
    ''' set by this class.
    ''' </summary>
    Public Overridable Property Pedido1 As Pedido
    Public Overridable Property PedidoProducto As PedidoProducto
    Public Overridable Property Producto As Producto
    Public Overridable Property Status As Status
    Public Overridable Property Status1 As Status
    Public Overridable Property TipoDevolucion As TipoDevolucion
    Public Overridable Property TipoProceso As TipoProceso

End Class
