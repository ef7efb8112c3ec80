' Declares three data classes made only of auto-implemented properties, with no methods or checks:
' one for a user, one for a profile built mostly from nullable Boolean flags, and one that pairs a
' user id with a profile id. None of the classes refers to another by type. The only tie is the
' pair of Integer ids in the third class, whose names match the id properties of the first two.
' Each class gets the default public parameterless constructor, so code can create it empty and
' fill it property by property.
Namespace Models
    ''' <summary>
    ''' A user record as flat fields. Every String property and both dates start as Nothing until
    ''' something assigns them.
    ''' </summary>
    Public Class UsuarioSyncModel
        ''' <summary>
        ''' This is a non-nullable Integer, so an unassigned id reads as 0, not Nothing, and cannot
        ''' be told apart from a real id of 0.
        ''' </summary>
        Public Property IdUsuario As Integer
        Public Property Usuario1 As String
        Public Property NumeroEmpleado As String
        Public Property Nombre As String
        Public Property Email As String
        Public Property Telefono As String
        Public Property Solicitante As String
        Public Property Password As String
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' IdStatus is typed as String rather than a number, so any comparison against it is a text
        ''' comparison.
        ''' </summary>
        Public Property IdStatus As String

        ''' <summary>
        ''' This is a single String, not a collection, and no format for its content is enforced
        ''' here.
        ''' </summary>
        Public Property Sucursales As String
    End Class

    ''' <summary>
    ''' Each permission flag is Nullable(Of Boolean) and has three states: True, False and Nothing.
    ''' Readers must choose how to treat Nothing; for example, PoSVentas.GetValueOrDefault() gives
    ''' False when the flag is Nothing.
    ''' </summary>
    Public Class PerfilSyncModel
        Public Property IdPerfil As Integer
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Administrador As Nullable(Of Boolean)
        Public Property PoSCaja As Nullable(Of Boolean)
        Public Property PoSCierreCaja As Nullable(Of Boolean)
        Public Property PoSCierreCajaCancelacion As Nullable(Of Boolean)
        Public Property PoSVentas As Nullable(Of Boolean)
        Public Property PoSVentaEnLinea As Nullable(Of Boolean)
        Public Property PoSVentasCancelacion As Nullable(Of Boolean)
        Public Property PoSFacturacion As Nullable(Of Boolean)
        Public Property PoSFacturacionGlobal As Nullable(Of Boolean)
        Public Property PoSFacturacionEmpresarial As Nullable(Of Boolean)
        Public Property PoSFacturacionPlataformas As Nullable(Of Boolean)
        Public Property PoSClientes As Nullable(Of Boolean)
        Public Property PoSTraspasoRecepcion As Nullable(Of Boolean)
        Public Property PoSTraspasoSucursalNuevo As Nullable(Of Boolean)
        Public Property PoSTraspasoSucursalAutorizacion As Nullable(Of Boolean)
        Public Property PoSTraspasoConsulta As Nullable(Of Boolean)
        Public Property PoSAlta As Nullable(Of Boolean)
        Public Property PoSBaja As Nullable(Of Boolean)
        Public Property PoSInventario As Nullable(Of Boolean)
        Public Property PoSExistencias As Nullable(Of Boolean)
        Public Property PoSPromocionesConsulta As Nullable(Of Boolean)
        Public Property PoSPromocionesEdicion As Nullable(Of Boolean)
        Public Property PoSListaPreciosConsulta As Nullable(Of Boolean)
        Public Property PoSListaPreciosEdicion As Nullable(Of Boolean)
        Public Property PoSListaPreciosEdicionLista1 As Nullable(Of Boolean)
        Public Property PoSPedidos As Nullable(Of Boolean)
        Public Property PoSPedidosEdicion As Nullable(Of Boolean)
        Public Property PoSPedidosAutorizacion As Nullable(Of Boolean)
        Public Property PoSPedidosSugerenciaStock As Nullable(Of Boolean)
        Public Property PoSReportesSucursales As Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesConsulta As Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesEdicion As Nullable(Of Boolean)
        Public Property PoSSucursalesConsulta As Nullable(Of Boolean)
        Public Property PoSSucursalesEdicion As Nullable(Of Boolean)
        Public Property PoSUsuariosConsulta As Nullable(Of Boolean)
        Public Property PoSUsuariosEdicion As Nullable(Of Boolean)
        Public Property PoSProductosConsulta As Nullable(Of Boolean)
        Public Property PoSProductosEdicion As Nullable(Of Boolean)
        Public Property PoSSAPInvoiceReenviar As Nullable(Of Boolean)
        Public Property PoSSAPDeliveryNoteAbiertos As Nullable(Of Boolean)
        Public Property PoSSAPInvoiceAbiertos As Nullable(Of Boolean)
        Public Property PoSSync As Nullable(Of Boolean)
        Public Property PoSPuntosPorProducto As Nullable(Of Boolean)
        Public Property PoSPuntosPromocionesConsulta As Nullable(Of Boolean)
        Public Property PoSPuntosPromocionesEdicion As Nullable(Of Boolean)
        Public Property PoSUsuariosFidelidad As Nullable(Of Boolean)
        ''' <summary>
        ''' These two flags lack the PoS prefix but have the same three-state type as the others.
        ''' </summary>
        Public Property Configuracion As Nullable(Of Boolean)
        Public Property Usuarios As Nullable(Of Boolean)
        ''' <summary>
        ''' These are the same audit fields the other two classes carry, except that FechaCreacion
        ''' is declared near the top of this class.
        ''' </summary>
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' A link record that pairs one user with one profile through two Integer ids. Nothing here
    ''' checks that either id exists or that a pair is unique, so duplicate pairs pass through
    ''' unchanged.
    ''' </summary>
    Public Class UsuarioPerfilSyncModel
        Public Property IdUsuarioPerfil As Integer
        Public Property IdUsuario As Integer
        Public Property IdPerfil As Integer
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
    End Class

End Namespace
