' Holds forty-five catalog lists in one object, so a single value can carry every catalog at once.
' All of them except AllVersion share the item type CatalogoSyncModel, so code that walks these
' lists can treat them alike apart from that one. No property has an initializer, so each list is
' Nothing until something assigns it, and readers should test for Nothing before iterating. The
' class has no logic of its own: filling and reading the lists is left to the code that uses it.
Namespace Models
Public Class AllCatalogosSyncModel
    ''' <summary>
    ''' This is an auto-property with no default, so a new instance returns Nothing here rather than
    ''' an empty list, and the same holds for every list below.
    ''' </summary>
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
    Public Property AllStatusVentaWeb As List(Of CatalogoSyncModel)
    ''' <summary>
    ''' The SAT-prefixed lists through AllSATUsoCFDI use the same item type as the Tipo lists, so
    ''' only the prefix sets them apart.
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
    ''' <summary>
    ''' This is the only list whose items are VersionSyncModel instead of CatalogoSyncModel, so
    ''' generic handling of the catalog lists must treat it separately.
    ''' </summary>
    Public Property AllVersion As List(Of VersionSyncModel)
    Public Property AllTipoTemporada As List(Of CatalogoSyncModel)
    Public Property AllTipoNivelPedido As List(Of CatalogoSyncModel)
    Public Property AllTipoPlataforma As List(Of CatalogoSyncModel)
    Public Property AllStockSugeridoCalendario As List(Of CatalogoSyncModel)
    Public Property AllSATPeriodicidad As List(Of CatalogoSyncModel)
    Public Property AllSATMeses As List(Of CatalogoSyncModel)
    Public Property AllAvisos As List(Of CatalogoSyncModel)
End Class
End Namespace
