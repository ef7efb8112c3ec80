' Maps the TipoCatProdSeg table as a lookup entity that Promocion and PromocionPuntos each
' reference through three separate relationships.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoCatProdSeg")>
Public Class TipoCatProdSeg
    Public Sub New()
        ' All six collections start empty, so a new instance never exposes Nothing for them.
        Promocion = New HashSet(Of Promocion)
        Promocion1 = New HashSet(Of Promocion)
        Promocion2 = New HashSet(Of Promocion)
        PromocionPuntos = New HashSet(Of PromocionPuntos)
        PromocionPuntos1 = New HashSet(Of PromocionPuntos)
        PromocionPuntos2 = New HashSet(Of PromocionPuntos)
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoCatProdSeg() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Overridable Property Promocion() As ICollection(Of Promocion)

    ''' <summary>
    ''' The numbered duplicates are separate relationships, each the inverse of a different foreign
    ''' key on Promocion; the suffix alone does not say which.
    ''' </summary>
    Public Overridable Property Promocion1() As ICollection(Of Promocion)

    Public Overridable Property Promocion2() As ICollection(Of Promocion)

    Public Overridable Property PromocionPuntos() As ICollection(Of PromocionPuntos)

    Public Overridable Property PromocionPuntos1() As ICollection(Of PromocionPuntos)

    Public Overridable Property PromocionPuntos2() As ICollection(Of PromocionPuntos)

End Class
