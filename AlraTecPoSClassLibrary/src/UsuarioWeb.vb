''' <summary>
''' Holds one web customer account: contact data, address ids with their CodigoPostal, Colonia,
''' Estado, Municipio and Pais references, a points total and the VentaPuntos collection; it holds
''' data only and runs no logic.
''' </summary>
Public Class UsuarioWeb
    Public Sub New()
        ' Starting empty lets point sales be added to a new account without a null check.
        Me.VentaPuntos = New HashSet(Of VentaPuntos)
    End Sub

    Public Property Usuario As String
    Public Property Folio As String
    Public Property Nombre As String
    Public Property Email As String
    Public Property Telefono As String
    Public Property Domicilio As String
    Public Property Password As String
    Public Property FechaCreacion As Nullable(Of Date)
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property IdStatus As String
    Public Property DeviceUUID As String
    Public Property FechaNacimiento As Nullable(Of Date)
    ''' <summary>
    ''' Because it is nullable, a missing total stays distinct from zero points.
    ''' </summary>
    Public Property PuntosTotales As Nullable(Of Integer)
    Public Property Colonia As String
    Public Property IdColonia As String
    Public Property CodigoPostal As String
    Public Property IdMunicipio As String
    Public Property IdEstado As String
    Public Property IdPais As String
    Public Property Sexo As String
    Public Property Avatar As String
    Public Property PrimerLogin As Nullable(Of Boolean)
    Public Property PlayerId As String
    Public Property IdUsuario As Integer
    Public Property IdFacebook As String
    ''' <summary>
    ''' The suffix 1 keeps these references apart from the CodigoPostal and Colonia string
    ''' properties above.
    ''' </summary>
    Public Overridable Property CodigoPostal1 As CodigoPostal
    Public Overridable Property Colonia1 As Colonia
    Public Overridable Property Estado As Estado
    Public Overridable Property Municipio As Municipio
    Public Overridable Property Pais As Pais
    Public Overridable Property Status As Status
    Public Overridable Property VentaPuntos As ICollection(Of VentaPuntos)
End Class
