''' <summary>
''' Assigns a price list to a branch; the branch key IdSucursal is a String, not an Int32.
''' </summary>
Public Class ListaPrecioSucursal
    Public Property IdListaPrecioSucursal As Int32
    Public Property IdListaPrecio As Int32
    Public Property IdSucursal As String

    Public Overridable Property ListaPrecio As ListaPrecio
    Public Overridable Property Sucursal As Sucursal
End Class
