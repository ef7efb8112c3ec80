' Lookup record with an id, name and sort order, holding the Venta records that reference it.
Imports System.Collections.Generic


Partial Public Class TipoVenta
    Public Sub New()
        Me.Venta = New HashSet(Of Venta)()
    End Sub

    Public Property IdTipoVenta As String
    Public Property Nombre As String
    Public Property Orden As Integer

    Public Overridable Property Venta As ICollection(Of Venta)

End Class
