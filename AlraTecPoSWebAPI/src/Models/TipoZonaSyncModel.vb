' Plain settable record, no logic.
Namespace Models
Public Class TipoZonaSyncModel
    Public Property IdZona As String
    Public Property Nombre As String
    ''' <summary>
    ''' Lat, Lng and Zoom stay Nothing when unset; Orden defaults to zero.
    ''' </summary>
    Public Property Lat As Nullable(Of Double)
    Public Property Lng As Nullable(Of Double)
    Public Property Zoom As Nullable(Of Double)
    Public Property Orden As Integer
End Class
End Namespace
