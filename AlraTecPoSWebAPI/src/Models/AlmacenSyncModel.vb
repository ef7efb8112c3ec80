' Carries one Almacen record as auto-implemented properties with no logic, so every value passes
' through exactly as the caller sets it.
Namespace Models
    Public Class AlmacenSyncModel
        Public Property IdAlmacen As String
        Public Property Nombre As String
        Public Property NombreCorto As String
        Public Property IdTipoAlmacen As String
        ''' <summary>
        ''' Nullable, so an unset Orden stays Nothing instead of defaulting to 0.
        ''' </summary>
        Public Property Orden As Nullable(Of Integer)
        Public Property FacturacionEmpresarial As Boolean
        Public Property FacturacionUber As Boolean
        Public Property FacturacionDidi As Boolean
        Public Property FacturacionRappi As Boolean
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
    End Class

End Namespace
