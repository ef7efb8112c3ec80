' Holds one record as a flat set of auto-implemented properties, with no methods, constructor or
' validation, so each value is whatever the caller assigns. Until then, String and List members
' are Nothing, Integer members are 0, Boolean members are False, and the nullable flags are
' Nothing. Identifiers, display texts, a list of SucursalModel entries, many three-state flags and
' a closing Ok/Msg pair all travel together in one object.
Namespace Models
    Public Class UsuarioModel

        ''' <summary>
        ''' IdUsuario is the only Integer identifier. IdStatus, IdSucursal, IdConcesion, IdAlmacen
        ''' and IdTipoSucursal are Strings, so comparing them with IdUsuario or with numbers needs
        ''' an explicit conversion.
        ''' </summary>
        Public Property IdUsuario As Integer
        Public Property Usuario As String
        Public Property UsuarioTxt As String
        Public Property NumeroEmpleado As String
        Public Property Nombre As String
        Public Property Email As String
        Public Property Telefono As String
        Public Property Password As String
        ''' <summary>
        ''' Nothing links IdStatus with StatusTxt, or Activo with either of them, so each must be
        ''' set on its own. Activo is a plain Boolean, so it reads False until assigned.
        ''' </summary>
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property Activo As Boolean
        Public Property Token As String
        Public Property Dispositivo As String
        Public Property UUID As String
        Public Property OrdenTxt As String
        ''' <summary>
        ''' Each Id/Txt pair (sucursal, concesion, almacen) consists of two independent strings.
        ''' Changing an Id does not update its Txt.
        ''' </summary>
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdConcesion As String
        Public Property ConcesionTxt As String
        Public Property IdAlmacen As String
        Public Property AlmacenTxt As String
        Public Property IdTipoSucursal As String
        ''' <summary>
        ''' Sucursales, SucursalesTxt and SucursalesTxt2 are single strings, while AllSucursales and
        ''' AllIdSucursales are lists. The class does not keep these forms consistent, so code that
        ''' reads one form cannot assume another was filled.
        ''' </summary>
        Public Property Sucursales As String
        Public Property SucursalesTxt As String
        Public Property SucursalesTxt2 As String
        ''' <summary>
        ''' Neither list has an initializer, so each is Nothing until assigned. Iterating or calling
        ''' Add on it without a check throws NullReferenceException.
        ''' </summary>
        Public Property AllSucursales As List(Of SucursalModel)
        Public Property AllIdSucursales As List(Of String)
        ''' <summary>
        ''' From here down, each flag has three states: True, False or Nothing. Nothing is not
        ''' False: an expression such as Administrador = False yields Nothing when the flag is
        ''' unset. Use HasValue or GetValueOrDefault wherever an unset flag must count as a definite
        ''' answer.
        ''' </summary>
        Public Property Administrador As System.Nullable(Of Boolean)
        Public Property Configuracion As System.Nullable(Of Boolean)
        Public Property Usuarios As System.Nullable(Of Boolean)
        Public Property PoSCaja As System.Nullable(Of Boolean)
        Public Property PoSCierreCaja As System.Nullable(Of Boolean)
        Public Property PoSCierreCajaCancelacion As System.Nullable(Of Boolean)
        Public Property PoSVentas As System.Nullable(Of Boolean)
        Public Property PoSVentasCancelacion As System.Nullable(Of Boolean)
        Public Property PoSFacturacion As System.Nullable(Of Boolean)
        Public Property PoSFacturacionGlobal As System.Nullable(Of Boolean)
        Public Property PoSFacturacionEmpresarial As System.Nullable(Of Boolean)
        Public Property PoSFacturacionPlataformas As System.Nullable(Of Boolean)
        Public Property PoSClientes As System.Nullable(Of Boolean)
        Public Property PoSTraspasoRecepcion As System.Nullable(Of Boolean)
        Public Property PoSTraspasoSucursalNuevo As System.Nullable(Of Boolean)
        Public Property PoSTraspasoSucursalAutorizacion As System.Nullable(Of Boolean)
        Public Property PoSTraspasoConsulta As System.Nullable(Of Boolean)
        Public Property PoSAlta As System.Nullable(Of Boolean)
        Public Property PoSBaja As System.Nullable(Of Boolean)
        Public Property PoSInventario As System.Nullable(Of Boolean)
        Public Property PoSExistencias As System.Nullable(Of Boolean)
        Public Property PoSPromocionesConsulta As System.Nullable(Of Boolean)
        Public Property PoSPromocionesEdicion As System.Nullable(Of Boolean)
        Public Property PoSListaPreciosConsulta As System.Nullable(Of Boolean)
        Public Property PoSListaPreciosEdicion As System.Nullable(Of Boolean)
        Public Property PoSListaPreciosEdicionLista1 As System.Nullable(Of Boolean)
        Public Property PoSPedidos As System.Nullable(Of Boolean)
        Public Property PoSPedidosEdicion As System.Nullable(Of Boolean)
        Public Property PoSPedidosAutorizacion As System.Nullable(Of Boolean)
        Public Property PoSPedidosSugerenciaStock As System.Nullable(Of Boolean)
        Public Property PoSReportesSucursales As System.Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesConsulta As System.Nullable(Of Boolean)
        Public Property PoSParametrosGeneralesEdicion As System.Nullable(Of Boolean)
        Public Property PoSSucursalesConsulta As System.Nullable(Of Boolean)
        Public Property PoSSucursalesEdicion As System.Nullable(Of Boolean)
        Public Property PoSUsuariosConsulta As System.Nullable(Of Boolean)
        Public Property PoSUsuariosEdicion As System.Nullable(Of Boolean)
        Public Property PoSProductosConsulta As System.Nullable(Of Boolean)
        Public Property PoSProductosEdicion As System.Nullable(Of Boolean)
        Public Property PoSSAPInvoiceReenviar As System.Nullable(Of Boolean)
        Public Property PoSSAPDeliveryNoteAbiertos As System.Nullable(Of Boolean)
        Public Property PoSSAPInvoiceAbiertos As System.Nullable(Of Boolean)
        Public Property PoSVentaEnLinea As System.Nullable(Of Boolean)
        Public Property PoSSync As System.Nullable(Of Boolean)
        Public Property PoSPuntosPorProducto As System.Nullable(Of Boolean)
        Public Property PoSPuntosPromocionesConsulta As System.Nullable(Of Boolean)
        Public Property PoSPuntosPromocionesEdicion As System.Nullable(Of Boolean)
        ''' <summary>
        ''' Boolean? is shorthand for the same Nullable(Of Boolean) type, so this flag behaves
        ''' exactly like the ones above it.
        ''' </summary>
        Public Property PoSUsuariosFidelidad As Boolean?
        ''' <summary>
        ''' Ok is a plain Boolean, so an instance on which it is never set reports False. Msg stays
        ''' Nothing unless it is assigned.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String
    End Class
End Namespace
