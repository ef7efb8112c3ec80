' Holds the data for saving one user: identity, contact and password fields, status and branch
' values with their display text, branch lists, device details, and a long set of nullable Boolean
' flags. The class has no logic: every property is an auto-property with no initializer, so
' reference-typed and Nullable ones start as Nothing.
Namespace Models
Public Class UsuarioSaveModel

    ''' <summary>
    ''' Integer, so a value that is never set reads as 0 rather than Nothing.
    ''' </summary>
    Public Property IdUsuario As Integer
    Public Property Usuario As String
    Public Property UsuarioTxt As String
    Public Property NumeroEmpleado As String
    Public Property Nombre As String
    Public Property Email As String
    Public Property Telefono As String
    Public Property Password As String

    Public Property Solicitante As String

    ''' <summary>
    ''' Stored as a String, like IdSucursal, and paired with a separate text property that this
    ''' class does not keep in step.
    ''' </summary>
    Public Property IdStatus As String

    Public Property StatusTxt As String

    Public Property IdSucursal As String

    Public Property SucursalTxt As String

    ''' <summary>
    ''' A plain Boolean, so leaving it unset means False, unlike the Nullable(Of Boolean) flags
    ''' below, which can also be Nothing.
    ''' </summary>
    Public Property Activo As Boolean

    Public Property Sucursales As String

    ''' <summary>
    ''' Sucursales, AllSucursales and AllIdSucursales hold branch data in three independent shapes,
    ''' and nothing here links them, so any of them may be Nothing or disagree with the others.
    ''' </summary>
    Public Property AllSucursales As List(Of SucursalModel)

    Public Property AllIdSucursales As List(Of String)

    Public Property Token As String

    Public Property Dispositivo As String

    Public Property UUID As String

    Public Property OrdenTxt As String

    ''' <summary>
    ''' From here to the end of the class, each flag has three states: True, False, or Nothing when
    ''' no value was given. Check HasValue or use GetValueOrDefault before treating Nothing as
    ''' False.
    ''' </summary>
    Public Property Administrador As Nullable(Of Boolean)

    Public Property Configuracion As Nullable(Of Boolean)

    Public Property Usuarios As Nullable(Of Boolean)

    Public Property PoSCaja As Nullable(Of Boolean)

    Public Property PoSCierreCaja As Nullable(Of Boolean)

    Public Property PoSCierreCajaCancelacion As Nullable(Of Boolean)

    Public Property PoSVentas As Nullable(Of Boolean)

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

    Public Property PoSVentaEnLinea As Nullable(Of Boolean)

    Public Property PoSSync As Nullable(Of Boolean)

    Public Property PoSPuntosPorProducto As Nullable(Of Boolean)
    Public Property PoSPuntosPromocionesConsulta As Nullable(Of Boolean)
    Public Property PoSPuntosPromocionesEdicion As Nullable(Of Boolean)
    ''' <summary>
    ''' Adding another flag only needs one more Nullable(Of Boolean) property here, because this
    ''' class has no code that lists its flags.
    ''' </summary>
    Public Property PoSUsuariosFidelidad As Nullable(Of Boolean)
End Class
End Namespace
