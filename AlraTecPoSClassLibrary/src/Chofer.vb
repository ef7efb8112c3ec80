''' <summary>
''' Holds one Chofer keyed by an integer id, with a name, a status code, creation and edit stamps,
''' and a Pedido collection that starts as an empty set.
''' </summary>
Public Class Chofer
    Public Property IdChofer As Integer

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Property FechaCreacion As DateTime

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As DateTime?

    Public Property UsuarioEdicion As String

    Public Overridable Property Pedido As ICollection(Of Pedido) = New HashSet(Of Pedido)

End Class
