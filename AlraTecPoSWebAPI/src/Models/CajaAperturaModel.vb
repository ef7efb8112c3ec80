' Holds the data of one cash register opening as a plain property bag with no methods, so it only
' carries values that other code sets.
Namespace Models
    Public Class CajaAperturaModel
        Public Property IdCajaApertura As Integer
        Public Property CajaAperturaTxt As String
        ''' <summary>
        ''' Fecha and FechaCreacion are nullable and start as Nothing; the Txt strings are separate
        ''' from the typed values, and nothing here keeps them in step.
        ''' </summary>
        Public Property Fecha As Nullable(Of DateTime)
        Public Property FechaCreacion As Nullable(Of DateTime)
        Public Property FechaTxt As String
        Public Property HoraTxt As String
        Public Property IdTipoTurno As String
        Public Property TurnoTxt As String
        Public Property Cajero As String
        Public Property CajeroNombre As String
        ''' <summary>
        ''' Monto is a non-nullable Double, so it reads 0 when never set.
        ''' </summary>
        Public Property Monto As Double
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdSucursalCaja As Integer
        Public Property SucursalCajaTxt As String
        Public Property IdStatus As String

    End Class
End Namespace
