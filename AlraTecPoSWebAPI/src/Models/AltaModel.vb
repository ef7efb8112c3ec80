Imports System.Collections.Generic

Namespace Models

    ''' <summary>
    ''' An alta (stock addition) of a branch as the web app lists and shows it.
    ''' </summary>
    Public Class AltaModel
        Public Property IdAlta As String
        Public Property Folio As String
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property Ok As Boolean
        Public Property Msg As String
    End Class

    ''' <summary>
    ''' An alta as the web app sends it to be saved or deleted; the date arrives as text.
    ''' </summary>
    Public Class AltaSaveModel
        Public Property IdAlta As String
        Public Property Folio As String
        Public Property FechaTxt As String
        Public Property FechaTxt2 As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property AllProductos As List(Of ProductoAltaModel)
    End Class

    ''' <summary>
    ''' Altas a branch sends to the central server; each product points to its alta through IdAlta.
    ''' </summary>
    Public Class AllAltaSyncModel
        Public Property AllAlta As List(Of AltaSyncModel)
        Public Property AllAltaProducto As List(Of AltaProductoSyncModel)
    End Class

    Public Class AltaSyncModel
        Public Property IdAlta As String
        Public Property FechaTxt As String
        Public Property Folio As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
    End Class

    Public Class AltaProductoSyncModel
        Public Property IdAltaProducto As String
        Public Property IdAlta As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property CantidadExistencias As Integer
        Public Property CantidadAlta As Integer
        Public Property IdTipoAlta As String
    End Class

End Namespace
