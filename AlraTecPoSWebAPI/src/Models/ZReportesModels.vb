' Two plain property classes with no behavior, one per record kind; their dates travel as text and
' their sync fields are nullable, and nothing here converts, validates or links them.
Imports System.Web

Namespace Models
    Public Class CajaAperturaSyncModel
        Public Property IdCajaApertura As Integer
        Public Property FechaTxt As String
        Public Property IdTipoTurno As String
        Public Property Cajero As String
        Public Property Monto As Double
        Public Property IdSucursal As String
        Public Property IdSucursalCaja As Integer
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        ''' <summary>
        ''' Nullable, so an absent value stays Nothing instead of defaulting to False; the same
        ''' holds for IdSync.
        ''' </summary>
        Public Property Sync As Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As Nullable(Of Integer)
    End Class

    Public Class CajaCorteSyncModel
        Public Property IdCajaCorte As Integer
        ''' <summary>
        ''' Same name and type as the first class's key, but no code here ties the two records
        ''' together.
        ''' </summary>
        Public Property IdCajaApertura As Integer
        Public Property FechaTxt As String
        Public Property IdTipoTurno As String
        Public Property IdSucursal As String
        Public Property IdSucursalCaja As Integer
        Public Property Cajero As String
        ''' <summary>
        ''' SaldoInicial, Venta and SaldoFinal are independent Doubles; no property computes one
        ''' from the others.
        ''' </summary>
        Public Property SaldoInicial As Double
        Public Property Venta As Double
        Public Property SaldoFinal As Double
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        Public Property Sync As Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As Nullable(Of Integer)
    End Class
End Namespace
