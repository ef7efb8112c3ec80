' Holds one branch's snapshot as plain properties with no logic: an identifier, four version
' strings, a set of numeric totals and counts, and one trailing text field.
Namespace Models
Public Class SyncModel3

    ''' <summary>
    ''' The String properties have no initialiser, so each stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property IdSucursal As String

    Public Property WinAppVer As String
    Public Property WebAPIVer As String
    Public Property WebAppVer As String
    Public Property DBVer As String

    ''' <summary>
    ''' Every numeric figure, counts included, is a Double that starts at 0.0, so a figure that is
    ''' never assigned reads as zero rather than needing a null check.
    ''' </summary>
    Public Property VentasTotal As Double = 0.0
    Public Property VentasPagoTotal As Double = 0.0
    Public Property VentasProductoTotal As Double = 0.0
    Public Property VentasPiezas As Double = 0.0

    Public Property FacturasClienteCantidad As Double = 0.0
    Public Property FacturasClienteTotal As Double = 0.0
    Public Property FacturasClienteVentasCantidad As Double = 0.0
    Public Property FacturasClienteVentasTotal As Double = 0.0

    Public Property FacturasGlobalCantidad As Double = 0.0
    Public Property FacturasGlobalTotal As Double = 0.0
    Public Property FacturasGlobalVentasCantidad As Double = 0.0
    Public Property FacturasGlobalVentasTotal As Double = 0.0

    Public Property ExistenciasCantidad As Double = 0.0
    Public Property ExistenciasTotal As Double = 0.0
    Public Property Existencias As Double = 0.0

    Public Property UsuariosWebCantidad As Double = 0.0
    Public Property UsuariosWebPuntos As Double = 0.0

    Public Property VentaPuntosCantidad As Double = 0.0
    Public Property VentaPuntosAcumulados As Double = 0.0
    Public Property VentaPuntosCanjeados As Double = 0.0


    Public Property SyncTxt As String

End Class
End Namespace
