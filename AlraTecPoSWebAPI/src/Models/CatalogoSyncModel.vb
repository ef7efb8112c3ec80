' Holds one flat set of auto-implemented properties and no behavior, so an instance can fill only
' the fields that apply to it and leave the rest at their defaults. String and Nullable fields
' default to Nothing. Plain Boolean and Integer fields default to False and 0, so on those an
' unset value looks the same as a real one.
Namespace Models
    Public Class CatalogoSyncModel
        Public Property Nombre As String
        ''' <summary>
        ''' Plain Integer, so an unset value reads as 0, unlike OrdenFactura below, which stays
        ''' Nothing when not assigned.
        ''' </summary>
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
        Public Property IdLineaEmpaque As String
        Public Property IdLineaPanificacion As String
        Public Property IdTipoSegmento As String
        Public Property IdTipoMovimiento As String
        Public Property IdTipoPago As String
        Public Property NombreTicket As String
        ''' <summary>
        ''' Non-nullable, so it reads False until set; the same holds for AplicaPersonaFisica,
        ''' AplicaPersonaMoral and UsaDefecto.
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
        Public Property IdStatusVentaWeb As String
        ''' <summary>
        ''' Nullable, so an absent coordinate stays Nothing instead of becoming 0.0; Lng and Zoom
        ''' behave the same way.
        ''' </summary>
        Public Property Lat As Nullable(Of Double)
        Public Property Lng As Nullable(Of Double)
        Public Property Zoom As Nullable(Of Double)
        Public Property IdMetodoPago As String
        Public Property IdMoneda As String
        Public Property IdClaveProdServicio As String
        Public Property IdClaveUnidad As String
        Public Property IdUsoCFDI As String
        Public Property IdFormaPago As String
        Public Property IdImpuesto As String
        Public Property IdRegimenFiscal As String
        Public Property IdTipoComprobante As String
        Public Property AplicaPersonaFisica As Boolean
        Public Property AplicaPersonaMoral As Boolean
        Public Property IdTipoDevolucion As String
        Public Property IdTipoDevolucionCategoria As String
        Public Property UsaDefecto As Boolean
        Public Property IdAlmacenDevolucion As String
        ''' <summary>
        ''' Integer? keeps Nothing distinct from 0, which the plain Integer Orden cannot do.
        ''' </summary>
        Public Property OrdenFactura As Integer?
        ''' <summary>
        ''' Three-state flags holding Nothing, True or False, so code that reads them must handle
        ''' Nothing, for example with GetValueOrDefault(); Cupon and PublicoGeneral work the same
        ''' way.
        ''' </summary>
        Public Property ValeEmpresarial As Boolean?
        Public Property Cupon As Boolean?
        Public Property PublicoGeneral As Boolean?
        Public Property Detalle As String
        Public Property IdTipoTemporada As String
        Public Property IdTipoNivelPedido As String
        Public Property IdTipoPlataforma As String
        Public Property RazonSocial As String
        Public Property RFC As String
        Public Property IdPais As String
        Public Property IdEstado As String
        Public Property IdMunicipio As String
        Public Property Direccion As String
        Public Property NumeroExterior As String
        Public Property NumeroInterior As String
        Public Property IdColonia As String
        Public Property CodigoPostal As String
        Public Property Email As String
        Public Property Email2 As String
        Public Property Telefono1 As String
        Public Property Telefono2 As String
        Public Property IdCliente As String
        ''' <summary>
        ''' Nullable Double, so a missing commission stays Nothing rather than 0; ComisionCV behaves
        ''' the same.
        ''' </summary>
        Public Property ComisionPT As Nullable(Of Double)
        Public Property ComisionCV As Nullable(Of Double)
        Public Property IdStockSugeridoCalendario As String
        Public Property Comentarios As String
        ''' <summary>
        ''' Nullable DateTime keeps an unset date as Nothing instead of DateTime.MinValue;
        ''' FechaFinal behaves the same.
        ''' </summary>
        Public Property FechaInicial As Nullable(Of DateTime)
        Public Property FechaFinal As Nullable(Of DateTime)
        Public Property IdPeriodicidad As String
        Public Property IdMeses As String

        ' Sync Avisos
        Public Property IdAviso As String
        ''' <summary>
        ''' Texto, like IdAviso above it, is a String that stays Nothing until assigned, so readers
        ''' should check for Nothing before using it.
        ''' </summary>
        Public Property Texto As String

    End Class
End Namespace
