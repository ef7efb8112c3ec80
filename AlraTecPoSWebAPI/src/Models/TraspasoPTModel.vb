' Plain data shapes with no behaviour: a full record, a save shape with text dates, and two sync
' wrappers. Each wrapper bundles a header list with a per-product list in either a full or a
' reduced form.
Namespace Models
    ''' <summary>
    ''' Nullable members can hold Nothing. CantidadTraspaso, FechaTraspaso and FechaCreacion always
    ''' hold a value, and they default to 0 and Date.MinValue when unset.
    ''' </summary>
    Public Class TraspasoPTModel
        Public Property IdTraspasoPT As Integer
        Public Property FechaTraspaso As Date
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property SAPStockTransferDocNum As String
        Public Property CodigoProducto As String
        Public Property CantidadTraspaso As Integer
        Public Property CantidadRecibida As Nullable(Of Integer)
        Public Property JrnlMemo As String
        Public Property Comments As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
        Public Property RecepcionEnSucursal As Boolean?
        Public Property CantidadRecibidaEnSucursal As Integer?
        Public Property FechaRecepcion As Date?
        Public Property UsuarioRecepcion As String
        Public Property Sync As Boolean?
        Public Property FechaSync As Date?
    End Class

    ''' <summary>
    ''' FechaTraspaso and FechaTraspasoTxt are strings here, so any conversion to Date happens
    ''' outside this class. RecepcionEnSucursal and CantidadRecibidaEnSucursal are not nullable,
    ''' unlike in TraspasoPTModel, so unset values arrive as False and 0.
    ''' </summary>
    Public Class TraspasoPTSaveModel
        Public Property IdTraspasoPT As Integer
        Public Property FechaTraspaso As String
        Public Property FechaTraspasoTxt As String
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property SAPStockTransferDocNum As String
        Public Property CodigoProducto As String
        Public Property CantidadTraspaso As Integer
        Public Property CantidadRecibida As Nullable(Of Integer)
        Public Property RecepcionEnSucursal As Boolean
        Public Property CantidadRecibidaEnSucursal As Integer
    End Class

    ''' <summary>
    ''' The two lists are independent collections. A product row links to its header only through a
    ''' matching IdTraspasoPT value. Both lists stay Nothing until assigned.
    ''' </summary>
    Public Class AllTraspasoPTSyncModel
        Public Property AllTraspasoPT As List(Of TraspasoPTSyncModel)
        Public Property AllTraspasoPTProducto As List(Of TraspasoPTProductoSyncModel)
    End Class

    ''' <summary>
    ''' Same header/product pairing as AllTraspasoPTSyncModel, built from the reduced types.
    ''' </summary>
    Public Class AllTraspasoPTSyncModel2
        Public Property AllTraspasoPT As List(Of TraspasoPTSyncModel2)
        Public Property AllTraspasoPTProducto As List(Of TraspasoPTProductoSyncModel2)
    End Class

    Public Class TraspasoPTSyncModel
        Public Property IdTraspasoPT As Integer
        Public Property FechaTraspaso As Date
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property SAPStockTransferDocNum As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
        Public Property FechaRecepcion As Date?
        ''' <summary>
        ''' The reception date can travel as the nullable Date above, as this text, or as both.
        ''' Nothing here keeps the two in agreement.
        ''' </summary>
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
        Public Property Sync As Boolean?
        Public Property FechaSync As Date?
    End Class

    ''' <summary>
    ''' Holds only the id plus the reception text and user, a subset of the TraspasoPTSyncModel
    ''' fields.
    ''' </summary>
    Public Class TraspasoPTSyncModel2
        Public Property IdTraspasoPT As Integer
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
    End Class

    ''' <summary>
    ''' Carries its own IdSucursal per product row, besides the IdTraspasoPT link to the header.
    ''' </summary>
    Public Class TraspasoPTProductoSyncModel
        Public Property IdTraspasoPTProducto As Integer
        Public Property IdTraspasoPT As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property CantidadTraspaso As Integer
        Public Property RecepcionEnSucursal As Boolean?
        Public Property CantidadRecibida As Integer?
        Public Property FechaRecepcion As Date?
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
        Public Property Sync As Boolean?
        Public Property FechaSync As Date?
        Public Property IdSucursal As String
    End Class

    ''' <summary>
    ''' RecepcionEnSucursal and CantidadRecibida are not nullable here, unlike in
    ''' TraspasoPTProductoSyncModel. A missing value therefore cannot be told apart from False or 0.
    ''' </summary>
    Public Class TraspasoPTProductoSyncModel2
        Public Property IdTraspasoPTProducto As Integer
        Public Property IdTraspasoPT As Integer
        Public Property RecepcionEnSucursal As Boolean
        Public Property CantidadRecibida As Integer
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
    End Class
End Namespace
