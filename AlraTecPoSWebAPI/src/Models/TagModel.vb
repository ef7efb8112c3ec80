' Holds one tag record alongside its product, lot, category and status identifiers and their
' matching display text.
Namespace Models
Public Class TagModel

    Public Property IdTag As Integer


    Public Property Tag As String

    Public Property TagTxt As String

    Public Property IdProducto As Integer

    Public Property ProductoTxt As String

    Public Property CodigoProducto As String


    Public Property IdLote As String

    ''' <summary>
    ''' Cantidad and CantidadRecibida are independent Integers, and nothing here ties one to the
    ''' other.
    ''' </summary>
    Public Property Cantidad As Integer

    Public Property CantidadRecibida As Integer


    Public Property IdCategoria As String

    Public Property CategoriaTxt As String


    Public Property IdStatus As String

    Public Property StatusTxt As String

End Class
End Namespace
