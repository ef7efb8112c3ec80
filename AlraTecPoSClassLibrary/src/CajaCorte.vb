''' <summary>
''' Holds one cash-register closing record: its keys, shift, branch and cashier, a starting balance,
''' a sales amount, an ending balance, audit and sync fields, linked objects and its set of Venta.
''' </summary>
Public Class CajaCorte
    Public Sub New()
        ' Starting Venta11 as an empty set lets callers add sales right away without a null check.
        Venta11 = New HashSet(Of Venta)
    End Sub

    Public Property IdCajaCorte As Integer
    Public Property IdCajaApertura As Integer
    Public Property Fecha As Date
    Public Property IdTipoTurno As String
    Public Property IdSucursal As String
    Public Property IdSucursalCaja As Integer
    Public Property Cajero As String
    Public Property SaldoInicial As Double
    Public Property Venta1 As Double
    Public Property SaldoFinal As Double
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    Public Property IdStatus As String
    ''' <summary>
    ''' The nullable sync fields keep an unset sync state as Nothing rather than False or zero.
    ''' </summary>
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Integer?

    Public Overridable Property CajaApertura As CajaApertura
    Public Overridable Property SucursalCaja As SucursalCaja
    Public Overridable Property TipoTurno As TipoTurno
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal

    Public Overridable Property Venta11 As ICollection(Of Venta)
End Class
