''' <summary>
''' Links one Usuario to one Perfil by their ids, with audit fields; FechaCreacion is a required
''' Date, while the edit fields may stay empty.
''' </summary>
Public Class UsuarioPerfil
    Public Sub New()
    End Sub

    Public Property IdUsuarioPerfil As Integer
    Public Property IdUsuario As Integer
    Public Property IdPerfil As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String

    Public Overridable Property Perfil As Perfil
    Public Overridable Property Usuario As Usuario
End Class
