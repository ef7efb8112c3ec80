Namespace Models
    Public Class StatusSyncModel
        Public Property IdStatus As String
        Public Property Nombre As String
        Public Property Entidad As String
        Public Property Orden As Integer
        ''' <summary>
        ''' Orden becomes 0 when absent, while Orden2 stays Nothing.
        ''' </summary>
        Public Property Orden2 As Integer?
        Public Property ChartColor As String
        Public Property ChartTexto As String
        ''' <summary>
        ''' As a non-nullable Date, an unset creation date holds the type's default value rather
        ''' than Nothing, unlike FechaEdicion below.
        ''' </summary>
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' Nullable, so callers must check HasValue before reading Value when no edit date is set.
        ''' </summary>
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
End Namespace
