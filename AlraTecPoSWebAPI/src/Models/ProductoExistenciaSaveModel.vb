' Carries one product's stock entry for a branch and date as plain auto-properties.
Namespace Models

    Public Class ProductoExistenciaSaveModel

        Public Property IdSucursal() As String

        Public Property Fecha() As Date
        Public Property FechaTxt() As String

        Public Property IdProducto() As Integer
        Public Property CodigoProducto() As String
        Public Property ProductoTxt() As String

        ''' <summary>
        ''' Two independent counts; nothing here reconciles them, and both default to 0.
        ''' </summary>
        Public Property ExistenciasServidor() As Integer
        Public Property ExistenciasSucursal() As Integer


    End Class

End Namespace
