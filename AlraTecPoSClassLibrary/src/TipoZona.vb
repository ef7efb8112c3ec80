' Lookup record for a zone with an id, name and sort order, plus optional Lat, Lng and Zoom
' values, holding its Sucursal entries.
Imports System.Collections.Generic


Partial Public Class TipoZona
    Public Sub New()
        Me.Sucursal = New HashSet(Of Sucursal)()
    End Sub

    Public Property IdZona As String
    Public Property Nombre As String
    Public Property Lat As System.Nullable(Of Double)
    Public Property Lng As System.Nullable(Of Double)
    Public Property Zoom As System.Nullable(Of Double)
    Public Property Orden As Integer

    Public Overridable Property Sucursal As ICollection(Of Sucursal)

End Class
