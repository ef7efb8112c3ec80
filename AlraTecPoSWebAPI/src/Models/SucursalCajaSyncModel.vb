' Holds one record as public read-write auto-properties and contains no logic or validation.
Namespace Models
Public Class SucursalCajaSyncModel
    Public Property IdSucursalCaja As Integer
    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property IdStatus As String
    ''' <summary>
    ''' Nullable, so it stays Nothing when unset, unlike the integer key.
    ''' </summary>
    Public Property FechaCreacion As Nullable(Of DateTime)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
End Class
End Namespace
