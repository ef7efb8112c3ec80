' Holds a country record with Nombre and IdStatus, plus Overridable collections of related Estado,
' Municipio, Cliente, Sucursal, TipoPlataforma, Concesion, UsuarioWeb and Factura records. It has
' no parent reference of its own. Each collection starts as an empty HashSet, so adding the same
' object twice leaves a single entry.
Partial Public Class Pais
    Public Property IdPais As String
    Public Property Nombre As String
    Public Property IdStatus As String

    Public Overridable Property Estado As ICollection(Of Estado) = New HashSet(Of Estado)
    Public Overridable Property Municipio As ICollection(Of Municipio) = New HashSet(Of Municipio)
    Public Overridable Property Cliente As ICollection(Of Cliente) = New HashSet(Of Cliente)
    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)
    Public Overridable Property TipoPlataforma As ICollection(Of TipoPlataforma) = New HashSet(Of TipoPlataforma)
    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)
    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb) = New HashSet(Of UsuarioWeb)
    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
