' Defines small lookup models: a generic Id and Texto pair plus warehouse and payment type shapes.
Namespace Models
#Region "Catalogo generico"
    Public Class CatalogoModel
        Public Property Id As String
        Public Property Texto As String
    End Class
    Public Class AlmacenModel
        Public Property IdAlmacen As String
        Public Property Nombre As String
        Public Property NombreCorto As String
        Public Property IdTipoAlmacen As String
        ''' <summary>
        ''' Orden is a non-nullable Integer, so an unset value reads 0.
        ''' </summary>
        Public Property Orden As Integer
    End Class

    Public Class TipoPagoModel
        Public Property IdTipoPago As String
        Public Property Nombre As String
    End Class
#End Region
End Namespace
