' Data record with a string identifier, a name, a sort order, and audit fields for creation and
' the last edit.
Namespace Models
Public Class CamionSyncModel
    Public Property IdCamion As String
    Public Property Nombre As String
    Public Property Orden As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Nullable, so a record that was never edited can carry no edit date.
    ''' </summary>
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
End Class
End Namespace
