' Holds one points-sale record: ticket, branch, product, quantity, prices, web user, points earned
' and redeemed, audit and sync data, plus references to the related Sucursal, UsuarioWeb and
' Producto objects.
Partial Public Class VentaPuntos
        Public Property IdVentaPuntos As Integer
        Public Property Fecha As Date
        Public Property Ticket As String
        Public Property IdSucursal As String
        ''' <summary>
        ''' Nullable, so a record can exist with no product id; the product is also given by the
        ''' CodigoProducto string.
        ''' </summary>
        Public Property IdProducto As Nullable(Of Integer)
        Public Property CodigoProducto As String
        Public Property Cantidad As Nullable(Of Integer)
        Public Property PrecioPublico As Nullable(Of Double)
        Public Property Subtotal As Nullable(Of Double)
        ''' <summary>
        ''' Unlike most id fields here, this is a plain Integer, so an unset value reads as 0, not
        ''' Nothing.
        ''' </summary>
        Public Property IdUsuarioWeb As Integer
        Public Property FolioUsuarioWeb As String
        Public Property PuntosAcumulados As Nullable(Of Integer)
        Public Property PuntosCanjeados As Nullable(Of Integer)
        Public Property IdTipoVenta As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of Date)
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' A Nullable Boolean has three states: True, False or Nothing.
        ''' </summary>
        Public Property Sync As Nullable(Of Boolean)
        Public Property FechaSync As Nullable(Of Date)
        Public Property IdSync As Nullable(Of Integer)
        Public Property Folio As String
        Public Property AbonoDirecto As Nullable(Of Boolean)
        Public Property Observaciones As String

    ''' <summary>
    ''' Nothing in this class keeps these references in step with the matching id fields above.
    ''' </summary>
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property UsuarioWeb As UsuarioWeb
    Public Overridable Property Producto As Producto

End Class
