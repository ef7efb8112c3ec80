' Property bag for a category that carries creation and edit audit fields next to the category
' data, with no behaviour of its own.
Namespace Models

    Public Class CategoriaSyncModel

        Public Property IdCategoria As String
        Public Property Nombre As String
        Public Property IEPS As Double?
        Public Property IVA As Double?
        ''' <summary>
        ''' Nullable here, unlike CategoriaModel.Orden, so a value may be absent.
        ''' </summary>
        Public Property Orden As Integer?
        Public Property SucursalInventario As Boolean
        Public Property CompraVenta As Boolean?
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String

    End Class

End Namespace
