' Holds plain data classes with auto-implemented properties and no logic, so nothing checks their
' values and no calls have to come in any order. SucursalModel describes one branch, with address
' fields, an outcome flag and message, and nested lists. AllSucursalSyncModel bundles one list per
' sync record type. SucursalSyncModel is a flat branch record with contact, map and audit fields.
Namespace Models


    ''' <summary>
    ''' Several Id properties sit beside a matching Txt property, so a caller can carry a key and
    ''' its display text together. IdStatus and IdTipoSucursal have no Txt partner.
    ''' </summary>
    Public Class SucursalModel

        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property Nombre As String
        Public Property IdConcesion As String
        Public Property ConcesionTxt As String
        Public Property IdAlmacen As String
        Public Property AlmacenTxt As String
        Public Property IdStatus As String
        Public Property IdTipoSucursal As String

        Public Property Domicilio As String
        Public Property Calle As String
        Public Property NumeroExterior As String
        Public Property NumeroInterior As String
        Public Property IdColonia As String
        Public Property ColoniaTxt As String
        Public Property CodigoPostal As String
        Public Property IdMunicipio As String
        Public Property MunicipioTxt As String
        Public Property IdEstado As String
        Public Property EstadoTxt As String
        Public Property IdPais As String
        Public Property PaisTxt As String

        ''' <summary>
        ''' Ok and Msg carry an outcome with the data. Ok is False on a new instance until something
        ''' sets it.
        ''' </summary>
        Public Property Msg As String
        Public Property Ok As Boolean

        Public Property EmiteFactura As Boolean
        Public Property PedidoColumnIndex As String

        ''' <summary>
        ''' Being Int32?, Orden stays Nothing when unset, which keeps "no order given" apart from an
        ''' order of zero.
        ''' </summary>
        Public Property Orden As Int32?

        ''' <summary>
        ''' These list properties have no initializer, so they are Nothing on a new instance.
        ''' Callers must assign or check them before adding or looping.
        ''' </summary>
        Public Property AllConfiguraciones As List(Of Models.ConfiguracionModel)
        Public Property AllProductos As List(Of Models.ProductoExistenciaModel)
        ''' <summary>
        ''' AllCajas has the same element type as AllProductos.
        ''' </summary>
        Public Property AllCajas As List(Of Models.ProductoExistenciaModel)

        Public Property ConfiguracionPedido As Models.SucursalPedidoModel
    End Class

    ''' <summary>
    ''' Each list starts as Nothing, so an unfilled section cannot be told from an empty one unless
    ''' a caller assigns an empty list.
    ''' </summary>
    Public Class AllSucursalSyncModel
        Public Property AllSucursal As List(Of Models.SucursalSyncModel)
        Public Property AllSucursalCaja As List(Of Models.SucursalCajaSyncModel)
        Public Property AllSucursalConfiguracion As List(Of Models.SucursalConfiguracionSyncModel)
        Public Property AllSucursalPedido As List(Of Models.SucursalPedidoSyncModel)
        Public Property AllSucursalProducto As List(Of Models.SucursalProductoSyncModel)
        Public Property AllTipoSucursal As List(Of Models.TipoSucursalSyncModel)
        Public Property AllTipoZona As List(Of Models.TipoZonaSyncModel)
        Public Property AllTipoConfiguracion As List(Of Models.TipoConfiguracionSyncModel)
    End Class

    ''' <summary>
    ''' Differs from SucursalModel: it keeps address keys without their Txt companions and adds
    ''' route, web ordering, contact, map and audit fields.
    ''' </summary>
    Public Class SucursalSyncModel

        Public Property IdSucursal As String
        Public Property Nombre As String
        Public Property IdConcesion As String
        Public Property ConcesionTxt As String
        Public Property IdAlmacen As String
        Public Property IdStatus As String
        Public Property IdTipoSucursal As String
        Public Property IdRutaConfiguracion As String
        Public Property Orden As Int32?
        Public Property OrdenRuta As Int32?
        Public Property OrdenWeb As Int32?
        Public Property PedidoColumnIndex As String
        Public Property TicketCodigo As String

        Public Property Domicilio As String
        Public Property Calle As String
        Public Property NumeroExterior As String
        Public Property NumeroInterior As String
        Public Property IdColonia As String
        Public Property CodigoPostal As String
        Public Property IdMunicipio As String
        Public Property IdEstado As String
        Public Property IdPais As String
        Public Property Telefono1 As String
        Public Property Telefono2 As String
        Public Property HorarioTxt As String

        Public Property IdZona As String

        ''' <summary>
        ''' Lat, Lng and Zoom are nullable, so a branch with no map position keeps Nothing instead
        ''' of 0.
        ''' </summary>
        Public Property Lat As Double?
        Public Property Lng As Double?
        Public Property Zoom As Int32?

        Public Property ColorHEX As String
        Public Property VentaMovil As Boolean?

        Public Property PalabraClave1 As String
        Public Property PalabraClave2 As String
        Public Property Email As String
        Public Property EmailPassword As String
        Public Property EmailFacturas As String

        ''' <summary>
        ''' FechaCreacion is not nullable, so it reads DateTime.MinValue if never set.
        ''' </summary>
        Public Property FechaCreacion As DateTime
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' FechaEdicion stays Nothing until an edit date is assigned.
        ''' </summary>
        Public Property FechaEdicion As DateTime?
        Public Property UsuarioEdicion As String
    End Class

End Namespace
