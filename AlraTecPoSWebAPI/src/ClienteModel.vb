''' <summary>
''' Plain data classes describing a customer record, with no methods, so all behaviour lies in the
''' code that fills and reads them. AllClienteSyncModel and AllClienteSyncModel2 each wrap a list
''' under one AllCliente property. ClienteSyncModel holds address, contact, status and sync fields.
''' ClienteModel has the same fields, plus text fields beside the regime, colonia, municipio,
''' estado, pais and status ids, and an Ok flag with a Msg string.
''' </summary>
Public Class AllClienteSyncModel
    ''' <summary>
    ''' The list is Nothing until assigned, because no constructor creates it, so callers must check
    ''' it before iterating.
    ''' </summary>
    Public Property AllCliente As List(Of ClienteSyncModel)
End Class

Public Class AllClienteSyncModel2
    Public Property AllCliente As List(Of ClienteSyncModel2)
End Class

Public Class ClienteSyncModel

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

    Public Property IdRegimenFiscal As String

    ''' <summary>
    ''' FechaCreacion is a non-nullable Date, so an unset value reads as Date.MinValue rather than
    ''' Nothing, unlike FechaEdicion; FechaCreacionTxt is a separate string and is not derived from
    ''' it.
    ''' </summary>
    Public Property FechaCreacion As Date

    Public Property FechaCreacionTxt As String

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Nullable(Of Date)

    Public Property FechaEdicionTxt As String

    Public Property UsuarioEdicion As String

    ''' <summary>
    ''' Sync, FechaSync and IdSync are nullable, so Nothing marks a value never set, distinct from
    ''' False or zero.
    ''' </summary>
    Public Property Sync As Nullable(Of Boolean)

    Public Property FechaSync As Nullable(Of Date)

    Public Property IdSync As Nullable(Of Integer)


End Class

Public Class ClienteModel
    Public Property IdCliente As String

    Public Property IdClienteGestor As String

    Public Property RazonSocial As String

    Public Property RFC As String

    Public Property IdRegimenFiscal As String

    ''' <summary>
    ''' RegimenFiscalTxt and the other Txt properties are independent strings; setting an Id does
    ''' not fill or change its matching text.
    ''' </summary>
    Public Property RegimenFiscalTxt As String

    Public Property Direccion As String

    Public Property NumeroExterior As String

    Public Property NumeroInterior As String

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

    Public Property Telefono1 As String

    Public Property Telefono2 As String

    Public Property Email As String

    Public Property Email2 As String

    Public Property Email3 As String

    Public Property Email4 As String

    Public Property Email5 As String

    Public Property IdStatus As String

    Public Property StatusTxt As String

    Public Property FechaCreacion As Date

    Public Property FechaCreacionTxt As String

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Nullable(Of Date)

    Public Property FechaEdicionTxt As String

    Public Property UsuarioEdicion As String

    Public Property Sync As Nullable(Of Boolean)

    Public Property FechaSync As Nullable(Of Date)

    Public Property IdSync As Nullable(Of Integer)

    ''' <summary>
    ''' Ok is nullable, giving three states: True, False, or Nothing when no result was set.
    ''' </summary>
    Public Property Ok As Nullable(Of Boolean)
    Public Property Msg As String


End Class
