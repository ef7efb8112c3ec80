' Plain data classes with only auto-implemented properties and no logic. They hold
' stock-suggestion results per product and per product date, order and transfer quantities per
' product, stock addition records, and one branch's product list. Records can be matched across
' classes by shared key fields such as IdStockSugerido, IdStockSugeridoProducto and IdProducto.
' With Option Strict on, assigning other types into the Integer, Double or Nullable properties
' needs an explicit conversion.
Option Explicit On
Option Strict On
Imports AlraTec.PoS.ClassLibrary
Namespace Models


    Public Class StockSugeridoProductoSyncModel

        Public Property IdStockSugeridoProducto As String
        Public Property IdStockSugerido As String
        ''' <summary>
        ''' IdProducto is an Integer in every class, while every other identifier in these models is
        ''' a String.
        ''' </summary>
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String

        ''' <summary>
        ''' Only three levels exist, but the percentage and quantity groups below each add a fourth
        ''' band, Azul, which has no level of its own.
        ''' </summary>
        Public Property NivelRojo As Integer
        Public Property NivelAmarillo As Integer
        Public Property NivelVerde As Integer

        Public Property PorcentajeRojo As Double
        Public Property PorcentajeAmarillo As Double
        Public Property PorcentajeVerde As Double
        Public Property PorcentajeAzul As Double

        Public Property CantidadRojo As Integer
        Public Property CantidadAmarillo As Integer
        Public Property CantidadVerde As Integer
        Public Property CantidadAzul As Integer

        Public Property Sugerencia As Boolean
        ''' <summary>
        ''' Nullable, so a missing suggested level stays Nothing instead of defaulting to 0, which
        ''' would look the same as a real level of zero.
        ''' </summary>
        Public Property SugerenciaNivelVerde As Nullable(Of Integer)
        Public Property SugerenciaAjuste As String
        Public Property SugerenciaError As String

    End Class
    Public Class StockSugeridoProductoFechaSyncModel

        Public Property IdStockSugeridoProductoFecha As String
        Public Property IdStockSugeridoProducto As String
        Public Property IdStockSugerido As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String

        ''' <summary>
        ''' The date is text, unlike the DateTime Fecha in ProductoAltaModel, so it must be parsed
        ''' before any date arithmetic.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property Existencia As Integer

        ''' <summary>
        ''' These are four independent flags, and nothing here stops more than one of them being
        ''' True for the same date.
        ''' </summary>
        Public Property Rojo As Boolean
        Public Property Amarillo As Boolean
        Public Property Verde As Boolean
        Public Property Azul As Boolean
    End Class
    Public Class ProductoPedidoModel
        'If the Model and the Entity has the same Property names, then you can map between each object.

        Public Property IdProducto As Integer

        Public Property ProductoTxt As String
        Public Property CodigoProducto As String

        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property OrdenCategoria As Integer

        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property OrdenTipoSegmento As Integer

        Public Property IdStatus As String
        Public Property CantidadExistencias As Integer
        Public Property CantidadMax As Integer
        Public Property CantidadPedidoSugerido As Integer
        Public Property CantidadPedido As Integer

        Public Property CantidadTraspaso As Integer

        Public Property AjusteStock As Boolean
        Public Property AjusteStockCantidad As Integer

    End Class
    Public Class ProductoAltaModel
        'If the Model and the Entity has the same Property names, then you can map between each object.

        Public Property IdProducto As Integer

        Public Property ProductoTxt As String
        Public Property CodigoProducto As String

        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property OrdenCategoria As Integer

        Public Property IdTipoSegmento As String
        Public Property TipoSegmentoTxt As String
        Public Property OrdenTipoSegmento As Integer

        Public Property IdStatus As String
        Public Property CantidadExistencias As Integer
        Public Property CantidadAlta As Integer

        Public Property IdTipoAlta As String
        Public Property TipoAltaTxt As String
        ''' <summary>
        ''' DateTime is a value type, so an unset Fecha holds DateTime.MinValue rather than Nothing.
        ''' </summary>
        Public Property Fecha As DateTime
        Public Property IdAlta As String
        Public Property UsuarioCreacion As String
        Public Property Folio As String

    End Class

    Public Class ProductosPorSucursalModel
        ''' <summary>
        ''' This property has no initializer, so it is Nothing until a list is assigned.
        ''' </summary>
        Public Property AllExistencias As List(Of ProductoExistenciaModel)
        Public Property IdSucursal As String
        Public Property Sucursal As String
    End Class
End Namespace
