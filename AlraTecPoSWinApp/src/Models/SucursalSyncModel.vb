' Flat property bag for one record keyed by the string IdSucursal. It holds address parts, contact
' fields, map position, ordering values and audit stamps. There are no methods, so any defaulting
' or validation happens wherever instances are filled or read.
Namespace Models
    Public Class SucursalSyncModel
        Public Property IdSucursal As String
        Public Property Nombre As String
        Public Property IdConcesion As String
        Public Property ConcesionTxt As String
        Public Property IdAlmacen As String
        Public Property IdStatus As String
        Public Property IdTipoSucursal As String
        Public Property IdRutaConfiguracion As String
        ''' <summary>
        ''' The three orderings are nullable, so a missing position stays Nothing instead of sorting
        ''' as zero.
        ''' </summary>
        Public Property Orden As Integer?
        Public Property OrdenRuta As Integer?
        Public Property OrdenWeb As Integer?
        Public Property PedidoColumnIndex As String
        ''' <summary>
        ''' Ticket is a plain Integer that starts at zero, while TicketCodigo is a separate
        ''' free-text string.
        ''' </summary>
        Public Property Ticket As Integer
        Public Property TicketCodigo As String
        Public Property Domicilio As String
        Public Property Calle As String
        Public Property NumeroInterior As String
        Public Property IdColonia As String
        Public Property CodigoPostal As String
        Public Property IdMunicipio As String
        Public Property IdEstado As String
        Public Property IdPais As String
        Public Property NumeroExterior As String
        Public Property Telefono1 As String
        Public Property Telefono2 As String
        Public Property HorarioTxt As String
        Public Property IdZona As String
        ''' <summary>
        ''' Lat, Lng and Zoom are nullable, so a record without map data is distinguishable from one
        ''' placed at 0,0.
        ''' </summary>
        Public Property Lat As Double?
        Public Property Lng As Double?
        Public Property Zoom As Integer?
        Public Property ColorHEX As String
        ''' <summary>
        ''' Nullable Boolean, so it has three states: True, False and Nothing when unset.
        ''' </summary>
        Public Property VentaMovil As Boolean?
        Public Property PalabraClave1 As String
        Public Property PalabraClave2 As String
        Public Property Email As String
        Public Property EmailPassword As String
        Public Property EmailFacturas As String
        ''' <summary>
        ''' Unlike the edit date, this is a non-nullable Date and always holds a value, the Date
        ''' default if never set.
        ''' </summary>
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
End Namespace
