''' <summary>
''' Holds a named price list with a start and end date, a status key, creation and edit audit
''' fields, and three flags named Uber, Rappi and Didi. FechaEdicion is nullable, unlike
''' FechaCreacion, so a record that was never edited can leave it empty. The branch, product-price,
''' Concesion and VentaProducto collections each start as an empty HashSet, so callers can add to
''' them without a null check.
''' </summary>
Public Class ListaPrecio
    Public Property IdListaPrecio As Int32
    Public Property Nombre As String
    Public Property IdStatus As String
    Public Property FechaInicial As DateTime
    Public Property FechaFinal As DateTime
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
    Public Property Uber As Boolean
    Public Property Rappi As Boolean
    Public Property Didi As Boolean

    Public Overridable Property Status As Status
    Public Overridable Property ListaPrecioSucursal As ICollection(Of ListaPrecioSucursal) = New HashSet(Of ListaPrecioSucursal)
    Public Overridable Property ListaPrecioProducto As ICollection(Of ListaPrecioProducto) = New HashSet(Of ListaPrecioProducto)
    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)
    Public Overridable Property VentaProducto As ICollection(Of VentaProducto) = New HashSet(Of VentaProducto)

End Class
