' What the Web API's sync/getAllTraspasosCV route sends, with the members the WinApp reads (same JSON names).
Namespace Models
    ''' <summary>
    ''' Transfer headers and their product lines, joined by the Integer IdTraspasoCV.
    ''' </summary>
    Public Class AllTraspasoCVSyncModel
        Public Property AllTraspasoCV As List(Of TraspasoCVSyncModel)
        Public Property AllTraspasoCVProducto As List(Of TraspasoCVProductoSyncModel)
    End Class

    Public Class TraspasoCVSyncModel
        Public Property IdTraspasoCV As Integer
        ''' <summary>
        ''' FechaTraspaso and FechaCreacion are non-nullable and fall back to Date.MinValue when
        ''' unset. FechaEdicion and FechaRecepcion can be Nothing.
        ''' </summary>
        Public Property FechaTraspaso As Date
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property SAPStockTransferDocNum As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of Date)
        Public Property UsuarioEdicion As String
        Public Property FechaRecepcion As Nullable(Of Date)
        Public Property UsuarioRecepcion As String
    End Class

    Public Class TraspasoCVProductoSyncModel
        Public Property IdTraspasoCVProducto As Integer
        Public Property IdTraspasoCV As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        ''' <summary>
        ''' CantidadTraspaso is always present as an Integer. RecepcionEnSucursal, CantidadRecibida
        ''' and FechaRecepcion are each nullable and can be absent independently of one another.
        ''' </summary>
        Public Property CantidadTraspaso As Integer
        Public Property RecepcionEnSucursal As Nullable(Of Boolean)
        Public Property CantidadRecibida As Nullable(Of Integer)
        Public Property FechaRecepcion As Nullable(Of Date)
        Public Property UsuarioRecepcion As String
    End Class
End Namespace
