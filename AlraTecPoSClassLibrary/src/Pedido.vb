''' <summary>
''' Holds one order record as plain auto-properties: scalar keys and flags, audit and sync stamps,
''' and navigation properties to related records. Each Id property sits beside the matching
''' reference, such as IdStatus with Status and IdChofer with Chofer. The order's lines live in
''' PedidoProducto, whose IdPedido points back to this IdPedido.
''' </summary>
Public Class Pedido
    Public Property IdPedido() As Integer
    Public Property Folio() As String
    Public Property IdTipoPedido() As String
    Public Property Fecha() As Date
    Public Property IdSucursal() As String
    Public Property IdStatus() As String
    ''' <summary>
    ''' Nullable, like the other Integer? and Date? properties, so an order can exist with no linked
    ''' file, driver, sort order, edit, sync or reception values.
    ''' </summary>
    Public Property IdArchivo() As Integer?
    Public Property EnArmado() As Boolean
    Public Property Armado() As Boolean
    Public Property EnTraspaso_Ant_Tunel() As Boolean
    Public Property EnTraspaso_Ant_Aduana() As Boolean
    Public Property Enviado() As Boolean
    Public Property UsuarioCreacion() As String
    Public Property FechaCreacion() As Date
    Public Property FechaEnvio() As Date?
    Public Property UsuarioEnvio() As String
    Public Property IdRutaConfiguracion() As String
    Public Property IdCamion() As String
    Public Property IdChofer() As Integer?
    Public Property Orden() As Integer?
    Public Property FechaEdicion() As Date?
    Public Property UsuarioEdicion() As String
    Public Property Sync() As Boolean?
    Public Property FechaSync() As Date?
    Public Property FechaRecepcion() As Date?
    Public Property UsuarioRecepcion() As String
    Public Property IdSync() As Integer?
    Public Property IdTipoTemporada() As String
    Public Property IdTipoNivel() As String
    Public Property Comentarios() As String

    Public Overridable Property Status() As Status
    ''' <summary>
    ''' Collections start as empty HashSets, so a new order can take items without a null check.
    ''' With no Equals override here, duplicates are judged by reference.
    ''' </summary>
    Public Overridable Property PedidoProducto As ICollection(Of PedidoProducto) = New HashSet(Of PedidoProducto)
    Public Overridable Property TipoPedido() As TipoPedido
    Public Overridable Property RutaConfiguracion() As RutaConfiguracion
    Public Overridable Property Camion() As Camion
    Public Overridable Property Chofer() As Chofer
    Public Overridable Property Archivo() As Archivo
    Public Overridable Property Sucursal() As Sucursal
    Public Overridable Property Tag As ICollection(Of Tag) = New HashSet(Of Tag)
    Public Overridable Property Tag1 As ICollection(Of Tag) = New HashSet(Of Tag)

End Class
