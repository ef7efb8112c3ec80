''' <summary>
''' Holds a concession's record: name, optional order, creation and edit audit fields, legal name,
''' RFC, address parts and two email addresses. Address and price-list links are kept twice, as key
''' strings or numbers (IdPais, IdEstado, IdMunicipio, IdColonia, CodigoPostal, IdListaPrecio) and
''' as Overridable object references, and nothing here keeps the two in step. The Sucursal and
''' TraspasoSucursal collections start as empty HashSets, so a new instance can take items at once,
''' and adding the same object twice stores it once.
''' </summary>
Public Class Concesion

    Public Property IdConcesion As String
    Public Property Nombre As String
    Public Property Orden As Nullable(Of Integer)
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property IdPais As String
    Public Property IdEstado As String
    Public Property IdMunicipio As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property Email As String
    Public Property Email2 As String
    Public Property IdListaPrecio As Nullable(Of Integer)

    Public Overridable Property Sucursal As ICollection(Of Sucursal) = New HashSet(Of Sucursal)
    Public Overridable Property TraspasoSucursal As ICollection(Of TraspasoSucursal) = New HashSet(Of TraspasoSucursal)

    Public Overridable Property CodigoPostal1 As CodigoPostal
    Public Overridable Property Colonia As Colonia
    Public Overridable Property Estado As Estado
    Public Overridable Property ListaPrecio As ListaPrecio
    Public Overridable Property Municipio As Municipio
    Public Overridable Property Pais As Pais
End Class
