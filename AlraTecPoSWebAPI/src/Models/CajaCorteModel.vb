' Holds one cash register closing record, linked to an opening by IdCajaApertura, along with its
' balances and an outcome flag and message on the same object.
Namespace Models
    Public Class CajaCorteModel
        Public Property IdCajaCorte As Integer
        Public Property IdCajaApertura As Integer
        Public Property Fecha As Nullable(Of DateTime)
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property HoraTxt As String
        Public Property IdTipoTurno As String
        Public Property TurnoTxt As String
        Public Property Cajero As String
        Public Property CajeroNombre As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdAlmacen As String
        Public Property IdSucursalCaja As Integer
        Public Property SucursalCajaTxt As String
        Public Property IdStatus As String
        ''' <summary>
        ''' The balances are nullable, so an unset amount stays Nothing rather than 0.
        ''' </summary>
        Public Property SaldoInicial As Nullable(Of Double)
        Public Property Venta As Nullable(Of Double)
        Public Property SaldoFinal As Nullable(Of Double)
        ''' <summary>
        ''' Ok is a plain Boolean that reads False until set, and Msg travels with it on the same
        ''' record.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property Msg As String
    End Class
End Namespace
