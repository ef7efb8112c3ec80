' Property bag for one configuration entry: its type identifier, name, value held as text, scope
' flags and audit fields, with no behaviour of its own.
Namespace Models

    Public Class ConfiguracionSyncModel

        Public Property IdConfiguracion As String
        Public Property IdTipoConfiguracion As String
        Public Property Nombre As String
        Public Property Valor As String
        Public Property Orden As Integer
        Public Property PoS As Boolean
        ''' <summary>
        ''' Brackets are required because Global is a Visual Basic keyword; the property is still
        ''' named Global.
        ''' </summary>
        Public Property [Global] As Boolean
        Public Property Sucursales As Boolean
        Public Property ValoresPermitidosGlobales As String
        Public Property ValoresPermitidosLocales As String
        Public Property Almacen As Boolean
        Public Property Produccion As Boolean
        Public Property UsuarioCreacion As String
        Public Property FechaCreacion As Date?
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String

    End Class

End Namespace
