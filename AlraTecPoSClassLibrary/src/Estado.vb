''' <summary>
''' Represents a state: its name, Clave, and the IdPais key beside the Pais reference. Its eight
''' collections gather the postal codes, municipalities, clients, branches, platform types,
''' concessions, web users and invoices tied to it. Each starts as an empty HashSet, so items can be
''' added to a new instance without first assigning a collection.
''' </summary>
Public Class Estado

    Public Property IdEstado As String
    Public Property Nombre As String
    Public Property IdPais As String
    Public Property Clave As String

    Public Overridable Property CodigoPostal As ICollection(Of CodigoPostal) = New HashSet(Of CodigoPostal)

    Public Overridable Property Pais As Pais

    Public Overridable Property Municipio As ICollection(Of Municipio) = New HashSet(Of Municipio)

    Public Overridable Property Cliente As ICollection(Of Cliente) = New HashSet(Of Cliente)

    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)

    Public Overridable Property TipoPlataforma As ICollection(Of TipoPlataforma) = New HashSet(Of TipoPlataforma)

    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)

    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb) = New HashSet(Of UsuarioWeb)

    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
