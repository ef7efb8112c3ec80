''' <summary>
''' Describes one named setting: its text Valor, sort Orden, the flags PoS, Global, Sucursales,
''' Almacen and Produccion, the global and local allowed-values text, and audit fields.
''' IdTipoConfiguracion is the key beside the TipoConfiguracion reference. Per-branch entries go in
''' SucursalConfiguracion, which starts as an empty HashSet.
''' </summary>
Public Class Configuracion

    Public Property IdConfiguracion As String
    Public Property IdTipoConfiguracion As String
    Public Property Nombre As String
    Public Property Valor As String
    Public Property Orden As Integer
    Public Property PoS As Boolean
    Public Property [Global] As Boolean
    Public Property Sucursales As Boolean
    Public Property ValoresPermitidosGlobales As String
    Public Property ValoresPermitidosLocales As String
    Public Property Almacen As Boolean
    Public Property Produccion As Boolean
    Public Property UsuarioCreacion As String
    Public Property FechaCreacion As Date
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String

    Public Overridable Property TipoConfiguracion As TipoConfiguracion

    Public Overridable Property SucursalConfiguracion As ICollection(Of SucursalConfiguracion) = New HashSet(Of SucursalConfiguracion)

End Class
