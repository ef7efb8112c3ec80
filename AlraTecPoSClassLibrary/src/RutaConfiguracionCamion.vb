' Assigns a Camion to a RutaConfiguracion with a required Orden and creation and optional edit
' audit fields; it is the item type of RutaConfiguracion.RutaConfiguracionCamion.
Imports System

Public Class RutaConfiguracionCamion
    Public Property IdRutaConfiguracionCamion As Integer

    Public Property IdRutaConfiguracion As String

    Public Property IdCamion As String

    Public Property Orden As Integer

    Public Property FechaCreacion As Date

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Date?

    Public Property UsuarioEdicion As String

    Public Overridable Property RutaConfiguracion As RutaConfiguracion

    Public Overridable Property Camion As Camion

End Class
