''' <summary>
''' Plain data holder pairing a Nombre and a string Valor with three string ids, each matched by an
''' Overridable reference to the related type; it has no logic or collections.
''' </summary>
Public Class SucursalConfiguracion
    Public Property IdSucursalConfiguracion As Integer
    Public Property IdConfiguracion As String
    Public Property IdTipoConfiguracion As String
    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property Valor As String

    Public Overridable Property Configuracion As Configuracion
    Public Overridable Property TipoConfiguracion As TipoConfiguracion
    Public Overridable Property Sucursal As Sucursal

End Class
