''' <summary>
''' Catalog row keyed by the string IdMetodoPago. The constructor makes Factura an empty HashSet,
''' ready for Add.
''' </summary>
Public Class SATMetodoPago

    Public Sub New()

        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdMetodoPago As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
