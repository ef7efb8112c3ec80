''' <summary>
''' Holds a batch of client records for synchronization in one object, whose AllCliente list wraps
''' ClienteSyncModel items; ClienteSyncModel is a flat record of identity, address, contact, audit
''' and sync fields.
''' </summary>
Public Class AllClienteSyncModel
    ''' <summary>
    ''' This list is not initialized here, so it is Nothing until a caller assigns one.
    ''' </summary>
    Public Property AllCliente As List(Of ClienteSyncModel)
End Class

Public Class ClienteSyncModel
    Public Property IdCliente As String
    Public Property IdClienteGestor As String
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property Colonia As String
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property IdMunicipio As String
    Public Property IdEstado As String
    Public Property IdPais As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property Email As String
    Public Property Email2 As String
    Public Property Email3 As String
    Public Property Email4 As String
    Public Property Email5 As String
    Public Property IdStatus As String
    ''' <summary>
    ''' Date is a value type, so an unset creation date reads Date.MinValue rather than Nothing; the
    ''' edit date and the sync fields below are nullable and can be Nothing.
    ''' </summary>
    Public Property FechaCreacion As Date
    Public Property FechaCreacionTxt As String
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property FechaEdicionTxt As String
    Public Property UsuarioEdicion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Integer?
End Class
