' Holds a municipality keyed by IdMunicipio, together with the IdEstado and IdPais keys and
' Overridable references to the matching Estado and Pais objects. It also holds collections of
' related CodigoPostal, Cliente, Sucursal, TipoPlataforma, Concesion, UsuarioWeb and Factura
' records. Each collection starts as an empty HashSet, so a new instance can be added to without a
' Nothing check.
Partial Public Class Municipio
    Public Property IdMunicipio As String
    Public Property Nombre As String
    Public Property IdEstado As String
    Public Property IdPais As String

    Public Overridable Property CodigoPostal As ICollection(Of CodigoPostal) = New HashSet(Of CodigoPostal)
    Public Overridable Property Estado As Estado
    Public Overridable Property Pais As Pais
    Public Overridable Property Cliente As ICollection(Of Cliente) = New HashSet(Of Cliente)
    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)
    Public Overridable Property TipoPlataforma As ICollection(Of TipoPlataforma) = New HashSet(Of TipoPlataforma)
    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)
    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb) = New HashSet(Of UsuarioWeb)
    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
