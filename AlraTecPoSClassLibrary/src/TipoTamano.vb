' Lookup record with an id, name and sort order, holding the ProductoWebTamano entries that
' reference it.
Imports System.Collections.Generic


Partial Public Class TipoTamano
    Public Sub New()
        Me.ProductoWebTamano = New HashSet(Of ProductoWebTamano)()
    End Sub

    Public Property IdTamano As String
    Public Property Nombre As String
    Public Property Orden As Integer

    Public Overridable Property ProductoWebTamano As ICollection(Of ProductoWebTamano)

End Class
