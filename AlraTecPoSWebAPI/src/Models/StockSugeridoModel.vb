' Describes one product's stock levels for the client: colour thresholds, a dated list of stock
' readings flagged by colour, per-colour counts and percentages, and a suggestion result.
' StockSugeridoFechaModel is the element type of AllFechas.
Namespace Models
    ''' <summary>
    ''' Para enviar al cliente
    ''' </summary>
    ''' <FechaCreacion>27-Noviembre-2023</FechaCreacion>
    Public Class StockSugeridoModel
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property ProductoTxt As String
        Public Property FechaNivel As DateTime
        Public Property NivelRojo As Integer
        Public Property NivelAmarillo As Integer
        ''' <summary>
        ''' Unlike the red and yellow levels, NivelVerde is nullable, so a product can have no green
        ''' level set.
        ''' </summary>
        Public Property NivelVerde As Integer?

        ''' <summary>
        ''' AllFechas starts as an empty list, so callers can add dated entries without creating it
        ''' first.
        ''' </summary>
        Public Property AllFechas As New List(Of StockSugeridoFechaModel)

        Public Property PorcentajeRojo As Double
        Public Property PorcentajeAmarillo As Double
        Public Property PorcentajeVerde As Double
        Public Property PorcentajeAzul As Double

        Public Property CantidadRojo As Integer
        Public Property CantidadAmarillo As Integer
        Public Property CantidadVerde As Integer
        Public Property CantidadAzul As Integer

        Public Property Sugerencia As Boolean
        Public Property SugerenciaNivelVerde As Integer
        Public Property SugerenciaAjuste As String
        Public Property SugerenciaError As String

    End Class

    Public Class StockSugeridoFechaModel

        Public Property Fecha As DateTime
        Public Property FechaTxt As String
        Public Property Existencias As Integer
        Public Property Rojo As Boolean
        Public Property Amarillo As Boolean
        Public Property Verde As Boolean
        Public Property Azul As Boolean


    End Class

End Namespace
