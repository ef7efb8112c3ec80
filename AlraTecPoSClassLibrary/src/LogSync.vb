' Holds one sync snapshot for an IdSucursal at a given Fecha, with only properties and no logic,
' so it implies no call order. It records the URLs and versions of the server and local web APIs
' and databases, and the local app versions. It also records the device: UUID, maker, model, OS,
' platform, public IP, screen resolution, optional coordinates and browser. It then carries sales,
' payment, product, piece, invoice, stock, web-user and points figures, plus free text in SyncTxt.
' Every figure is a Nullable(Of Double), so a value that was never filled stays Nothing and can be
' told apart from a real zero.
Partial Public Class LogSync
    Public Property IdLogSync As Integer
    Public Property IdSucursal As String
    Public Property Fecha As Date
    Public Property Item As String
    Public Property AppVersion As String
    Public Property WebAPIServerURL As String
    Public Property WebAPIServerVersion As String
    Public Property DBServer As String
    Public Property DBServerVersion As String
    Public Property WebAPILocalURL As String
    Public Property WebAPILocalVersion As String
    Public Property DBLocal As String
    Public Property DBLocalVersion As String
    Public Property DeviceUUID As String
    Public Property DeviceManufacturer As String
    Public Property DeviceModel As String
    Public Property DeviceOS As String
    Public Property DeviceOSVersion As String
    Public Property DevicePlatform As String
    Public Property DeviceIPAddressPublic As String
    Public Property DeviceScreenResolution As String
    Public Property DeviceLat As Nullable(Of Double)
    Public Property DeviceLng As Nullable(Of Double)
    Public Property BrowserName As String
    Public Property BrowserVersion As String
    Public Property WinAppLocalVersion As String
    Public Property VentasTotal As Nullable(Of Double)
    Public Property VentasPagoTotal As Nullable(Of Double)
    Public Property VentasProductoTotal As Nullable(Of Double)
    Public Property VentasPiezas As Nullable(Of Double)
    Public Property FacturasClienteCantidad As Nullable(Of Double)
    Public Property FacturasClienteTotal As Nullable(Of Double)
    Public Property FacturasClienteVentasCantidad As Nullable(Of Double)
    Public Property FacturasClienteVentasTotal As Nullable(Of Double)
    Public Property FacturasGlobalCantidad As Nullable(Of Double)
    Public Property FacturasGlobalTotal As Nullable(Of Double)
    Public Property FacturasGlobalVentasCantidad As Nullable(Of Double)
    Public Property FacturasGlobalVentasTotal As Nullable(Of Double)
    Public Property ExistenciasCantidad As Nullable(Of Double)
    Public Property ExistenciasTotal As Nullable(Of Double)
    Public Property SyncTxt As String
    Public Property UsuariosWebCantidad As Nullable(Of Double)
    Public Property UsuariosWebPuntos As Nullable(Of Double)
    Public Property VentaPuntosCantidad As Nullable(Of Double)
    Public Property VentaPuntosAcumulados As Nullable(Of Double)
    Public Property VentaPuntosCanjeados As Nullable(Of Double)

End Class
