''' <summary>
''' Catalog row keyed by the string IdUsoCFDI, with Factura started as an empty HashSet. The
''' AplicaPersonaFisica and AplicaPersonaMoral flags are False until they are set.
''' </summary>
Public Class SATUsoCFDI

    Public Sub New()

        Me.Factura = New HashSet(Of Factura)

    End Sub

    Public Property IdUsoCFDI As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Property AplicaPersonaFisica As Boolean

    Public Property AplicaPersonaMoral As Boolean

    Public Overridable Property Factura As ICollection(Of Factura)

End Class
