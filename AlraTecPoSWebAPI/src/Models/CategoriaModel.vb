' Plain property bag for one category, with no behaviour of its own.
Namespace Models

    Public Class CategoriaModel

        Public Property IdCategoria As String
        Public Property Nombre As String
        ''' <summary>
        ''' Nullable, so a missing value stays Nothing rather than 0.
        ''' </summary>
        Public Property IEPS As Double?
        Public Property IVA As Double?
        Public Property Orden As Integer
        Public Property SucursalInventario As Boolean
        Public Property IdTipoCompraDescuento As String

    End Class

End Namespace
