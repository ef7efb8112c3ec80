Namespace Models
    ''' <summary>
    ''' Holds one record with typed dates, and its product, quantity, price and point fields are
    ''' nullable, so each can be Nothing.
    ''' </summary>
    Public Class VentaPuntosModel
        Public Property IdVentaPuntos As Integer
        Public Property Folio As String
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property Ticket As String
        Public Property IdProducto As Integer?
        Public Property CodigoProducto As String
        Public Property ProductoTxt As String
        Public Property Cantidad As Integer?
        Public Property PrecioPublico As Double?
        Public Property Subtotal As Double?
        Public Property IdUsuarioWeb As Integer
        Public Property FolioUsuarioWeb As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property PuntosAcumulados As Integer?
        Public Property PuntosCanjeados As Integer?
        Public Property Saldo As Integer?
        Public Property IdTipoVenta As String
        Public Property AbonoDirecto As Boolean?
        Public Property Observaciones As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' Nullable while FechaCreacion is not, so a record that was never edited can leave this as
        ''' Nothing.
        ''' </summary>
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    ''' <summary>
    ''' Same data with every date as a String and with product, quantity, price and point fields
    ''' non-nullable, so an unset value reads as 0 rather than Nothing; ProductoTxt, SucursalTxt and
    ''' Saldo are absent.
    ''' </summary>
    Public Class VentaPuntosSyncModel
        Public Property IdVentaPuntos As Integer
        Public Property Folio As String
        ''' <summary>
        ''' Kept as text, so parsing and format are left to whoever fills or reads it; FechaCreacion
        ''' and FechaEdicion work the same way.
        ''' </summary>
        Public Property Fecha As String
        Public Property FechaTxt As String
        Public Property Ticket As String
        Public Property IdSucursal As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property Cantidad As Integer
        Public Property PrecioPublico As Double
        Public Property Subtotal As Double
        Public Property IdUsuarioWeb As Integer
        Public Property FolioUsuarioWeb As String
        Public Property PuntosAcumulados As Integer
        Public Property PuntosCanjeados As Integer
        Public Property IdTipoVenta As String
        ''' <summary>
        ''' The only nullable value here, so it alone can tell absent apart from False.
        ''' </summary>
        Public Property AbonoDirecto As Boolean?
        Public Property Observaciones As String
        Public Property FechaCreacion As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class
End Namespace
