''' <summary>
''' Records one logged error: time, user, branch, URL and message, app, web API and database version
''' strings, and device details. IdSucursal is the key beside the Sucursal reference, and the
''' brackets are needed because Error is a Visual Basic keyword.
''' </summary>
Public Class [Error]

    Public Property IdError As Integer
    Public Property Fecha As Date
    Public Property Usuario As String
    Public Property IdSucursal As String
    Public Property URL As String
    Public Property Mensaje As String
    Public Property AppVersion As String
    Public Property WebAPILocalVersion As String
    Public Property DBLocalVersion As String
    Public Property WebAPIServerVersion As String
    Public Property DBServerVersion As String
    Public Property DeviceUUID As String
    Public Property DeviceIPAddressPublic As String
    Public Property DeviceOSVersion As String
    Public Property DevicePlatform As String
    Public Property DeviceScreenResolution As String

    Public Overridable Property Sucursal As Sucursal

End Class
