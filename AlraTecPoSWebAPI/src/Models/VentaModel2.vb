' Plain data classes with no logic that describe a sale and its totals, platform flags and
' payments. VentaModel2 and VentaModel3 store Fecha as a Date, while VentaSaveModel stores it as a
' String and adds line items, user, device, keypress, loyalty-point and result fields. None of the
' list properties has an initializer, so each stays Nothing until a caller assigns it.
Namespace Models
    Public Class VentaModel2
        Public Property Id As Integer
        Public Property IdVenta As Integer
        Public Property Ticket As String
        Public Property IdTipoVenta As String
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property DescuentoMonto As Double
        Public Property IEPSMonto As Double
        Public Property IEPSPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Total As Double
        ''' <summary>
        ''' Uber, Rappi, Didi and Vale are independent Booleans, so nothing in this class stops more
        ''' than one from being True at once.
        ''' </summary>
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        Public Property Vale As Boolean
        Public Property PedidoPlataforma As String
        Public Property Pago As PagoModel
        ''' <summary>
        ''' AllPagos and AllPagosOtros share the element type PagoVentaModel, so the two lists are
        ''' told apart only by which property holds them.
        ''' </summary>
        Public Property AllPagos As List(Of PagoVentaModel)
        Public Property AllPagosOtros As List(Of PagoVentaModel)
    End Class
    ''' <summary>
    ''' VentaModel3 repeats every VentaModel2 member and adds IdSucursal, SucursalTxt and
    ''' AllPartidas; it does not inherit, so a member added to one class must be copied to the other
    ''' by hand.
    ''' </summary>
    Public Class VentaModel3
        Public Property Id As Integer
        Public Property IdVenta As Integer
        Public Property Ticket As String
        Public Property IdTipoVenta As String
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property DescuentoMonto As Double
        Public Property IEPSMonto As Double
        Public Property IEPSPorcentaje As Double
        Public Property IVAMonto As Double
        Public Property IVAPorcentaje As Double
        Public Property SubtotalAntesDeImpuestos As Double
        Public Property Total As Double
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        Public Property Vale As Boolean
        Public Property PedidoPlataforma As String
        Public Property Pago As PagoModel
        Public Property AllPagos As List(Of PagoVentaModel)
        Public Property AllPagosOtros As List(Of PagoVentaModel)
        ''' <summary>
        ''' These line items use ProductoVentaModel2, while VentaSaveModel's AllPartidas uses
        ''' ProductoVentaModel.
        ''' </summary>
        Public Property AllPartidas As List(Of ProductoVentaModel2)
    End Class
    Public Class VentaSaveModel
        Public Property Id As Integer
        Public Property IdVenta As Integer
        Public Property Ticket As String
        Public Property IdTipoVenta As String
        ''' <summary>
        ''' Fecha is a String here rather than a Date, so this class enforces no date format.
        ''' </summary>
        Public Property Fecha As String
        Public Property FechaTxt As String
        Public Property Facturado As Boolean
        Public Property Cobrado As Boolean
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean
        Public Property PedidoPlataforma As String
        Public Property Vale As Boolean
        ''' <summary>
        ''' IdVale is nullable, so Nothing stays distinct from an id of 0.
        ''' </summary>
        Public Property IdVale As Integer?
        Public Property IdCajaApertura As Integer
        Public Property IdSucursalCaja As Integer
        Public Property AllPartidas As List(Of ProductoVentaModel)
        Public Property Pago As PagoModel
        Public Property Usuario As UsuarioSaveModel
        Public Property DeviceInfo As DeviceInfoModel
        Public Property AllKeyPressed As List(Of String)
        ''' <summary>
        ''' Ok and Msg let the same object carry a success flag and a message alongside the sale
        ''' data.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String
        ''' <summary>
        ''' The points fields are Integer?, so Nothing stays distinct from zero points.
        ''' </summary>
        Public Property PuntosAcumulables As Integer?
        Public Property PuntosCanjeables As Integer?
        Public Property PuntosAcumulados As Integer?
        Public Property IdUsuarioWeb As Integer?
        Public Property FolioUsuarioWeb As String
    End Class
End Namespace
