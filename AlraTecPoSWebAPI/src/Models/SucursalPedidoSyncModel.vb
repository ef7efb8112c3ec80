' Plain record with fourteen string fields, one Baja and one Alta per weekday suffix, plus an
' optional Hora; no logic.
Namespace Models
Public Class SucursalPedidoSyncModel
    Public Property IdSucursalPedido As Integer
    Public Property IdSucursal As String
    Public Property IdTipoTemporada As String
    ''' <summary>
    ''' Strings, so no format or range is checked.
    ''' </summary>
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
    ''' Nullable, so it stays Nothing when no value is set.
    ''' </summary>
    Public Property Hora As Nullable(Of Date)
End Class
End Namespace
