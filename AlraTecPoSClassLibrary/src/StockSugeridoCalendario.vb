''' <summary>
''' Holds an identified date range with comments; nothing checks that FechaInicial precedes
''' FechaFinal.
''' </summary>
Public Class StockSugeridoCalendario
    Public Property IdStockSugeridoCalendario As String
    Public Property FechaInicial As Date
    Public Property FechaFinal As Date
    Public Property Comentarios As String
End Class
