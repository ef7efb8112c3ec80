' Lookup record with an id, name and sort order, holding the Producto items that reference it.
Imports System.Collections.Generic


Partial Public Class TipoSabor
    Public Sub New()
        Me.Producto = New HashSet(Of Producto)()
    End Sub

    Public Property IdSabor As String
    Public Property Nombre As String
    Public Property Orden As Integer

    Public Overridable Property Producto As ICollection(Of Producto)

End Class
