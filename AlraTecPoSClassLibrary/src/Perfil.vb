''' <summary>
''' Perfil holds one named profile: a long set of Nullable(Of Boolean) flags grouped by name prefix
''' (Almacen, PoS, Prod, plus a few general ones), creation and edit audit fields, and a collection
''' of linked UsuarioPerfil objects. The class has no logic beyond its constructor, so any meaning
''' given to the flags comes from the code that reads them. Every flag is tri-state (True, False or
''' Nothing), so each reader has to decide how Nothing is treated.
''' </summary>
Public Class Perfil
    ''' <summary>
    ''' Starts UsuarioPerfil as an empty HashSet, so a new instance can have links added without a
    ''' Nothing check. All other properties keep their type defaults: IdPerfil is 0, strings and
    ''' flags are Nothing, and FechaCreacion holds the default Date value.
    ''' </summary>
    Public Sub New()
        Me.UsuarioPerfil = New HashSet(Of UsuarioPerfil)
    End Sub

    Public Property IdPerfil As Integer
    Public Property Nombre As String
    Public Property Descripcion As String
    ''' <summary>
    ''' In Visual Basic, an If test on a flag that is Nothing takes the Else branch, and Not Nothing
    ''' stays Nothing. Reading .Value on Nothing throws InvalidOperationException, while
    ''' GetValueOrDefault() returns False. For example, `If perfil.Administrador Then` skips its
    ''' body for both False and Nothing. The same rules apply to every flag declared below.
    ''' </summary>
    Public Property Administrador As Nullable(Of Boolean)
    Public Property AlmacenEntradaPT As Nullable(Of Boolean)
    Public Property AlmacenVerificacionPT As Nullable(Of Boolean)
    Public Property AlmacenPedidos As Nullable(Of Boolean)
    Public Property AlmacenArmado As Nullable(Of Boolean)
    Public Property AlmacenTraspasoAlmacenDestino As Nullable(Of Boolean)
    Public Property AlmacenTraspasoAlmacenDestinoConsulta As Nullable(Of Boolean)
    Public Property AlmacenMovimientosEntradaPT As Nullable(Of Boolean)
    Public Property AlmacenMovimientosTraspasoAlmacenDestino As Nullable(Of Boolean)
    Public Property AlmacenInventario As Nullable(Of Boolean)
    Public Property AlmacenDevolucion As Nullable(Of Boolean)
    Public Property AlmacenDevolucionConsulta As Nullable(Of Boolean)
    Public Property AlmacenSalidas As Nullable(Of Boolean)
    Public Property AlmacenImpresionEtiquetas As Nullable(Of Boolean)
    Public Property AlmacenConsultas As Nullable(Of Boolean)
    Public Property PoSCaja As Nullable(Of Boolean)
    Public Property PoSFacturacion As Nullable(Of Boolean)
    Public Property PoSClientes As Nullable(Of Boolean)
    Public Property PoSVentas As Nullable(Of Boolean)
    Public Property PoSTraspasoRecepcion As Nullable(Of Boolean)
    Public Property PoSInventario As Nullable(Of Boolean)
    Public Property PoSExistencias As Nullable(Of Boolean)
    Public Property PoSConfig As Nullable(Of Boolean)
    Public Property PoSSync As Nullable(Of Boolean)
    Public Property ProdPlanProduccionNuevo As Nullable(Of Boolean)
    Public Property ProdPlanProduccion As Nullable(Of Boolean)
    Public Property ProdPlanProduccionConsulta As Nullable(Of Boolean)
    Public Property ProdPlanProduccionAutorizacion As Nullable(Of Boolean)
    Public Property ProdPlanAutorizacionPantalla As Nullable(Of Boolean)
    Public Property ProdEmpaque As Nullable(Of Boolean)
    Public Property ProdPanificacion As Nullable(Of Boolean)
    Public Property ProdPanificacionReposteria As Nullable(Of Boolean)
    Public Property ProdPanificacionL3 As Nullable(Of Boolean)
    Public Property ProdPanificacionCerrar As Nullable(Of Boolean)
    Public Property ProdPanificacionExistencias As Nullable(Of Boolean)
    Public Property ProdPanificacionPantalla As Nullable(Of Boolean)
    Public Property Configuracion As Nullable(Of Boolean)
    Public Property Usuarios As Nullable(Of Boolean)
    ''' <summary>
    ''' FechaCreacion is a plain Date, so it always holds a value, the type default if never
    ''' assigned. FechaEdicion, by contrast, is Nullable and can be Nothing when no edit date was
    ''' set.
    ''' </summary>
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    ''' <summary>
    ''' These flags use the same Nullable(Of Boolean) type as the ones above. Their place after the
    ''' audit fields changes nothing about how they behave.
    ''' </summary>
    Public Property PoSCierreCaja As Nullable(Of Boolean)
    Public Property PoSTraspasoSucursalNuevo As Nullable(Of Boolean)
    Public Property PoSTraspasoSucursalAutorizacion As Nullable(Of Boolean)
    Public Property PoSBaja As Nullable(Of Boolean)
    Public Property PoSReportesSucursales As Nullable(Of Boolean)
    Public Property PoSFacturacionGlobal As Nullable(Of Boolean)
    Public Property PoSProductosConsulta As Nullable(Of Boolean)
    Public Property PoSProductosEdicion As Nullable(Of Boolean)
    Public Property PoSUsuariosConsulta As Nullable(Of Boolean)
    Public Property PoSUsuariosEdicion As Nullable(Of Boolean)
    Public Property PoSListaPreciosConsulta As Nullable(Of Boolean)
    Public Property PoSListaPreciosEdicion As Nullable(Of Boolean)
    Public Property PoSPromocionesConsulta As Nullable(Of Boolean)
    Public Property PoSPromocionesEdicion As Nullable(Of Boolean)
    Public Property PoSSucursalesConsulta As Nullable(Of Boolean)
    Public Property PoSSucursalesEdicion As Nullable(Of Boolean)
    Public Property PoSParametrosGeneralesConsulta As Nullable(Of Boolean)
    Public Property PoSParametrosGeneralesEdicion As Nullable(Of Boolean)
    Public Property PoSFacturacionEmpresarial As Nullable(Of Boolean)
    Public Property PoSAlta As Nullable(Of Boolean)
    Public Property PoSVentasCancelacion As Nullable(Of Boolean)
    Public Property PoSTraspasoConsulta As Nullable(Of Boolean)
    Public Property PoSListaPreciosEdicionLista1 As Nullable(Of Boolean)
    Public Property PoSSAPInvoiceReenviar As Nullable(Of Boolean)
    Public Property PoSSAPDeliveryNoteAbiertos As Nullable(Of Boolean)
    Public Property PoSSAPInvoiceAbiertos As Nullable(Of Boolean)
    Public Property PoSCierreCajaCancelacion As Nullable(Of Boolean)
    Public Property PoSVentaEnLinea As Nullable(Of Boolean)
    Public Property PoSPedidos As Nullable(Of Boolean)
    Public Property PoSPedidosEdicion As Nullable(Of Boolean)
    Public Property PoSPedidosAutorizacion As Nullable(Of Boolean)
    Public Property PoSFacturacionPlataformas As Nullable(Of Boolean)
    Public Property PoSPuntosPorProducto As Nullable(Of Boolean)
    Public Property PoSPuntosPromocionesConsulta As Nullable(Of Boolean)
    Public Property PoSPuntosPromocionesEdicion As Nullable(Of Boolean)
    Public Property PoSPedidosSugerenciaStock As Nullable(Of Boolean)
    Public Property PoSUsuariosFidelidad As Nullable(Of Boolean)

    ''' <summary>
    ''' Overridable lets a derived class replace this property. The setter can also swap out the
    ''' HashSet made in the constructor, including for Nothing, so code that takes an instance it
    ''' did not create should not assume the collection exists. While the HashSet is in place,
    ''' adding an instance it already holds leaves a single entry.
    ''' </summary>
    Public Overridable Property UsuarioPerfil As ICollection(Of UsuarioPerfil)

End Class
