' Defines data-only shapes for TraspasoCV records, with no methods and no shared state. A flat
' full record carries one product per transfer, and a save shape takes its transfer date as text.
' The sync shapes split a transfer into header and product records, which link through
' IdTraspasoCV. Each container pairs a header list with a product list, and the numbered variants
' cut both sides down to identifiers and reception fields.
Namespace Models
''' <summary>
''' Product code and quantities sit on the transfer itself, so one instance describes one product
''' line. Reception fields are Nullable, so an unreceived transfer can leave them empty instead of 0
''' or False.
''' </summary>
Public Class TraspasoCVModel
    'Propiedades del modelo
    Public Property IdTraspasoCV As Integer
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
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    Public Property CantidadRecibidaEnSucursal As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

End Class

''' <summary>
''' Unlike TraspasoCVModel, this has no audit or sync fields, and its reception fields are not
''' Nullable.
''' </summary>
Public Class TraspasoCVSaveModel
    'Propiedades del modelo
    Public Property IdTraspasoCV As Integer
    ''' <summary>
    ''' FechaTraspaso is a String here rather than a Date, so any parsing happens outside this
    ''' class.
    ''' </summary>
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
    ''' <summary>
    ''' Non-nullable, so an unassigned value reads as False or 0 and cannot be told apart from an
    ''' explicit one.
    ''' </summary>
    Public Property RecepcionEnSucursal As Boolean
    Public Property CantidadRecibidaEnSucursal As Integer


End Class

''' <summary>
''' The two lists are independent, so matching products to their header relies on IdTraspasoCV.
''' </summary>
Public Class AllTraspasoCVSyncModel
    Public Property AllTraspasoCV As List(Of TraspasoCVSyncModel)
    Public Property AllTraspasoCVProducto As List(Of TraspasoCVProductoSyncModel)

End Class

''' <summary>
''' Same pairing as AllTraspasoCVSyncModel, but using the reduced Model2 types.
''' </summary>
Public Class AllTraspasoCVSyncModel2
    Public Property AllTraspasoCV As List(Of TraspasoCVSyncModel2)
    Public Property AllTraspasoCVProducto As List(Of TraspasoCVProductoSyncModel2)

End Class

''' <summary>
''' Header only: product code and quantities live in TraspasoCVProductoSyncModel instead.
''' </summary>
Public Class TraspasoCVSyncModel
    'Propiedades del modelo
    Public Property IdTraspasoCV As Integer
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
    ''' <summary>
    ''' Text form kept beside the nullable FechaRecepcion; nothing here keeps the two in step.
    ''' </summary>
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

End Class

Public Class TraspasoCVSyncModel2
    'Propiedades del modelo
    Public Property IdTraspasoCV As Integer
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String

End Class

''' <summary>
''' One product line of a transfer, linked to its header by IdTraspasoCV and carrying its own
''' IdSucursal.
''' </summary>
Public Class TraspasoCVProductoSyncModel
    'Propiedades del modelo
    Public Property IdTraspasoCVProducto As Integer
    Public Property IdTraspasoCV As Integer
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadTraspaso As Integer
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    Public Property CantidadRecibida As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)
    Public Property IdSucursal As String

End Class

Public Class TraspasoCVProductoSyncModel2
    'Propiedades del modelo
    Public Property IdTraspasoCVProducto As Integer
    Public Property IdTraspasoCV As Integer
    ''' <summary>
    ''' Not Nullable, unlike in TraspasoCVProductoSyncModel, so an omitted value reads as False or
    ''' 0.
    ''' </summary>
    Public Property RecepcionEnSucursal As Boolean
    Public Property CantidadRecibida As Integer
    Public Property FechaRecepcionTxt As String
    Public Property UsuarioRecepcion As String
End Class

End Namespace
