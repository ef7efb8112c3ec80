' Bundles five lists of sync records (cash openings, cuts, sales, payments, sale products) into
' one object.
Namespace Models
Public Class AllVentasSyncModel
    ''' <summary>
    ''' Each list starts empty, not Nothing, so items can be added immediately.
    ''' </summary>
    Public Property AllCajaApertura As New List(Of CajaAperturaSyncModel)
    Public Property AllCajaCorte As New List(Of CajaCorteSyncModel)
    Public Property AllVenta As New List(Of VentaSyncModel)
    Public Property AllVentaPago As New List(Of VentaPagoSyncModel)
    Public Property AllVentaProducto As New List(Of VentaProductoSyncModel)

End Class

End Namespace
