''' <summary>
''' Represents a postal code keyed by the string CodigoPostal1 and tied to one Estado and one
''' Municipio, through both id strings and reference properties. Its seven collections of related
''' records, from Colonia through Factura, each start as an empty HashSet, so a new instance holds
''' empty sets rather than Nothing.
''' </summary>
Public Class CodigoPostal
    Public Property CodigoPostal1 As String

    Public Property IdMunicipio As String
    Public Property IdEstado As String

    Public Overridable Property Estado As Estado

    Public Overridable Property Municipio As Municipio

    Public Overridable Property Colonia As ICollection(Of Colonia) = New HashSet(Of Colonia)

    Public Overridable Property Cliente As ICollection(Of Cliente) = New HashSet(Of Cliente)

    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)

    Public Overridable Property TipoPlataforma As ICollection(Of TipoPlataforma) = New HashSet(Of TipoPlataforma)

    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)

    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb) = New HashSet(Of UsuarioWeb)

    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)
End Class
