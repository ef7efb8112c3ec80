''' <summary>
''' A customer as a branch sends it to the central server (sync/updateClientes); dates travel as text.
''' </summary>
Public Class ClienteSyncModel2
    Public Property IdCliente As String
    Public Property IdClienteGestor As String
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property Colonia As String
    ''' <summary>
    ''' The neighbourhood travels twice, as free text in Colonia and as an identifier in IdColonia;
    ''' nothing here keeps the two consistent.
    ''' </summary>
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property IdMunicipio As String
    Public Property IdEstado As String
    Public Property IdPais As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property Email As String
    ''' <summary>
    ''' Email2 to Email5 are extra address slots beside Email, all plain strings with no format
    ''' check.
    ''' </summary>
    Public Property Email2 As String
    Public Property Email3 As String
    Public Property Email4 As String
    Public Property Email5 As String
    Public Property IdStatus As String
    Public Property IdRegimenFiscal As String
    ''' <summary>
    ''' Each audit stamp pairs a text date with a user string; the receiver must parse the text
    ''' itself.
    ''' </summary>
    Public Property FechaCreacionTxt As String
    Public Property UsuarioCreacion As String
    Public Property FechaEdicionTxt As String
    Public Property UsuarioEdicion As String
End Class
