''' <summary>
''' Mirrors ListaPrecio for points: a named, dated list with a status key, creation audit fields and
''' a nullable edit date. Its product and branch collections start as empty HashSets, so callers can
''' add to them without a null check.
''' </summary>
Public Class ListaPuntos
    Public Property IdListaPuntos As Int32
    Public Property Nombre As String
    Public Property IdStatus As String
    Public Property FechaInicial As DateTime
    Public Property FechaFinal As DateTime
    Public Property FechaCreacion As DateTime
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
    Public Overridable Property Status As Status
    Public Overridable Property ListaPuntosProducto As ICollection(Of ListaPuntosProducto) = New HashSet(Of ListaPuntosProducto)
    Public Overridable Property ListaPuntosSucursal As ICollection(Of ListaPuntosSucursal) = New HashSet(Of ListaPuntosSucursal)

End Class
