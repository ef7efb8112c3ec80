' Plain property classes with no behaviour: ProductoConfiguracionModel holds one product's full
' configuration together with its kit lines and two lists of branch settings,
' ProductoConfiguracionModel2 is a smaller shape that pairs each Id with a text field,
' ProductoKitModel holds one kit line, and AllProductoSyncModel groups three lists into one
' object. None of them validates its values.
Imports Newtonsoft.Json.Linq

Namespace Models

    ''' <summary>
    ''' Ok and Msg sit beside the product data, so one instance carries both the product and a
    ''' status flag with its text.
    ''' </summary>
    Public Class ProductoConfiguracionModel

        Public Property IdProducto As Integer

        Public Property CodigoProducto As String

        Public Property Nombre As String

        Public Property IdCategoria As String

        Public Property IdTipoSegmento As String

        Public Property IdStatus As String

        Public Property Barcode As String

        Public Property UtilizaTagRFID As Boolean

        Public Property ProductosPorTagRFID As Integer

        Public Property Imagen As String

        Public Property UrlImagenPoS As String

        Public Property UrlImagenWeb As String

        ''' <summary>
        ''' Nullable, so Nothing can mean no file is linked, which a plain Integer could only show
        ''' as 0.
        ''' </summary>
        Public Property IdArchivoImagenPoS As Integer?

        Public Property IdArchivoImagenWeb As Integer?

        ' Configuración:
        Public Property IEPS As Double?

        Public Property IVA As Double?

        Public Property IdClaveProdServicio As String

        Public Property IdClaveUnidad As String

        Public Property Sucursal As Boolean

        Public Property PedidoManual As Boolean

        Public Property PedidoAutomatico As Boolean

        Public Property MaximoSucursal As Integer
        Public Property MedioSucursal As Integer
        Public Property MinimoSucursal As Integer

        Public Property PesoEnKilos As Double

        Public Property Kit As Boolean

        ''' <summary>
        ''' The lists have no initializer and stay Nothing until assigned, so callers must check
        ''' them before iterating.
        ''' </summary>
        Public Property AllProductoKit As List(Of ProductoKitModel)


        ' Sucursal
        Public Property AllSucursalProducto1N As List(Of ProductoExistenciaConfigModel)

        Public Property AllSucursalProducto3N As List(Of ProductoExistenciaConfigModel)

        Public Property Ok As Boolean
        Public Property Msg As String

    End Class

    Public Class ProductoConfiguracionModel2

        Public Property IdProducto As Integer

        Public Property CodigoProducto As String

        Public Property ProductoTxt As String

        Public Property Nombre As String

        Public Property IdCategoria As String

        Public Property CategoriaTxt As String


        Public Property IdTipoSegmento As String

        Public Property TipoSegmentoTxt As String


        Public Property IdStatus As String

        Public Property StatusTxt As String


        Public Property Kit As Boolean

    End Class

    ''' <summary>
    ''' Links IdProductoCompra to IdProductoIncluido with an integer Cantidad, and also carries its
    ''' own IdProducto and category fields.
    ''' </summary>
    Public Class ProductoKitModel

        Public Property IdProductoKit As Integer

        Public Property IdProductoCompra As Integer

        Public Property CodigoProductoCompra As String

        Public Property IdProductoIncluido As Integer

        Public Property CodigoProductoIncluido As String

        Public Property Cantidad As Integer
        Public Property IdProducto As Integer

        Public Property CodigoProducto As String

        Public Property ProductoTxt As String

        Public Property IdCategoria As String

        Public Property CategoriaTxt As String

    End Class


#Region "Sincronización con PoS"
    ''' <summary>
    ''' Groups products, kit lines and files so that one object carries all three lists. Each list
    ''' is Nothing until it is set.
    ''' </summary>
    Public Class AllProductoSyncModel
        Public Property AllProductos As List(Of ProductoSyncModel)
        Public Property AllProductosKit As List(Of ProductoKitSyncModel)
        Public Property AllArchivos As List(Of ArchivoSyncModel)
    End Class

#End Region

End Namespace
