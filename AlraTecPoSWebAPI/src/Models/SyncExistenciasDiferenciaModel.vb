' Shapes for SyncExistencias differences: a short reference by Tipo and IdSucMov, a fuller record
' with header fields, and that record's product lines.
Namespace Models
Public Class SyncExistenciasDiferenciaModel
    Public Property Tipo As String
    Public Property IdSucMov As Integer
End Class


Public Class SyncExistenciasDiferenciaModel2
    Public Property Tipo As String
    Public Property Id As String
    Public Property Folio As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property Fecha As Date
    Public Property FechaTxt As String
    Public Property Detalle As String
    Public Property IdTipoMovimiento As String
    ''' <summary>
    ''' CantidadMovs is stored separately from AllProductos, and nothing here keeps it equal to the
    ''' list's count.
    ''' </summary>
    Public Property CantidadMovs As Integer
    ''' <summary>
    ''' Initialised with New, so AllProductos starts as an empty list rather than Nothing and items
    ''' can be added without a null check.
    ''' </summary>
    Public Property AllProductos As New List(Of SyncExistenciasProductoModel)
End Class

Public Class SyncExistenciasProductoModel
    Public Property IdSucursalMovimiento As Integer
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property ProductoTxt As String
    Public Property Cantidad As Integer

End Class
End Namespace
