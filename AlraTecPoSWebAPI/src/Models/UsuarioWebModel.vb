' Holds two property-only classes describing a web user: contact, address, birth date, points,
' device and login data. The first types its dates as nullable Date and adds several text
' companions to them. The second has a narrower set of fields and holds the birth date as a
' String. Both also carry Ok and Msg beside the user data.
Namespace Models
    Public Class UsuarioWebModel
        ''' <summary>
        ''' IdUsuario is a plain Int32, so an unassigned instance reads 0, not Nothing; this field
        ''' alone cannot tell a missing id from a real zero.
        ''' </summary>
        Public Property IdUsuario As Int32
        Public Property Nombre As String
        Public Property Email As String
        Public Property Telefono As String
        ''' <summary>
        ''' Telefono and TelefonoTxt are independent strings; nothing here updates one when the
        ''' other changes.
        ''' </summary>
        Public Property TelefonoTxt As String
        Public Property Domicilio As String
        Public Property Password As String
        ''' <summary>
        ''' Each date is Nullable(Of Date), so an unset date stays Nothing instead of defaulting to
        ''' Date.MinValue.
        ''' </summary>
        Public Property FechaCreacion As Nullable(Of Date)
        Public Property FechaEdicion As Nullable(Of Date)
        Public Property IdStatus As String
        Public Property DeviceUUID As String
        Public Property FechaNacimiento As Nullable(Of Date)
        ''' <summary>
        ''' The birth date exists three times, once typed and twice as text, and no code keeps the
        ''' three in agreement.
        ''' </summary>
        Public Property FechaNacimientoTxt As String
        Public Property FechaNacimientoTxt2 As String
        Public Property Usuario As String
        ''' <summary>
        ''' Being nullable, PuntosTotales separates no known total (Nothing) from a total of zero
        ''' points.
        ''' </summary>
        Public Property PuntosTotales As Nullable(Of Int32)
        Public Property Folio As String
        Public Property Colonia As String
        Public Property IdColonia As String
        Public Property ColoniaTxt As String
        Public Property CodigoPostal As String
        Public Property IdMunicipio As String
        Public Property MunicipioTxt As String
        Public Property IdEstado As String
        Public Property EstadoTxt As String
        Public Property IdPais As String
        Public Property PaisTxt As String
        Public Property Sexo As String
        Public Property Avatar As String
        Public Property PrimerLogin As Nullable(Of Boolean)
        Public Property PlayerId As String
        Public Property IdFacebook As String
        Public Property Ok As String      'respuesta
        Public Property Msg As String     'respuesta
    End Class

    ''' <summary>
    ''' Lacks FechaCreacion, FechaEdicion, TelefonoTxt and FechaNacimientoTxt2, which the first
    ''' class has.
    ''' </summary>
    Public Class UsuarioWebSaveModel
        Public Property IdUsuario As Int32
        Public Property Usuario As String
        Public Property Folio As String
        Public Property Nombre As String
        Public Property Email As String
        Public Property Telefono As String
        Public Property Domicilio As String
        Public Property Password As String
        Public Property IdStatus As String
        Public Property DeviceUUID As String
        ''' <summary>
        ''' As a String, FechaNacimiento accepts any text here; no date format is enforced by this
        ''' class.
        ''' </summary>
        Public Property FechaNacimiento As String
        Public Property FechaNacimientoTxt As String
        Public Property PuntosTotales As Nullable(Of Int32)
        Public Property Colonia As String
        Public Property IdColonia As String
        Public Property ColoniaTxt As String
        Public Property CodigoPostal As String
        Public Property IdMunicipio As String
        Public Property MunicipioTxt As String
        Public Property IdEstado As String
        Public Property EstadoTxt As String
        Public Property IdPais As String
        Public Property PaisTxt As String
        Public Property Sexo As String
        Public Property Avatar As String
        Public Property PrimerLogin As Nullable(Of Boolean)
        Public Property PlayerId As String
        Public Property IdFacebook As String
        Public Property Ok As String      'respuesta
        Public Property Msg As String     'respuesta
    End Class

End Namespace
