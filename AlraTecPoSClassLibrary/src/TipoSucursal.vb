' Lookup record with an id and name, holding the Sucursal entries that reference it.
Imports System.Collections.Generic


Partial Public Class TipoSucursal
    Public Sub New()
        Me.Sucursal = New HashSet(Of Sucursal)()
    End Sub

    Public Property IdTipoSucursal As String
    Public Property Nombre As String

    Public Overridable Property Sucursal As ICollection(Of Sucursal)

End Class
