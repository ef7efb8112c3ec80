' Holds values placed on a map per branch, with MaxValue carried beside the points.
Namespace Models
Public Class MapDataModel
    Public Property MaxValue As Double
    Public Property AllPoints As List(Of MapDataPointModel)
End Class

Public Class MapDataPointModel
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    ''' <summary>
    ''' Lat and Lng are nullable, so a point may arrive without coordinates.
    ''' </summary>
    Public Property Lat As Nullable(Of Double)
    Public Property Lng As Nullable(Of Double)
    Public Property Valor As Double
    Public Property ValorTxt As String
End Class

End Namespace
