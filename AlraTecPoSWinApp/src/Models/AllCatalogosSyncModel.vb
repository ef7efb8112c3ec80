' What the Web API's sync/getAllCatalogos route sends, with the members the WinApp reads (same JSON names).
Namespace Models
    ''' <summary>
    ''' Every list here uses the one row type CatalogoSyncModel, so each row has members for all
    ''' catalogs, and which of them a given catalog fills is up to the sender. A list property is
    ''' Nothing until it is set, so code that loops over these lists should check for Nothing first.
    ''' </summary>
    Public Class AllCatalogosSyncModel
        Public Property AllTipoAlmacen As List(Of CatalogoSyncModel)
        Public Property AllTipoAlta As List(Of CatalogoSyncModel)
        Public Property AllTipoBaja As List(Of CatalogoSyncModel)
        Public Property AllTipoCatProdSeg As List(Of CatalogoSyncModel)
        Public Property AllTipoCompraDescuento As List(Of CatalogoSyncModel)
        Public Property AllTipoConfiguracion As List(Of CatalogoSyncModel)
        Public Property AllTipoDevolucion As List(Of CatalogoSyncModel)
        Public Property AllTipoDevolucionCategoria As List(Of CatalogoSyncModel)
        Public Property AllTipoFactura As List(Of CatalogoSyncModel)
        Public Property AllTipoFrecuencia As List(Of CatalogoSyncModel)
        Public Property AllTipoInventario As List(Of CatalogoSyncModel)
        Public Property AllTipoLineaEmpaque As List(Of CatalogoSyncModel)
        Public Property AllTipoLineaPanificacion As List(Of CatalogoSyncModel)
        Public Property AllTipoSegmento As List(Of CatalogoSyncModel)
        Public Property AllTipoMovimiento As List(Of CatalogoSyncModel)
        Public Property AllTipoPago As List(Of CatalogoSyncModel)
        Public Property AllTipoPedido As List(Of CatalogoSyncModel)
        Public Property AllTipoProceso As List(Of CatalogoSyncModel)
        Public Property AllTipoPromocion As List(Of CatalogoSyncModel)
        Public Property AllTipoPublico As List(Of CatalogoSyncModel)
        Public Property AllTipoRuta As List(Of CatalogoSyncModel)
        Public Property AllTipoSabor As List(Of CatalogoSyncModel)
        Public Property AllTipoSucursal As List(Of CatalogoSyncModel)
        Public Property AllTipoTamano As List(Of CatalogoSyncModel)
        Public Property AllTipoTurno As List(Of CatalogoSyncModel)
        Public Property AllTipoVenta As List(Of CatalogoSyncModel)
        Public Property AllTipoZona As List(Of CatalogoSyncModel)
        ''' <summary>
        ''' The AllSAT* lists share the row type of the AllTipo* lists, but their keys sit in
        ''' members such as IdFormaPago, IdImpuesto, IdClaveProdServicio or IdUsoCFDI rather than in
        ''' IdTipo* names.
        ''' </summary>
        Public Property AllSATFormaPago As List(Of CatalogoSyncModel)
        Public Property AllSATImpuesto As List(Of CatalogoSyncModel)
        Public Property AllSATMetodoPago As List(Of CatalogoSyncModel)
        Public Property AllSATMoneda As List(Of CatalogoSyncModel)
        Public Property AllSATProductoServicio As List(Of CatalogoSyncModel)
        Public Property AllSATRegimenFiscal As List(Of CatalogoSyncModel)
        Public Property AllSATTipoComprobante As List(Of CatalogoSyncModel)
        Public Property AllSATUnidad As List(Of CatalogoSyncModel)
        Public Property AllSATUsoCFDI As List(Of CatalogoSyncModel)
    End Class

    ''' <summary>
    ''' One row shape for all the catalogs: the Id member named after a catalog is its key, and
    ''' Nombre and Orden are the shared text and sort position. String members are Nothing when
    ''' unset, while Integer and Boolean members fall back to 0 and False, so an unset Orden looks
    ''' the same as a real 0.
    ''' </summary>
    Public Class CatalogoSyncModel
        Public Property Nombre As String
        Public Property Orden As Integer
        Public Property IdStatus As String
        Public Property IdTipoAlmacen As String
        Public Property IdTipoAlta As String
        Public Property IdTipoBaja As String
        Public Property IdTipoCatProdSeg As String
        Public Property IdTipoCompraDescuento As String
        Public Property IdTipoConfiguracion As String
        Public Property IdTipoFactura As String
        Public Property IdTipoFrecuencia As String
        Public Property IdTipoInventario As String
        ''' <summary>
        ''' Some keys break the IdTipo* pattern: IdLineaEmpaque and IdLineaPanificacion here, and
        ''' IdSabor, IdTamano and IdZona below. Code that maps a catalog list to its key member must
        ''' use these exact names, because they match the JSON names.
        ''' </summary>
        Public Property IdLineaEmpaque As String
        Public Property IdLineaPanificacion As String
        Public Property IdTipoSegmento As String
        Public Property IdTipoMovimiento As String
        Public Property IdTipoPago As String
        Public Property NombreTicket As String
        ''' <summary>
        ''' MostrarTerminacionTicket is a plain Boolean, so a row that does not set it reads as
        ''' False.
        ''' </summary>
        Public Property MostrarTerminacionTicket As Boolean
        Public Property IdTipoPedido As String
        Public Property IdTipoProceso As String
        Public Property IdTipoPromocion As String
        Public Property IdTipoPublico As String
        Public Property IdTipoRuta As String
        Public Property IdSabor As String
        Public Property IdTipoSucursal As String
        Public Property IdTamano As String
        Public Property IdTipoTurno As String
        Public Property IdTipoVenta As String
        Public Property IdZona As String
        Public Property IdMetodoPago As String
        Public Property IdMoneda As String
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property IdUsoCFDI As String
        Public Property IdFormaPago As String
        Public Property IdImpuesto As String
        Public Property IdRegimenFiscal As String
        Public Property IdTipoComprobante As String
        ''' <summary>
        ''' AplicaPersonaFisica and AplicaPersonaMoral are plain Booleans, so a row that sets
        ''' neither reads as False for both.
        ''' </summary>
        Public Property AplicaPersonaFisica As Boolean
        Public Property AplicaPersonaMoral As Boolean
        Public Property IdTipoDevolucion As String
        Public Property IdTipoDevolucionCategoria As String
        Public Property UsaDefecto As Boolean
        Public Property IdAlmacenDevolucion As String
        ''' <summary>
        ''' OrdenFactura and ValeEmpresarial are nullable, unlike Orden and the other Booleans, so
        ''' an unset value (Nothing) can be told apart from 0 or False. Reading .Value without first
        ''' checking HasValue throws on such rows.
        ''' </summary>
        Public Property OrdenFactura As Integer?
        Public Property ValeEmpresarial As Boolean?
    End Class
End Namespace
