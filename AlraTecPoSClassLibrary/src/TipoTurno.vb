' Lookup record with an id, name and optional order, linked to the CajaApertura and CajaCorte
' records.
Imports System.Collections.Generic


Partial Public Class TipoTurno
    Public Sub New()
        Me.CajaApertura = New HashSet(Of CajaApertura)()
        Me.CajaCorte = New HashSet(Of CajaCorte)()
    End Sub

    Public Property IdTipoTurno As String
    Public Property Nombre As String
    ''' <summary>
    ''' Nullable, unlike the other Orden fields here, so any sorting must handle Nothing.
    ''' </summary>
    Public Property Orden As System.Nullable(Of Integer)

    Public Overridable Property CajaApertura As ICollection(Of CajaApertura)
    Public Overridable Property CajaCorte As ICollection(Of CajaCorte)

End Class
