' Carries one branch register record as plain settable properties, grouping identifiers, status,
' app and server details, device hardware and browser data, plus a Msg text and Ok flag for a
' result; no logic ties the fields together, so callers fill and read them directly.
Namespace Models
    Public Class SucursalCajaModel
        Public Property IdSucursalCaja As Integer
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property AppVersion As String
        Public Property WebAPIServerURL As String
        Public Property WebAPIServerVersion As String
        Public Property WebAPIServerType As String
        Public Property DBServer As String
        Public Property DBServerVersion As String
        Public Property DeviceUUID As String
        Public Property DeviceManufacturer As String
        Public Property DeviceModel As String
        Public Property DeviceOS As String
        Public Property DeviceOSVersion As String
        Public Property DevicePlatform As String
        Public Property DeviceIPAddressPublic As String
        Public Property DeviceScreenResolution As String
        ''' <summary>
        ''' The six position and motion readings are nullable, so a missing reading stays Nothing
        ''' instead of being read as zero.
        ''' </summary>
        Public Property DeviceLat As Nullable(Of Double)
        Public Property DeviceLng As Nullable(Of Double)
        Public Property DeviceAlt As Nullable(Of Double)
        Public Property DeviceAcu As Nullable(Of Double)
        Public Property DeviceSpeed As Nullable(Of Double)
        Public Property DeviceHeading As Nullable(Of Double)
        Public Property BrowserName As String
        Public Property BrowserVersion As String
        Public Property Msg As String
        Public Property Ok As Boolean
    End Class
End Namespace
