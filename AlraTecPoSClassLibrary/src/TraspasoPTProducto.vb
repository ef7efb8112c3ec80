''' <summary>
''' Holds one product row of a TraspasoPT: the quantity sent, plus nullable reception fields that
''' stay Nothing until the row is received.
''' </summary>
Public Class TraspasoPTProducto
    Public Property IdTraspasoPTProducto As Integer
    Public Property IdTraspasoPT As Integer
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadTraspaso As Integer
    Public Property RecepcionEnSucursal As Nullable(Of Boolean)
    ''' <summary>
    ''' Nullable, unlike CantidadTraspaso, so a row not yet received is distinct from one received
    ''' as 0.
    ''' </summary>
    Public Property CantidadRecibida As Nullable(Of Integer)
    Public Property FechaRecepcion As Nullable(Of Date)
    Public Property UsuarioRecepcion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

    Public Overridable Property TraspasoPT As TraspasoPT
    Public Overridable Property Producto As Producto
End Class
