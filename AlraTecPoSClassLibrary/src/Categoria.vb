''' <summary>
''' Groups products under a category with a name, optional IEPS and IVA rates, an Orden value,
''' inventory and buy-sell flags, and audit fields.
''' </summary>
Public Class Categoria
    Public Sub New()
        Me.Producto = New HashSet(Of Producto)
    End Sub

    Public Property IdCategoria As String
    Public Property Nombre As String
    ''' <summary>
    ''' IEPS, IVA and Orden are nullable, so a category may leave them unset.
    ''' </summary>
    Public Property IEPS As Double?
    Public Property IVA As Double?
    Public Property Orden As Integer?
    Public Property SucursalInventario As Boolean
    Public Property CompraVenta As Boolean?
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String

    Public Overridable Property Producto As ICollection(Of Producto)
End Class
