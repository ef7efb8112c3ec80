' Stores one branch order schedule per season type, with a text value for each weekday in both the
' Baja and Alta groups, plus a Msg and Ok result pair.
Namespace Models
    Public Class SucursalPedidoModel
        Public Property IdSucursalPedido As Integer
        Public Property IdSucursal As String
        Public Property IdTipoTemporada As String
        Public Property Baja_Lun As String
        Public Property Baja_Mar As String
        Public Property Baja_Mie As String
        Public Property Baja_Jue As String
        Public Property Baja_Vie As String
        Public Property Baja_Sab As String
        Public Property Baja_Dom As String
        Public Property Alta_Lun As String
        Public Property Alta_Mar As String
        Public Property Alta_Mie As String
        Public Property Alta_Jue As String
        Public Property Alta_Vie As String
        Public Property Alta_Sab As String
        Public Property Alta_Dom As String
        ''' <summary>
        ''' Hora and HoraTxt hold the time in two forms, and nothing here keeps them in step, so
        ''' whoever sets one must also set the other.
        ''' </summary>
        Public Property Hora As Nullable(Of Date)
        Public Property HoraTxt As String
        Public Property Msg As String
        Public Property Ok As Boolean
    End Class
End Namespace
