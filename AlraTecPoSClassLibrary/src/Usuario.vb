''' <summary>
''' Holds one user record as plain properties, plus a Status reference and the UsuarioPerfil links
''' that join the user to profiles.
''' </summary>
Public Class Usuario
    Public Sub New()
        ' An empty set lets callers add profile links to a new user without checking for null.
        Me.UsuarioPerfil = New HashSet(Of UsuarioPerfil)
    End Sub

    Public Property IdUsuario As Integer
    Public Property Usuario1 As String
    Public Property NumeroEmpleado As String
    Public Property Nombre As String
    Public Property Email As String
    Public Property Telefono As String
    Public Property Solicitante As String
    Public Property Password As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Nullable(Of Date)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Sucursales As String

    Public Overridable Property Status As Status
    Public Overridable Property UsuarioPerfil As ICollection(Of UsuarioPerfil)

End Class
