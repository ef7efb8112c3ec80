' One product line of a TraspasoCV, keeping both the product id and its code and the quantity
' sent. Reception fields, including CantidadRecibida, and the sync fields are nullable and may
' stay Nothing.
Partial Public Class TraspasoCVProducto
    Public Property IdTraspasoCVProducto As Integer
    Public Property IdTraspasoCV As Integer
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadTraspaso As Integer
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    Public Property CantidadRecibida As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

    Public Overridable Property TraspasoCV As TraspasoCV
    Public Overridable Property Producto As Producto

End Class
