''' <summary>
''' Describes a client with the same identity, address, contact, audit and sync fields as
''' ClienteSyncModel, plus a text field beside the colonia, municipio, estado, pais and status ids,
''' and an Ok and Msg pair.
''' </summary>
Public Class ClienteModel
    Public Property IdCliente As String
    Public Property IdClienteGestor As String
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property Colonia As String
    Public Property IdColonia As String
    Public Property ColoniaTxt As String
    Public Property CodigoPostal As String
    Public Property IdMunicipio As String
    Public Property MunicipioTxt As String
    Public Property IdEstado As String
    Public Property EstadoTxt As String
    Public Property IdPais As String
    Public Property PaisTxt As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property Email As String
    Public Property Email2 As String
    Public Property Email3 As String
    Public Property Email4 As String
    Public Property Email5 As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    ''' <summary>
    ''' Date is not nullable, so an unset creation date reads Date.MinValue, whereas FechaEdicion,
    ''' Sync, FechaSync and IdSync can be Nothing.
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
    ''' <summary>
    ''' Ok is nullable, so it has three states: True, False, or Nothing when it was never set.
    ''' </summary>
    Public Property Ok As Boolean?
    Public Property Msg As String
End Class
