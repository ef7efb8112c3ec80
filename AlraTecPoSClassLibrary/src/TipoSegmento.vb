' Lookup record with an id, name and sort order, linked to the web products, segment promotions,
' points promotions and products that reference it.
Imports System.Collections.Generic


Partial Public Class TipoSegmento
    ''' <summary>
    ''' Starts all four collections empty, so callers can add to them on a new instance without a
    ''' Nothing check.
    ''' </summary>
    Public Sub New()
        Me.ProductoWeb = New HashSet(Of ProductoWeb)()
        Me.PromocionSegmento = New HashSet(Of PromocionSegmento)()
        Me.PromocionPuntosSegmento = New HashSet(Of PromocionPuntosSegmento)()
        Me.Producto = New HashSet(Of Producto)()
    End Sub

    Public Property IdTipoSegmento As String
    Public Property Nombre As String
    Public Property Orden As Integer

    Public Overridable Property ProductoWeb As ICollection(Of ProductoWeb)
    Public Overridable Property PromocionSegmento As ICollection(Of PromocionSegmento)
    Public Overridable Property PromocionPuntosSegmento As ICollection(Of PromocionPuntosSegmento)
    Public Overridable Property Producto As ICollection(Of Producto)

End Class
