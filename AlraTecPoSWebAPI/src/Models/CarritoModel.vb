Namespace Models

    ''' <summary>
    ''' IdCarrito is a plain Integer, so an unset cart id reads as zero. Fecha is nullable, and
    ''' Nothing means no date was given.
    ''' </summary>
    Public Class CarritoModel

        ''' <summary>
        ''' Id del Carrito (Software)
        ''' </summary>
        Public Property IdCarrito As Integer

        ''' <summary>
        ''' Identificador del TIPO (para distinguir si el pedido es  Mostrador o Web)
        ''' </summary>
        Public Property IdTipoPedido As String

        ''' <summary>
        ''' fecha del carrito
        ''' </summary>
        Public Property Fecha As System.Nullable(Of Date)

        ''' <summary>
        ''' Both are free text; this model does not check them against known statuses or branches.
        ''' </summary>
        Public Property IdStatus As String

        Public Property IdSucursal As String

        ''' <summary>
        ''' Nothing in these dates means the value was not recorded, not a default date.
        ''' </summary>
        Public Property FechaCreacion As System.Nullable(Of Date)

        Public Property FechaEdicion As System.Nullable(Of Date)

        ''' <summary>
        ''' UUID de IO (IdiomaId) es el parametro que usaremos para buscar los productos que se desplegaran
        ''' </summary>
        Public Property DeviceUUID() As String

        ''' <summary>
        ''' Token de Acceso del usuario (IO)
        ''' </summary>
        Public Property Token() As String


    End Class

    ''' <summary>
    ''' PrecioPublico is a String while the discount, tax and subtotal amounts are nullable Double.
    ''' The price must be converted before any arithmetic, and Nothing in an amount is distinct from
    ''' zero. Double is binary floating point, so sums can carry small rounding differences, such as
    ''' 0.1 + 0.2 giving 0.30000000000000004. The amount and percentage fields for discount, IEPS
    ''' and IVA sit side by side with no check that they agree.
    ''' </summary>
    Public Class CarritoProductoModel

        ''' <summary>
        ''' Id del Carrito Producto
        ''' </summary>
        Public Property IdCarritoProducto As Integer


        ''' <summary>
        ''' Identificador del carrito que debe de existir antes de crear el registro del producto
        ''' </summary>
        Public Property IdCarrito As Integer

        ''' <summary>
        ''' Fecha de generación del producto. La fecha de la venta.
        ''' </summary>
        Public Property Fecha As System.Nullable(Of Date)

        ''' <summary>
        ''' EL identificador de la sucursal dónde se agrego el producto
        ''' </summary>
        Public Property IdSucursal As String

        ''' <summary>
        ''' Usar el columna tal y como la envía la web para identificar el id de acuerdo a los productos WEB
        ''' Producto WEB  es la raiz del producto
        ''' </summary>
        Public Property IdProductoWeb As Integer

        ''' <summary>
        ''' Tomar el nombre del producto WEB  el cuál es la raiz del producto
        ''' </summary>
        Public Property NombreProductoWeb As String

        ''' <summary>
        ''' Código del producto de acuerdo a los tamaños que se tengan vigentes
        ''' </summary>
        Public Property CodigoProducto As String

        ''' <summary>
        ''' Cantidad del producto
        ''' </summary>
        Public Property Cantidad As Integer

        ''' <summary>
        ''' Descripción del tamaño
        ''' </summary>
        Public Property IdTamano As String

        ''' <summary>
        ''' Descripción del tamaño
        ''' </summary>
        Public Property Tamanotxt As String

        ''' <summary>
        ''' Precio de acuerdo al código de producto
        ''' </summary>
        Public Property PrecioPublico As String

        ''' <summary>
        ''' Descuento Monto Total
        ''' </summary>
        Public Property DescuentoMontoTotal As System.Nullable(Of Double)

        ''' <summary>
        ''' Descuento Porcentaje
        ''' </summary>
        Public Property DescuentoPorcentaje As System.Nullable(Of Double)

        ''' <summary>
        ''' IEPS (monto por pieza (basado en un precio especifico))
        ''' </summary>
        Public Property IEPSMonto As System.Nullable(Of Double)

        ''' <summary>
        ''' IEPS  (porcentaje calculado sobre el precio especifico del codigo)
        ''' </summary>
        Public Property IEPSPorcentaje As System.Nullable(Of Double)

        ''' <summary>
        ''' IVA Monto de acuerdo a la cantidad)
        ''' </summary>
        Public Property IVAMonto As System.Nullable(Of Double)

        ''' <summary>
        ''' IVA porcentaje del producto
        ''' </summary>
        Public Property IVAPorcentaje As System.Nullable(Of Double)

        ''' <summary>
        ''' Sub-total del producto
        ''' </summary>
        Public Property SubtotalAntesDeImpuestos As System.Nullable(Of Double)

        ''' <summary>
        ''' Total del producto
        ''' </summary>
        Public Property Subtotal As System.Nullable(Of Double)

        ''' <summary>
        ''' Mensaje a imprimir en la tarjeta
        ''' </summary>
        Public Property MensajeTarjeta As String

        ''' <summary>
        ''' Fecha en la que se creo el carrito
        ''' </summary>
        Public Property FechaCreacion As System.Nullable(Of Date)

        ''' <summary>
        ''' Usuario que crea el registro
        ''' </summary>
        Public Property UsuarioCreacion As String

        ''' <summary>
        ''' Device Info
        ''' </summary>
        Public Property DeviceInfo As DeviceInfoModel

    End Class

End Namespace
