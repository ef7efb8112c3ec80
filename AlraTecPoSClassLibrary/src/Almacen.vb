''' <summary>
''' Holds a storage location record: its identifier, names, a type id with its TipoAlmacen object,
''' an optional sort order, billing flags for business, Uber, Didi and Rappi sales, and creation and
''' edit audit data.
''' </summary>
Public Class Almacen
    Public Property IdAlmacen As String
    Public Property Nombre As String
    Public Property NombreCorto As String
    Public Property IdTipoAlmacen As String
    Public Property Orden As Nullable(Of Integer)
    Public Property FacturacionEmpresarial As Boolean
    Public Property FacturacionUber As Boolean
    Public Property FacturacionDidi As Boolean
    Public Property FacturacionRappi As Boolean
    Public Property FechaCreacion As Nullable(Of DateTime)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String

    Public Overridable Property TipoAlmacen As TipoAlmacen
End Class
