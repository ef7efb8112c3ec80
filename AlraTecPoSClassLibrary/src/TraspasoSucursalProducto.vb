''' <summary>
''' Holds one product row of a TraspasoSucursal, keyed by a string ID, with sent and received
''' quantities and reception and sync fields.
''' </summary>
Public Class TraspasoSucursalProducto
    Public Property IdTraspasoSucursalProducto As String
    Public Property IdTraspasoSucursal As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadTraspaso As Integer
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    Public Property CantidadRecibida As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)
    Public Property IdSync As Nullable(Of Integer)
    ''' <summary>
    ''' Not nullable, so a row with no value set reads 0 rather than Nothing.
    ''' </summary>
    Public Property CantidadExistencias As Integer

    Public Overridable Property TraspasoSucursal As TraspasoSucursal
    Public Overridable Property Producto As Producto
End Class
