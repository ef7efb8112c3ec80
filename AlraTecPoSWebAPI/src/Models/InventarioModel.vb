' Plain data containers for an inventory header and its product lines, with no behaviour of their
' own. InventarioModel and InventarioSaveModel share the same fields, except that only
' InventarioModel has a typed Fecha, so a save object holds its dates only as text.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
Public Class InventarioModel
    Public Property IdInventario As Integer
    Public Property Fecha As Date
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdAlmacen As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    ''' <summary>
    ''' Ok and Msg sit beside the data fields, so one object carries a status flag and text along
    ''' with the inventory.
    ''' </summary>
    Public Property Ok As Boolean
    Public Property Msg As String
    ''' <summary>
    ''' Declared without New, so the list is Nothing until something assigns it.
    ''' </summary>
    Public Property AllProductos As List(Of ProductoInventarioModel)
End Class

Public Class InventarioSaveModel
    Public Property IdInventario As Integer
    Public Property FechaTxt As String
    Public Property FechaTxt2 As String
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    Public Property IdAlmacen As String
    Public Property IdStatus As String
    Public Property StatusTxt As String
    Public Property Ok As Boolean
    Public Property Msg As String
    Public Property AllProductos As List(Of ProductoInventarioModel)
End Class

''' <summary>
''' Pairs a branch inventory line with its product, both typed from AlraTec.PoS.ClassLibrary.
''' </summary>
Public Class InventarioTemporalModel
    Public Property InventarioProducto As SucursalInventarioProducto
    Public Property Producto As Producto
End Class
End Namespace
