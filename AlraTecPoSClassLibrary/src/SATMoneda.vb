''' <summary>
''' Catalog row keyed by the string IdMoneda. The constructor makes Factura an empty HashSet, ready
''' for Add.
''' </summary>
Public Class SATMoneda

    Public Sub New()

        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdMoneda As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
