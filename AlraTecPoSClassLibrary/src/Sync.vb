''' <summary>
''' Plain record with an ordering number, an optional update date and required edit audit fields.
''' </summary>
Public Class Sync
    Public Property IdSync As String
    Public Property Nombre As String
    Public Property Orden As Integer
    Public Property FechaUpdate As Nullable(Of DateTime)
    Public Property FechaEdicion As DateTime
    Public Property UsuarioEdicion As String
End Class
