Imports System.Web
Imports AlraTec.PoS.ClassLibrary

Namespace Models

    ''' <summary>
    ''' Esta clase es para la sincronización con el central de todos los registros de STOCK Sugeridos para venta
    ''' </summary>
    ''' <FechaCreacion>27-NOV-2023</FechaCreacion>
    Public Class AllStockSugeridoSyncModel
        ''' <summary>
        ''' Each list starts empty rather than Nothing, so callers can Add without creating it
        ''' first.
        ''' </summary>
        Property AllStockSugerido As New List(Of StockSugeridoSyncModel)
        Property AllStockSugeridoProducto As New List(Of StockSugeridoProductoSyncModel)
        Property AllStockSugeridoProductoFecha As New List(Of StockSugeridoProductoFechaSyncModel)
    End Class

    ''' <summary>
    ''' Esta clase es para la sincronización con el central de un registro de Stock Sugerido para venta
    ''' </summary>
    ''' <FechaCreacion>27-NOV-2023</FechaCreacion>
    Public Class StockSugeridoSyncModel
        ''' <summary>
        ''' This key is a String, unlike the Integer ids of the points models.
        ''' </summary>
        Property IdStockSugerido As String
        Property IdSucursal As String
        ''' <summary>
        ''' Dates travel as text, so sender and receiver must agree on the format and do the parsing
        ''' themselves.
        ''' </summary>
        Property FechaTxt As String
        Property DiasAEvaluar As Integer
        Property PorcentajeEnRojoParaSugerirCambio As Integer
        Property PorcentajeEnVerdeParaSugerirCambio As Integer
        Property CantidadProductosAjuste As Integer

        Property FechaCreacionTxt As String
        Property UsuarioCreacion As String
        Property FechaEdicionTxt As String
        Property UsuarioEdicion As String
    End Class


End Namespace
