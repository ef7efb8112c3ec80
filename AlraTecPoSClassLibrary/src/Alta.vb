''' <summary>
''' Holds a header with date, folio, branch and status, linked to Status and Sucursal objects, plus
''' audit and optional sync fields. The constructor sets AltaProducto to an empty HashSet, so new
''' instances accept line items at once.
''' </summary>
Public Class Alta
    Public Sub New()
        AltaProducto = New HashSet(Of AltaProducto)
    End Sub

    Public Property IdAlta As String
    Public Property Fecha As Date
    Public Property Folio As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)

    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property AltaProducto As ICollection(Of AltaProducto)
End Class
