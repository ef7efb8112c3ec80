' Holds one record of integer levels, three date fields and audit strings as settable properties,
' with no logic.
Namespace Models
Public Class SucursalProductoSyncModel
    Public Property IdSucursalProducto As Integer
    ''' <summary>
    ''' Not nullable, so an unset value is Date's default rather than Nothing.
    ''' </summary>
    Public Property Fecha As Date
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    ''' <summary>
    ''' Any integer is accepted; nothing keeps Minimo, Medio and Maximo in order.
    ''' </summary>
    Public Property Maximo As Integer
    Public Property Medio As Integer
    Public Property Minimo As Integer
    Public Property FechaCreacion As Nullable(Of DateTime)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String
    ''' <summary>
    ''' These six integers are zero when unset.
    ''' </summary>
    Public Property TemporadaAltaNivelBajo As Integer
    Public Property TemporadaAltaNivelMedio As Integer
    Public Property TemporadaAltaNivelAlto As Integer
    Public Property TemporadaBajaNivelBajo As Integer
    Public Property TemporadaBajaNivelMedio As Integer
    Public Property TemporadaBajaNivelAlto As Integer
End Class
End Namespace
