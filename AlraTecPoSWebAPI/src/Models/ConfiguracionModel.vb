' Carries one configuration setting with its value, allowed values and type id.
Namespace Models
Public Class ConfiguracionModel
    Public Property IdConfiguracion As String
    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property Valor As String
    ''' <summary>
    ''' Kept beside Valor; nothing here keeps the two in step.
    ''' </summary>
    Public Property ValorBoolean As Boolean
    Public Property ValoresPermitidos As String
    Public Property AllValoresPermitidos As List(Of CatalogoModel)
    Public Property IdTipoConfiguracion As String
End Class
End Namespace
