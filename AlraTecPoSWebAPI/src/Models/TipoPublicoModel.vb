' Data holder for a tipo de público, with IdTipoPublico, Nombre and Detalle, all strings.
Namespace Models
Public Class TipoPublicoModel
    Public Property IdTipoPublico As String
    Public Property Nombre() As String
    Public Property Detalle() As String
End Class
End Namespace
