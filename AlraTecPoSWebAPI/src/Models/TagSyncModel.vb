' Two plain property classes with no logic of their own. TagSyncModel holds a full tag record:
' product, lot and quantity, SAP flags each paired with document number strings, and a date and
' user pair for each handling stage, such as finished product, transfer, defect, return, exit and
' branch receipt. TagSyncModel2 carries only a tag's branch receipt fields, with non-nullable
' types and its date as text.
Namespace Models
Public Class TagSyncModel

    Public Property IdTag As Integer
    ''' <summary>
    ''' Fecha and Hora are both full DateTime values, so the type itself does not limit either one
    ''' to only a date part or only a time part.
    ''' </summary>
    Public Property Fecha As DateTime
    Public Property Hora As DateTime
    Public Property IdTipoProceso As String
    Public Property IdStatus As String
    Public Property IdStatus2 As String
    ''' <summary>
    ''' The order links are nullable, so Nothing means no order, while IdProducto and Cantidad are
    ''' plain integers and default to 0 when unset.
    ''' </summary>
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
    ''' Each SAP Boolean and its DocNum string are separate properties, so code using them must set
    ''' and read both.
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
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Stage dates are nullable, so an untouched stage stays Nothing instead of holding a default
    ''' date.
    ''' </summary>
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
''' Uses the same names as TagSyncModel for the receipt fields but with non-nullable types, so
''' missing values arrive as 0 or False.
''' </summary>
Public Class TagSyncModel2

    Public Property IdTag As Integer
    Public Property IdPedido As Integer
    Public Property RecepcionEnSucursal As Boolean
    Public Property CantidadRecibidaEnSucursal As Integer
    ''' <summary>
    ''' The reception date is held as a String, so any parsing into a DateTime is left to the code
    ''' that reads it.
    ''' </summary>
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String

End Class

End Namespace
