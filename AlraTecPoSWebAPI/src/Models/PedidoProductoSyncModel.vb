' Holds one product line of an order as a flat set of public properties for synchronization. It
' has no logic of its own, so callers set and read every value directly.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
    ''' <summary>
    ''' Clase para sincronizacion modelo PedidoProducto
    ''' </summary>
    Public Class PedidoProductoSyncModel
        Public Property IdPedidoProducto As Integer
        Public Property IdPedido As Integer
        Public Property Fecha As Date
        Public Property IdSucursal As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property Cantidad As Integer
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        Public Property CantidadArmado As Integer
        Public Property EnTraspaso As Boolean
        Public Property Enviado As Boolean
        Public Property CantidadTraspaso As Integer
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' Orden and IdSync are Integer? and can be Nothing. Every other Integer here defaults to 0
        ''' and every Boolean to False when not set.
        ''' </summary>
        Public Property Orden As Integer?
        ''' <summary>
        ''' Nothing in this class derives OrdenTxt from Orden, so the caller sets the two
        ''' separately.
        ''' </summary>
        Public Property OrdenTxt As String
        Public Property IdSync As Integer?
    End Class
End Namespace
