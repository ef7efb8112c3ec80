' Holds a reduced order header for synchronization. It has no Date-typed property: FechaTxt and
' the four audit ...Txt fields carry every date as text, so callers must format and parse dates
' themselves.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
    Public Class PedidoSyncModel2
        Public Property IdPedido As Integer
        Public Property FechaTxt As String
        Public Property IdSucursal As String
        Public Property Folio As String
        Public Property IdTipoPedido As String
        Public Property IdStatus As String
        ''' <summary>
        ''' Only the Armado and Enviado flags are kept. EnArmado and the traspaso flags of
        ''' PedidoSyncModel are not part of this shape.
        ''' </summary>
        Public Property Armado As Boolean
        Public Property Enviado As Boolean
        Public Property IdTemporada As String
        Public Property IdNivel As String
        Public Property Comentarios As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEnvioTxt As String
        Public Property UsuarioEnvio As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
    End Class
End Namespace
