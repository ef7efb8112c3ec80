' Holds one product row for a report, with category text, category sort order and weight in
' kilograms.
Namespace Models
    Public Class ProductoReporteModel
        Public Property CodigoProducto As String
        Public Property Nombre As String
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property PesoEnKilos As Double
        Public Property OrdenCategoria As Integer
    End Class

End Namespace
