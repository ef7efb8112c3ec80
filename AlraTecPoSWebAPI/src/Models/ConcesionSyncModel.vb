' Carries one concession record's name, audit, tax, address, email and price-list values as a
' plain property bag with no logic.
Namespace Models
    Public Class ConcesionSyncModel
        Public Property IdConcesion As String
        Public Property Nombre As String
        ''' <summary>
        ''' Orden and IdListaPrecio are nullable, so an absent value stays Nothing rather than 0,
        ''' while the non-nullable FechaCreacion defaults to Date.MinValue.
        ''' </summary>
        Public Property Orden As Integer?
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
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
        Public Property IdListaPrecio As Integer?
    End Class
End Namespace
