' Data record with an integer identifier, a name, a status code, and audit fields for creation and
' the last edit.
Namespace Models
Public Class ChoferSyncModel
    Public Property IdChofer As Integer
    Public Property Nombre As String
    ''' <summary>
    ''' A string code of the same type as StatusSyncModel.IdStatus.
    ''' </summary>
    Public Property IdStatus As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
End Class
End Namespace
