' Lookup record with an id, name and sort order, holding the SucursalPedido entries that reference
' it.
Imports System.Collections.Generic


Partial Public Class TipoTemporada
    Public Sub New()
        Me.SucursalPedido = New HashSet(Of SucursalPedido)()
    End Sub

    Public Property IdTipoTemporada As String
    Public Property Nombre As String
    Public Property Orden As Integer

    Public Overridable Property SucursalPedido As ICollection(Of SucursalPedido)

End Class
