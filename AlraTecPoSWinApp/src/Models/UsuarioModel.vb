' Holds a user record as auto-implemented properties with no methods, so any validation or mapping
' happens in the code that fills or reads it. Identity and contact fields come first, then
' branch-related fields stored as strings, then a block of nullable Boolean flags, and finally an
' Ok and Msg pair. Nothing links paired values such as IdStatus and StatusTxt, so setting one
' leaves its partner unchanged.
Namespace Models
Public Class UsuarioModel
    ''' <summary>
    ''' IdUsuario is the only numeric identifier here; it defaults to 0, while the other Id
    ''' properties are strings that default to Nothing.
    ''' </summary>
    Public Property IdUsuario() As Integer
    Public Property Usuario() As String
    Public Property UsuarioTxt() As String
    Public Property NumeroEmpleado() As String
    Public Property Nombre() As String
    Public Property Email() As String
    Public Property Telefono() As String
    Public Property Password() As String
    Public Property IdStatus() As String
    Public Property StatusTxt() As String
    Public Property Activo() As Boolean
    Public Property Token() As String
    Public Property Dispositivo() As String
    Public Property UUID() As String
    Public Property OrdenTxt() As String
    ''' <summary>
    ''' IdSucursal, IdConcesion and IdAlmacen are typed as String, so a numeric comparison needs a
    ''' conversion by the caller; Sucursales is a single string, not a collection.
    ''' </summary>
    Public Property IdSucursal() As String
    Public Property SucursalTxt() As String
    Public Property IdConcesion() As String
    Public Property IdAlmacen() As String
    Public Property Sucursales() As String
    Public Property SucursalesTxt() As String

    ''' <summary>
    ''' Each flag below has three states: True, False, or Nothing when unset; an If test treats
    ''' Nothing as False, and GetValueOrDefault also yields False.
    ''' </summary>
    Public Property Administrador() As System.Nullable(Of Boolean)
    Public Property Configuracion() As System.Nullable(Of Boolean)
    Public Property Usuarios() As System.Nullable(Of Boolean)
    Public Property PoSCaja() As System.Nullable(Of Boolean)
    Public Property PoSCierreCaja() As System.Nullable(Of Boolean)
    Public Property PoSVentas() As System.Nullable(Of Boolean)
    Public Property PoSVentasCancelacion() As System.Nullable(Of Boolean)
    Public Property PoSFacturacion() As System.Nullable(Of Boolean)
    Public Property PoSFacturacionGlobal() As System.Nullable(Of Boolean)
    Public Property PoSFacturacionEmpresarial() As System.Nullable(Of Boolean)
    Public Property PoSClientes() As System.Nullable(Of Boolean)
    Public Property PoSTraspasoRecepcion() As System.Nullable(Of Boolean)
    Public Property PoSTraspasoSucursalNuevo() As System.Nullable(Of Boolean)
    Public Property PoSTraspasoSucursalAutorizacion() As System.Nullable(Of Boolean)
    Public Property PoSAlta() As System.Nullable(Of Boolean)
    Public Property PoSBaja() As System.Nullable(Of Boolean)
    Public Property PoSInventario() As System.Nullable(Of Boolean)
    Public Property PoSExistencias() As System.Nullable(Of Boolean)
    Public Property PoSPromocionesConsulta() As System.Nullable(Of Boolean)
    Public Property PoSPromocionesEdicion() As System.Nullable(Of Boolean)
    Public Property PoSListaPreciosConsulta() As System.Nullable(Of Boolean)
    Public Property PoSListaPreciosEdicion() As System.Nullable(Of Boolean)
    Public Property PoSListaPreciosEdicionLista1() As System.Nullable(Of Boolean)
    Public Property PoSReportesSucursales() As System.Nullable(Of Boolean)
    Public Property PoSParametrosGeneralesConsulta() As System.Nullable(Of Boolean)
    Public Property PoSParametrosGeneralesEdicion() As System.Nullable(Of Boolean)
    Public Property PoSSucursalesConsulta() As System.Nullable(Of Boolean)
    Public Property PoSSucursalesEdicion() As System.Nullable(Of Boolean)
    Public Property PoSUsuariosConsulta() As System.Nullable(Of Boolean)
    Public Property PoSUsuariosEdicion() As System.Nullable(Of Boolean)
    Public Property PoSProductosConsulta() As System.Nullable(Of Boolean)
    Public Property PoSProductosEdicion() As System.Nullable(Of Boolean)
    Public Property PoSSync() As System.Nullable(Of Boolean)

    ''' <summary>
    ''' Ok is a plain Boolean that starts False, and Msg stays Nothing until assigned.
    ''' </summary>
    Public Property Ok() As Boolean
    Public Property Msg() As String
End Class
End Namespace
