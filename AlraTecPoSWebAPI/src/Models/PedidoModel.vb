' Defines two order data shapes with no behavior. PedidoModel describes one order for display:
' each identifier has a matching text field, and there are progress flags plus Ok and Msg fields.
' PedidoSaveModel carries the input for saving an order line, including quantities and a nested
' list of products.
Imports AlraTec.PoS.LogicaDB
Imports SKIA.FuncionesComunes.v14
Imports System.Collections.Generic

Imports AlraTec.PoS.DAL
Imports AlraTec.PoS.Servicio.WCFServicioEFactura
Imports System.Web.Http
Imports AlraTec.PoS.GSuite
Namespace Models


    Public Class PedidoModel

#Region "Declaraciones"
        Public Property IdPedido As Integer
        Public Property Folio As String
        Public Property IdTipoPedido As String
        Public Property TipoPedidoTxt As String
        ''' <summary>
        ''' Fecha is a real Date, while FechaTxt and FechaTxt2 hold separately formatted text, and
        ''' nothing here keeps them in step.
        ''' </summary>
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property EnArmado As Boolean
        Public Property Armado As Boolean
        Public Property EnTraspaso_Ant_Tunel As Boolean
        Public Property EnTraspaso_Ant_Aduana As Boolean
        Public Property Enviado As Boolean
        Public Property IdTemporada As String
        Public Property TemporadaTxt As String
        Public Property IdNivel As String
        Public Property NivelTxt As String
        ''' <summary>
        ''' Nullable, so Nothing marks an order with no send date; FechaEnvioTxt is set
        ''' independently of it.
        ''' </summary>
        Public Property FechaEnvio As Date?
        Public Property FechaEnvioTxt As String
        Public Property Comentarios As String
        ''' <summary>
        ''' Three-state, so it can be Nothing, True or False, unlike the plain Boolean flags above,
        ''' which default to False.
        ''' </summary>
        Public Property Sync As Boolean?
        Public Property Ok As Boolean
        Public Property Msg As String

#End Region

    End Class
    Public Class PedidoSaveModel

#Region "Declaraciones"
        Public Property IdPedido As Integer
        Public Property IdPedidoProducto As Integer

        Public Property IdArchivo As Integer
        ''' <summary>
        ''' Held as a String here, unlike PedidoModel.Fecha, so any date parsing falls to the code
        ''' that reads it.
        ''' </summary>
        Public Property Fecha As String
        Public Property FechaTxt As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property Folio As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        ''' <summary>
        ''' The four quantities are plain Integers that default to 0 when not supplied.
        ''' </summary>
        Public Property Cantidad As Integer
        Public Property CantidadPedido As Integer
        Public Property CantidadArmado As Integer
        Public Property CantidadTraspaso As Integer
        Public Property Armado As Boolean
        Public Property Enviado As Boolean
        Public Property IdTemporada As String
        Public Property IdNivel As String
        Public Property FechaRecepcionTxt As String
        Public Property UsuarioRecepcion As String
        Public Property Comentarios As String
        ''' <summary>
        ''' Not initialized, so it is Nothing unless the caller assigns a list.
        ''' </summary>
        Public Property AllProductos As List(Of ProductoSaveModel)

#End Region

    End Class

End Namespace
