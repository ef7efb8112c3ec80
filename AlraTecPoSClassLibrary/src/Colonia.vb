''' <summary>
''' Represents a colonia keyed by IdColonia, whose CodigoPostal string is paired with the
''' CodigoPostal1 reference to its parent postal code. Its six collections of related records each
''' start as an empty HashSet, so callers can add items without first creating the set.
''' </summary>
Public Class Colonia
    Public Property IdColonia As String

    Public Property CodigoPostal As String

    Public Property Nombre As String

    Public Overridable Property CodigoPostal1 As CodigoPostal

    Public Overridable Property Cliente As ICollection(Of Cliente) = New HashSet(Of Cliente)

    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)

    Public Overridable Property TipoPlataforma As ICollection(Of TipoPlataforma) = New HashSet(Of TipoPlataforma)

    Public Overridable Property Concesion As ICollection(Of Concesion) = New HashSet(Of Concesion)

    Public Overridable Property UsuarioWeb As ICollection(Of UsuarioWeb) = New HashSet(Of UsuarioWeb)

    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)
End Class
