' Collects diagnostic text about the app, the local and server web APIs and databases, and the
' device, with no behaviour of its own.
Namespace Models

    Public Class DebugInfoModel

        ''' <summary>
        ''' These are public fields rather than properties, unlike the other models here, and every
        ''' value is a String, including versions and addresses.
        ''' </summary>
        Public AppVersion As String
        Public WebAPILocalURL As String
        Public WebAPILocalVersion As String
        Public WebAPILocalType As String
        Public DBLocal As String
        Public DBLocalVersion As String
        Public DBLocalLogUpdate As String
        Public WebAPIServerURL As String
        Public WebAPIServerVersion As String
        Public WebAPIServerType As String
        Public DBServer As String
        Public DBServerVersion As String
        Public DBServerLogUpdate As String
        Public DeviceUUID As String
        Public DeviceOSVersion As String
        Public DevicePlatform As String
        Public DeviceIPAddressPublic As String
        Public DeviceScreenResolution As String
        Public DeviceNumero As String

    End Class

End Namespace
