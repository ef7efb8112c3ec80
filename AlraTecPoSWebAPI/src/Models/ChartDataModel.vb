' Shapes chart data as shared labels plus datasets, each holding styled x/y points.
Namespace Models
Public Class ChartDataModel
    Public Property labels As List(Of String)
    Public Property datasets As List(Of ChartDatasetModel)
End Class

Public Class ChartDatasetModel
    Public Property label As String
    Public Property data As List(Of ChartPointModel)
    Public Property borderColor As String
    Public Property borderWidth As Integer
    Public Property backgroundColor As String
End Class
''' <summary>
''' Each point pairs a text x value with a numeric y value.
''' </summary>
Public Class ChartPointModel
    Public Property x As String
    Public Property y As Double
End Class

End Namespace
