' Holds two data-only classes made entirely of auto-properties, with no logic, validation or links
' between them.
Namespace Models

    ''' <summary>
    ''' Groups version strings, Boolean check flags and nullable numeric totals, all independent and
    ''' freely settable.
    ''' </summary>
    Public Class SyncModel3

        Public Property IdSucursal As String
        Public Property WinAppVer As String
        Public Property WebAPIVer As String
        Public Property WebAppVer As String
        Public Property DBVer As String

        ''' <summary>
        ''' Boolean flags default to False, so an unassigned check reads the same as a failed one.
        ''' </summary>
        Public Property AppVersionOK As Boolean

        Public Property WebAPIVersionOK As Boolean
        Public Property WinAppVersionOK As Boolean
        Public Property DBVersionOK As Boolean

        Public Property VentasOK As Boolean
        Public Property FacturasOK As Boolean
        Public Property ExistenciasOK As Boolean

        ''' <summary>
        ''' Double? allows Nothing, keeping an absent figure distinct from a real 0.
        ''' </summary>
        Public Property VentasTotal As Double?
        Public Property VentasPagoTotal As Double?
        Public Property VentasProductoTotal As Double?
        Public Property VentasPiezas As Double?

        Public Property FacturasClienteCantidad As Double?
        Public Property FacturasClienteTotal As Double?
        Public Property FacturasClienteVentasCantidad As Double?
        Public Property FacturasClienteVentasTotal As Double?

        Public Property FacturasGlobalCantidad As Double?
        Public Property FacturasGlobalTotal As Double?
        Public Property FacturasGlobalVentasCantidad As Double?
        Public Property FacturasGlobalVentasTotal As Double?

        Public Property ExistenciasCantidad As Double?
        Public Property ExistenciasTotal As Double?

        ''' <summary>
        ''' Like the other String properties, this is Nothing until assigned.
        ''' </summary>
        Public Property SyncTxt As String

    End Class

    ''' <summary>
    ''' Carries a single text value and nothing else.
    ''' </summary>
    Public Class SoporteModel

        Public Property Texto As String

    End Class

End Namespace
