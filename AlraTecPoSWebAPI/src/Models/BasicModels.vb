' Declares two plain data classes for order sync: one order-product line holding quantities,
' assembly and transfer flags and dates kept as text, and one order type with a name and sort
' position.
Imports System.ComponentModel.DataAnnotations

Namespace Models

    Public Class PedidoProductoSyncModel2
        ''' <summary>
        ''' Integer? properties can hold Nothing, which is distinct from zero, while the Boolean
        ''' flags default to False when unset.
        ''' </summary>
        Public Property IdPedidoProducto As Integer?

        Public Property IdPedido As Integer?
        ''' <summary>
        ''' Dates stay as strings here, so any parsing or format checking happens elsewhere.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property IdSucursal As String
        Public Property IdProducto As Integer?
        Public Property CodigoProducto As String
        Public Property Cantidad As Integer?
        Public Property CantidadExistencias As Integer?
        Public Property CantidadMax As Integer?
        Public Property CantidadPedidoSugerido As Integer?
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        Public Property CantidadArmado As Integer?
        Public Property EnTraspaso As Boolean
        Public Property Enviado As Boolean
        Public Property CantidadTraspaso As Integer?
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property Orden As Integer?
        Public Property OrdenTxt As String
    End Class

    Public Class TipoPedidoSyncModel
        ''' <summary>
        ''' Unlike the order-product ids, the order type key is a string.
        ''' </summary>
        Public Property IdTipoPedido As String
        Public Property Nombre As String
        Public Property Orden As Integer?
    End Class

End Namespace
