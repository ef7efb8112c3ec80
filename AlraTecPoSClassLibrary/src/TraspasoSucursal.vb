''' <summary>
''' Holds a transfer between two branches and their warehouses under a Concesion, with a string key,
''' a Folio, status, audit and sync fields. Related objects sit in Overridable properties beside
''' their Id* keys, and two collections hold its product rows and SucursalMovimiento records.
''' </summary>
Public Class TraspasoSucursal
    Public Property IdTraspasoSucursal As String
    Public Property FechaTraspaso As DateTime
    Public Property IdConcesion As String
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    Public Property IdSucursalOrigen As String
    Public Property IdSucursalDestino As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)
    Public Property IdSync As Nullable(Of Integer)
    Public Property Folio As String

    ''' <summary>
    ''' Almacen/Almacen1 and Sucursal/Sucursal1 pair with the origin and destination IDs, but this
    ''' class does not say which is which.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Almacen1 As Almacen
    Public Overridable Property Concesion As Concesion
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Sucursal1 As Sucursal
    Public Overridable Property SucursalMovimiento As ICollection(Of SucursalMovimiento) = New HashSet(Of SucursalMovimiento)
    Public Overridable Property TraspasoSucursalProducto As ICollection(Of TraspasoSucursalProducto) = New HashSet(Of TraspasoSucursalProducto)

End Class
