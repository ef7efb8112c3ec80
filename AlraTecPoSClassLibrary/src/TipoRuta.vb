' Lookup record with an id and name, holding the RutaConfiguracion entries that reference it.
Imports System.Collections.Generic


Partial Public Class TipoRuta
    Public Sub New()
        Me.RutaConfiguracion = New HashSet(Of RutaConfiguracion)()
    End Sub

    Public Property IdTipoRuta As String
    Public Property Nombre As String

    Public Overridable Property RutaConfiguracion As ICollection(Of RutaConfiguracion)

End Class
