' Maps the TipoCompraDescuento table as a named, orderable lookup entity shared by six promotion
' detail entities, three for promotions and three for point promotions, split by category, product
' and segment.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("TipoCompraDescuento")>
Public Class TipoCompraDescuento
    Public Sub New()
        ' Every navigation collection starts as an empty HashSet, so adding a related promotion
        ' row to a new instance needs no Nothing check.
        PromocionCategoria = New HashSet(Of PromocionCategoria)
        PromocionProducto = New HashSet(Of PromocionProducto)
        PromocionSegmento = New HashSet(Of PromocionSegmento)
        PromocionPuntosCategoria = New HashSet(Of PromocionPuntosCategoria)
        PromocionPuntosProducto = New HashSet(Of PromocionPuntosProducto)
        PromocionPuntosSegmento = New HashSet(Of PromocionPuntosSegmento)
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoCompraDescuento() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Property Orden() As Int32

    ''' <summary>
    ''' Overridable so a mapping framework can subclass the entity and load the collection on first
    ''' access.
    ''' </summary>
    Public Overridable Property PromocionCategoria() As ICollection(Of PromocionCategoria)

    Public Overridable Property PromocionProducto() As ICollection(Of PromocionProducto)

    Public Overridable Property PromocionSegmento() As ICollection(Of PromocionSegmento)

    Public Overridable Property PromocionPuntosCategoria() As ICollection(Of PromocionPuntosCategoria)

    Public Overridable Property PromocionPuntosProducto() As ICollection(Of PromocionPuntosProducto)

    Public Overridable Property PromocionPuntosSegmento() As ICollection(Of PromocionPuntosSegmento)

End Class
