' Carries the suggested-stock result sent to the client, with per-product rows, the evaluation
' parameters, and an Ok flag plus message.
Imports AlraTec.PoS.ClassLibrary

Namespace Models

    ''' <summary>
    ''' Para enviar al cliente
    ''' </summary>
    ''' <FechaCreacion>27-Noviembre-2023</FechaCreacion>
    Public Class AllStockSugeridoModel
        Public Property IdProductoSugerido As String
        Public Property AllProductos As List(Of StockSugeridoModel)
        Public Property DiasAEvaluar As Integer
        Public Property PorcentajeEnRojoParaSugerirCambio As Integer
        Public Property PorcentajeEnVerdeParaSugerirCambio As Integer
        Public Property CantidadProductosAjuste As Integer

        ''' <summary>
        ''' Ok and Msg travel with the data, so one object carries both the result and its status.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String

    End Class

End Namespace
