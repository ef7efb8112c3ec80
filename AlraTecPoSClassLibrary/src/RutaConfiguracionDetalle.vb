''' <summary>
''' Holds one detail row of a RutaConfiguracion, linked by the String IdRutaConfiguracion. Dia and
''' DiaTxt hold a number and its text form, and Orden holds a position. FechaEdicion is Nullable, so
''' it can stay empty.
''' </summary>
Public Class RutaConfiguracionDetalle

    Public Property IdRutaConfiguracionDetalle As Integer

    Public Property IdRutaConfiguracion As String

    Public Property Dia As Integer

    Public Property DiaTxt As String

    Public Property Orden As Integer

    Public Property FechaCreacion As Date

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Nullable(Of Date)

    Public Property UsuarioEdicion As String

    Public Overridable Property RutaConfiguracion As RutaConfiguracion

End Class
