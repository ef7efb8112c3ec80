' Holds plain descriptive and contact data with no logic: names, RFC, address fields often paired
' as Id and Txt, emails, phones and two commissions.
Namespace Models
Public Class TipoPlataformaModel
    Public Property IdTipoPlataforma As String
    Public Property Nombre As String
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property IdPais As String
    Public Property PaisTxt As String
    Public Property IdEstado As String
    Public Property UsoCFDI As String
    Public Property EstadoTxt As String
    Public Property IdMunicipio As String
    Public Property MunicipioTxt As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property IdColonia As String
    Public Property Colonia As String
    Public Property ColoniaTxt As String
    Public Property CodigoPostal As String
    Public Property Email As String
    Public Property Email2 As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    ''' <summary>
    ''' These are the only non-String properties; being nullable, an unset commission stays Nothing
    ''' rather than reading as 0.
    ''' </summary>
    Public Property ComisionPT As Double?
    Public Property ComisionCV As Double?
End Class
End Namespace
