' Stores one name and string value alongside string identifiers, as settable properties with no
' logic.
Namespace Models
Public Class SucursalConfiguracionSyncModel
    Public Property IdSucursalConfiguracion As Integer
    Public Property IdConfiguracion As String
    Public Property IdTipoConfiguracion As String
    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property Valor As String
End Class
End Namespace
