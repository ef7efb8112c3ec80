''' <summary>
''' Catalog row keyed by the string IdRegimenFiscal. The constructor creates empty HashSets for
''' Cliente and Factura, so related rows can be added without null checks.
''' </summary>
Public Class SATRegimenFiscal

    Public Sub New()

        Me.Cliente = New HashSet(Of Cliente)
        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdRegimenFiscal As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property Cliente As ICollection(Of Cliente)

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
