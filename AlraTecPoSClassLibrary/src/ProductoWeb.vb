''' <summary>
''' Holds one web product with its category, segment type, status, images and audit fields, where
''' Orden and FechaEdicion may be null. The constructor fills ProductoWebTamano with an empty
''' HashSet, so size rows can be added at once without a null check.
''' </summary>
Public Class ProductoWeb

    Public Sub New()
        Me.ProductoWebTamano = New HashSet(Of ProductoWebTamano)()
    End Sub

    Public Property IdProductoWeb As Integer
    Public Property Nombre As String
    Public Property IdCategoriaWeb As String
    Public Property UrlImagen As String
    Public Property UrlImagenDetalle As String
    Public Property IdTipoSegmento As String
    Public Property IdStatus As String
    Public Property Orden As Nullable(Of Integer)
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Overridable Property TipoSegmento As TipoSegmento
    Public Overridable Property Status As Status
    Public Overridable Property ProductoWebTamano As ICollection(Of ProductoWebTamano)
    Public Overridable Property CategoriaWeb As CategoriaWeb
End Class
