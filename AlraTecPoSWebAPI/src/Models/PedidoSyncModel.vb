' Holds an order header as a flat set of public properties for synchronization, with no logic.
' Callers read and write each field directly.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
    ''' <summary>
    ''' Clase para sincronizacion modelo Pedido
    ''' </summary>
    Public Class PedidoSyncModel
        Public Property IdPedido As Integer
        Public Property Folio As String
        Public Property IdTipoPedido As String
        ''' <summary>
        ''' Fecha is a plain Date and falls back to Date.MinValue when unset. The audit dates
        ''' further down are Date? and can be Nothing.
        ''' </summary>
        Public Property Fecha As Date
        ''' <summary>
        ''' Each ...Txt String sits beside its Date field as an independent property. No code here
        ''' converts between them, so whoever fills one must fill the other.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property IdArchivo As Integer?
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        ''' <summary>
        ''' Two separate traspaso flags here, where the product-line model has a single EnTraspaso.
        ''' </summary>
        Public Property EnTraspaso_Ant_Tunel As Boolean
        Public Property EnTraspaso_Ant_Aduana As Boolean
        Public Property Enviado As Boolean
        Public Property IdRutaConfiguracion As String
        Public Property IdCamion As String
        Public Property IdChofer As Integer?
        Public Property Orden As Integer?
        Public Property IdTemporada As String
        Public Property IdNivel As String
        Public Property Comentarios As String
        ''' <summary>
        ''' The creation, send, edit and reception groups each pair a nullable date with its text
        ''' form and a user name.
        ''' </summary>
        Public Property FechaCreacion As Date?
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEnvio As Date?
        Public Property FechaEnvioTxt As String
        Public Property UsuarioEnvio As String
        Public Property FechaEdicion As Date?
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        Public Property FechaRecepcion As Date?
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
        Public Property IdSync As Integer?
    End Class
End Namespace
