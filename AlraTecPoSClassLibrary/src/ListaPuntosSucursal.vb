''' <summary>
''' Assigns a points list to a branch, keyed like ListaPrecioSucursal with a String IdSucursal.
''' </summary>
Public Class ListaPuntosSucursal
    Public Property IdListaPuntosSucursal As Int32
    Public Property IdListaPuntos As Int32
    Public Property IdSucursal As String

    Public Overridable Property ListaPuntos As ListaPuntos
    Public Overridable Property Sucursal As Sucursal
End Class
