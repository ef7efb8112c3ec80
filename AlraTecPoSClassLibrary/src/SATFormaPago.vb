''' <summary>
''' Catalog row keyed by the string IdFormaPago. The constructor creates empty HashSets for TipoPago
''' and Factura, so related rows can be added without a null check.
''' </summary>
Public Class SATFormaPago

    Public Sub New()

        Me.TipoPago = New HashSet(Of TipoPago)
        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdFormaPago As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property TipoPago As ICollection(Of TipoPago)

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
