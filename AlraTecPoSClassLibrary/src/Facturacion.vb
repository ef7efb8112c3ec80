''' <summary>
''' Holds both keys, IdFactura and IdVenta, and both objects; nothing here keeps the keys matched to
''' the Factura and Venta objects, so callers must set them together.
''' </summary>
Public Class FacturaVenta
    Public Property IdFacturaVenta As String
    Public Property IdFactura As String
    Public Property IdVenta As Integer
    Public Property Ticket As String
    Public Property IdTipoPagoFiltro As String
    ''' <summary>
    ''' Nullable, so Nothing means no value was recorded, distinct from False or zero.
    ''' </summary>
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)
    ''' <summary>
    ''' Overridable lets a derived class replace these getters and setters.
    ''' </summary>
    Public Overridable Property Factura As Factura
    Public Overridable Property Venta As Venta
End Class

Public Class FacturaConProblema
    Public Property IdFactura As String
    Public Property IdTipoFactura As String
    Public Property Fecha As DateTime
    Public Property Folio As String
    Public Property IdSucursal As String
    Public Property LugarExpedicion As String
    Public Property IdCliente As String
    Public Property ReceptorRazonSocial As String
    Public Property ReceptorRFC As String
    Public Property XMLFile As String
    Public Property UUID As String
    ''' <summary>
    ''' Unlike Fecha, this date is Nullable, so a record may lack it.
    ''' </summary>
    Public Property FechaTimbrado As Nullable(Of DateTime)
    Public Property SelloCFD As String
    Public Property AcuseCancelacion As String
    Public Property AcuseConsultaEstatus As String
    Public Property ErrorTimbrado As String
    ''' <summary>
    ''' The _Nuevo properties pair with XMLFile, UUID, FechaTimbrado, SelloCFD and LugarExpedicion,
    ''' holding a second value beside each.
    ''' </summary>
    Public Property XMLFile_Nuevo As String
    Public Property UUID_Nuevo As String
    Public Property FechaTimbrado_Nuevo As Nullable(Of DateTime)
    Public Property SelloCFD_Nuevo As String
    Public Property LugarExpedicion_Nuevo As String
End Class
