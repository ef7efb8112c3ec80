''' <summary>
''' Holds one transfer header between two warehouse IDs for a branch, with status, audit and sync
''' fields. Each Id* value is a key whose related object sits in an Overridable property; the class
''' does not keep the two in step.
''' </summary>
Public Class TraspasoPT
    Public Property IdTraspasoPT As Integer
    Public Property FechaTraspaso As DateTime
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    Public Property SAPStockTransferDocNum As String
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

    Public Overridable Property Almacen As Almacen
    Public Overridable Property Almacen1 As Almacen
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    ''' <summary>
    ''' Starts as an empty set, so a new header can take product lines at once.
    ''' </summary>
    Public Overridable Property TraspasoPTProducto As ICollection(Of TraspasoPTProducto) = New HashSet(Of TraspasoPTProducto)

End Class
