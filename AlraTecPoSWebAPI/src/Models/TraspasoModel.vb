' Two plain property bags describe the same record with no logic: TraspasoModel has a typed Fecha,
' AlmacenOrigenTxt, AlmacenDestinoTxt and a nullable Sync, while TraspasoSaveModel keeps every
' other field and leaves those four out.
Namespace Models
Public Class TraspasoModel
    ''' <summary>
    ''' The empty constructor sets nothing, so AllProductos starts as Nothing and must be assigned a
    ''' list before items are added; strings start as Nothing, Integer ids as 0 and Booleans as
    ''' False.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Folio As String
    ''' <summary>
    ''' Fecha is a typed Date beside the string forms FechaTxt and FechaTxt2, and the class does not
    ''' keep them in step, so each must be set on its own.
    ''' </summary>
    Public Property Fecha As Date
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property IdConcesion As String
    Public Property ConcesionTxt As String
    Public Property IdAlmacenOrigen As String
    Public Property AlmacenOrigenTxt As String
    Public Property IdAlmacenDestino As String
    Public Property AlmacenDestinoTxt As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdSucursalOrigen As String
    Public Property SucursalOrigenTxt As String
    Public Property IdSucursalDestino As String
    Public Property SucursalDestinoTxt As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    ''' <summary>
    ''' IdPedido, IdTraspasoPT and IdTraspasoCV are Integer, unlike the string Id fields, so an
    ''' unset value reads as 0 rather than Nothing.
    ''' </summary>
    Public Property IdPedido As Integer
    Public Property PedidoTxt As String
    Public Property IdTraspasoPT As Integer
    Public Property TraspasoPTTxt As String
    Public Property IdTraspasoCV As Integer
    Public Property TraspasoCVTxt As String
    Public Property IdTraspasoSucursal As String
    Public Property TraspasoSucursalTxt As String
    Public Property SAPStockTransferDocNum As String
    Public Property RecepcionEnSucursal As Boolean
    Public Property Ok As Boolean
    Public Property Msg As String
    Public Property TraspasoPT As Boolean
    Public Property TraspasoPTSinPedido As Boolean
    Public Property TraspasoCV As Boolean
    Public Property TraspasoSuc As Boolean
    Public Property AllProductos As List(Of ProductoSaveModel)
    ''' <summary>
    ''' Sync is Nullable, so Nothing stays distinct from False; it is the only nullable member in
    ''' either class.
    ''' </summary>
    Public Property Sync As Boolean?
End Class

Public Class TraspasoSaveModel
    ''' <summary>
    ''' AllProductos also starts as Nothing here.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Folio As String
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property IdConcesion As String
    Public Property ConcesionTxt As String
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdSucursalOrigen As String
    Public Property SucursalOrigenTxt As String
    Public Property IdSucursalDestino As String
    Public Property SucursalDestinoTxt As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    Public Property IdPedido As Integer
    Public Property PedidoTxt As String
    Public Property IdTraspasoPT As Integer
    Public Property TraspasoPTTxt As String
    Public Property IdTraspasoCV As Integer
    Public Property TraspasoCVTxt As String
    Public Property IdTraspasoSucursal As String
    Public Property TraspasoSucursalTxt As String
    Public Property SAPStockTransferDocNum As String
    Public Property RecepcionEnSucursal As Boolean
    Public Property Ok As Boolean
    Public Property Msg As String
    Public Property TraspasoPT As Boolean
    Public Property TraspasoPTSinPedido As Boolean
    Public Property TraspasoCV As Boolean
    Public Property TraspasoSuc As Boolean
    ''' <summary>
    ''' Both classes use the same List(Of ProductoSaveModel) type, so one list can be assigned
    ''' directly from one class to the other.
    ''' </summary>
    Public Property AllProductos As List(Of ProductoSaveModel)

End Class

End Namespace
