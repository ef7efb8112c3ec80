' What the Web API's sync/getAllUsuarios route sends, with the members the WinApp reads (same JSON names).
Namespace Models
    ''' <summary>
    ''' Users, profiles and link rows. Each UsuarioPerfilSyncModel pairs an IdUsuario with an
    ''' IdPerfil, and nothing here limits how many profiles a user has or how many users a profile
    ''' has.
    ''' </summary>
    Public Class AllUsuariosSyncModel
        Public Property AllUsuarios As List(Of UsuarioSyncModel)
        Public Property AllPerfiles As List(Of PerfilSyncModel)
        Public Property AllUsuarioPerfil As List(Of UsuarioPerfilSyncModel)
    End Class

    Public Class UsuarioSyncModel
        Public Property IdUsuario As Integer
        ''' <summary>
        ''' Usuario1 keeps this exact name because it has to match the JSON name the route sends.
        ''' </summary>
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
        Public Property IdStatus As String
        ''' <summary>
        ''' Sucursales is a single String rather than a list, so any split into separate branches
        ''' happens where it is read.
        ''' </summary>
        Public Property Sucursales As String
    End Class

    ''' <summary>
    ''' Every permission flag is a Nullable(Of Boolean). Reading one with GetValueOrDefault() treats
    ''' Nothing as False, while .Value throws when the flag is unset.
    ''' </summary>
    Public Class PerfilSyncModel
        Public Property IdPerfil As Integer
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Administrador As Nullable(Of Boolean)
        Public Property PoSCaja As Nullable(Of Boolean)
        Public Property PoSCierreCaja As Nullable(Of Boolean)
        Public Property PoSVentas As Nullable(Of Boolean)
        Public Property PoSVentasCancelacion As Nullable(Of Boolean)
        Public Property PoSFacturacion As Nullable(Of Boolean)
        Public Property PoSFacturacionGlobal As Nullable(Of Boolean)
        Public Property PoSFacturacionEmpresarial As Nullable(Of Boolean)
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
        Public Property PoSReportesSucursales As Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesConsulta As Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesEdicion As Nullable(Of Boolean)
        Public Property PoSSucursalesConsulta As Nullable(Of Boolean)
        Public Property PoSSucursalesEdicion As Nullable(Of Boolean)
        Public Property PoSUsuariosConsulta As Nullable(Of Boolean)
        Public Property PoSUsuariosEdicion As Nullable(Of Boolean)
        Public Property PoSProductosConsulta As Nullable(Of Boolean)
        Public Property PoSProductosEdicion As Nullable(Of Boolean)
        Public Property PoSSync As Nullable(Of Boolean)
        Public Property Configuracion As Nullable(Of Boolean)
        Public Property Usuarios As Nullable(Of Boolean)
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Nullable(Of DateTime)
        Public Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' One link row per user and profile pair. Its Integer keys match UsuarioSyncModel.IdUsuario
    ''' and PerfilSyncModel.IdPerfil.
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
