' Describes a route configuration keyed by the string IdRutaConfiguracion, referencing one
' Almacen, TipoRuta and TipoFrecuencia and holding collections of Pedido, RutaConfiguracionCamion,
' RutaConfiguracionDetalle and Sucursal.
Imports System
Imports System.Collections
Imports System.Collections.Generic

Public Class RutaConfiguracion
    ''' <summary>
    ''' Starts all four collections as empty HashSet instances, so a new object accepts Add calls at
    ''' once, and a HashSet drops an item equal to one it already holds.
    ''' </summary>
    Public Sub New()
        Me.Pedido = New HashSet(Of Pedido)
        Me.RutaConfiguracionCamion = New HashSet(Of RutaConfiguracionCamion)
        Me.RutaConfiguracionDetalle = New HashSet(Of RutaConfiguracionDetalle)
        Me.Sucursal = New HashSet(Of Sucursal)
    End Sub

    Public Property IdRutaConfiguracion As String

    Public Property Nombre As String

    Public Property IdTipoRuta As String

    Public Property IdTipoFrecuencia As String

    Public Property IdAlmacen As String

    ''' <summary>
    ''' Orden is Integer? here, unlike the required Orden on RutaConfiguracionCamion.
    ''' </summary>
    Public Property Orden As Integer?

    Public Property FechaCreacion As Date

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Date?

    Public Property UsuarioEdicion As String

    Public Overridable Property Almacen As Almacen

    Public Overridable Property Pedido As ICollection(Of Pedido)

    Public Overridable Property RutaConfiguracionCamion As ICollection(Of RutaConfiguracionCamion)

    Public Overridable Property RutaConfiguracionDetalle As ICollection(Of RutaConfiguracionDetalle)

    Public Overridable Property TipoFrecuencia As TipoFrecuencia

    Public Overridable Property TipoRuta As TipoRuta

    Public Overridable Property Sucursal As ICollection(Of Sucursal)

End Class
