''' <summary>
''' Stores one customer: tax data, a street address with its numbers, the colony as both free text
''' and an id, postal, municipality, state and country ids, two phones and up to five emails. Each
''' id string sits beside an Overridable reference (CodigoPostal1, Colonia1, Estado, Municipio,
''' Pais, Status, SATRegimenFiscal), and nothing here keeps each pair in step, so whoever changes
''' one must also handle the other. The Sync fields, FechaEdicion and UsuarioEdicion can stay
''' Nothing, while FechaCreacion holds DateTime.MinValue until it is set.
''' </summary>
Public Class Cliente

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


    Public Property FechaCreacion As DateTime


    Public Property UsuarioCreacion As String


    Public Property FechaEdicion As DateTime?


    Public Property UsuarioEdicion As String


    Public Property Sync As Boolean?


    Public Property FechaSync As DateTime?


    Public Property IdSync As Integer?

    Public Property IdClienteSAP As String

    Public Property IdRegimenFiscal As String

    Public Overridable Property CodigoPostal1 As CodigoPostal

    Public Overridable Property Colonia1 As Colonia

    Public Overridable Property Estado As Estado

    Public Overridable Property Municipio As Municipio

    Public Overridable Property Pais As Pais

    Public Overridable Property Status As Status

    Public Overridable Property Promocion As ICollection(Of Promocion) = New HashSet(Of Promocion)

    Public Overridable Property PromocionPuntos As ICollection(Of PromocionPuntos) = New HashSet(Of PromocionPuntos)

    Public Overridable Property SATRegimenFiscal As SATRegimenFiscal

    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
