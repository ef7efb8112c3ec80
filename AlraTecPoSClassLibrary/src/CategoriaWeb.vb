''' <summary>
''' Holds one web category with its name, an optional sort order that may be Nothing, audit stamps,
''' and a ProductoWeb collection that starts as an empty set.
''' </summary>
Public Class CategoriaWeb
    Public Property IdCategoriaWeb As String

    Public Property Nombre As String
    Public Property Orden As Nullable(Of Integer)

    Public Property FechaCreacion As DateTime

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As DateTime?

    Public Property UsuarioEdicion As String

    Public Overridable Property ProductoWeb As ICollection(Of ProductoWeb) = New HashSet(Of ProductoWeb)

End Class
