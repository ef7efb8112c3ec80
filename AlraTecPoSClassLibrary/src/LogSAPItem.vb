' Holds one item line of a LogSAP record: item code and description, optional quantity, warehouse
' code, and a serial number with its own optional quantity.
Partial Public Class LogSAPItem
    Public Property IdLogSAPItem As Integer
    Public Property IdLogSAP As Integer
    Public Property ItemCode As String
    Public Property ItemDescription As String
    Public Property Quantity As Nullable(Of Integer)
    Public Property WarehouseCode As String
    Public Property SerialNumber As String
    Public Property SerialNumberQuantity As Nullable(Of Integer)
    Public Overridable Property LogSAP As LogSAP

End Class
