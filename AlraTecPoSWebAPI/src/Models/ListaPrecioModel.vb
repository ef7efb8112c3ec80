' Describes price-list rows: one model per product entry with prices and tax figures, and one per
' branch link with a checked flag.
Namespace Models
Public Class ListaPrecioProductoModel
    Public Property IdListaPrecioProducto As Integer
    Public Property IdListaPrecio As Integer
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property ProductoTxt As String
    Public Property IdCategoria As String
    Public Property CategoriaTxt As String
    ''' <summary>
    ''' Each Txt property carries display text beside the matching id.
    ''' </summary>
    Public Property IdStatus As String
    Public Property StatusTxt As String
    ''' <summary>
    ''' Prices and tax figures are Double, so they are binary floating-point and can show rounding.
    ''' </summary>
    Public Property PrecioLista As Double
    Public Property PrecioPublico As Double
    Public Property IEPSPorcentaje As Double
    Public Property IEPSMonto As Double
    Public Property IVAPorcentaje As Double
    Public Property IVAMonto As Double

End Class

Public Class ListaPrecioSucursalModel
    Public Property IdListaPrecioSucursal As Integer
    Public Property IdListaPrecio As Integer
    Public Property IdSucursal As String
    Public Property SucursalTxt As String
    ''' <summary>
    ''' An unset value defaults to False.
    ''' </summary>
    Public Property [Checked] As Boolean


End Class

End Namespace
