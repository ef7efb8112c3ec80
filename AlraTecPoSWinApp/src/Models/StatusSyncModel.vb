' Data record for a status, with its identifier, name, entity label, sort orders, chart display
' values, and audit fields for creation and the last edit.
Namespace Models
Public Class StatusSyncModel
    Public Property IdStatus As String
    Public Property Nombre As String
    Public Property Entidad As String
    Public Property Orden As Integer
    ''' <summary>
    ''' Unlike Orden, this secondary order is Nullable, so it can be left empty.
    ''' </summary>
    Public Property Orden2 As Nullable(Of Integer)
    Public Property ChartColor As String
    Public Property ChartTexto As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
End Class
End Namespace
