''' <summary>
''' Catalog row keyed by the string IdMeses. The constructor makes Factura an empty HashSet, ready
''' for Add.
''' </summary>
Public Class SATMeses

    Public Sub New()

        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdMeses As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
