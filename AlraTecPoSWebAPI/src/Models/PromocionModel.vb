Namespace Models
    ''' <summary>
    ''' Holds promotion data as plain auto-properties with no logic or validation, so unset members
    ''' keep their type defaults: Nothing for String and List, False for Boolean, and
    ''' DateTime.MinValue for DateTime.
    ''' </summary>
    Public Class PromocionModel
        Public Property IdPromocion As Integer
        Public Property IdPromocionDetalle As Integer

        Public Property Nombre As String
        Public Property IdTipoPromocion As String
        Public Property TipoPromocionTxt As String
        Public Property IdTipoPublico As String
        Public Property TipoPublicoTxt As String
        ''' <summary>
        ''' Because this is a plain Boolean, an unset value reads as False and cannot be told apart
        ''' from an explicit False.
        ''' </summary>
        Public Property AplicaProductoMenorPrecio As Boolean
        Public Property IdTipoCatProdSegCompra As String
        Public Property IdTipoCatProdSegDescuento As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property Fecha As DateTime
        Public Property FechaInicial As DateTime
        Public Property FechaFinal As DateTime
        ''' <summary>
        ''' These text fields sit beside the DateTime values, but nothing here keeps the two forms
        ''' in sync.
        ''' </summary>
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String
        Public Property FechaInicialTxt2 As String
        Public Property FechaFinalTxt2 As String
        ''' <summary>
        ''' The seven day flags each default to False; nothing in the class ties them to DiasTxt.
        ''' </summary>
        Public Property Domingo As Boolean
        Public Property Lunes As Boolean
        Public Property Martes As Boolean
        Public Property Miercoles As Boolean
        Public Property Jueves As Boolean
        Public Property Viernes As Boolean
        Public Property Sabado As Boolean
        Public Property DiasTxt As String
        Public Property HorasTxt As String
        ''' <summary>
        ''' Nullable, so HasValue is False until a time is assigned.
        ''' </summary>
        Public Property HoraInicial As Nullable(Of DateTime)
        Public Property HoraInicialTxt As String
        Public Property HoraFinal As Nullable(Of DateTime)
        Public Property HoraFinalTxt As String
        ''' <summary>
        ''' Monto and Porcentaje are both optional, and the class does not stop both or neither from
        ''' being set.
        ''' </summary>
        Public Property Monto As Nullable(Of Double)
        Public Property Porcentaje As Nullable(Of Double)
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property SucursalTxt2 As String
        ''' <summary>
        ''' Three states are possible here (Nothing, True, False), set separately from IdSucursal
        ''' and AllSucursales.
        ''' </summary>
        Public Property TodasSucursales As Nullable(Of Boolean)

        Public Property UrlImagenPoS As String
        Public Property UrlImagenWeb As String
        Public Property IdArchivoImagenPoS As Nullable(Of Integer)
        Public Property IdArchivoImagenWeb As Nullable(Of Integer)

        Public Property PoS As Boolean
        Public Property Web As Boolean
        Public Property Texto As String
        ''' <summary>
        ''' An Integer rather than a Boolean, so it starts at 0.
        ''' </summary>
        Public Property Automatica As Integer

        Public Property IdCliente As String
        Public Property ClienteTxt As String
        Public Property GenerarCodigos As Nullable(Of Boolean)
        Public Property CantidadCodigos As Nullable(Of Integer)
        Public Property IdAlmacenTraspaso As String

        ''' <summary>
        ''' None of these lists is created here, so each is Nothing until assigned and Add on it
        ''' would fail.
        ''' </summary>
        Public Property AllCategoriasCompra As List(Of String)
        Public Property AllCategoriasDescuento As List(Of String)
        Public Property AllProductosCompra As List(Of String)
        Public Property AllProductosDescuento As List(Of String)
        Public Property AllProductosRegalo As List(Of String)
        Public Property AllSegmentosCompra As List(Of String)
        Public Property AllSegmentosDescuento As List(Of String)
        Public Property AllSucursales As List(Of String)
    End Class
End Namespace
