' Declares two property-only classes under the Models namespace that carry promotion-by-points
' data and the codes tied to a promotion. Neither class has methods, constructors or validation,
' so callers fill and read every value. No code here keeps the paired Id and Txt fields, or the
' date and text fields, consistent with each other.
Imports AlraTec.PoS.ClassLibrary

Namespace Models

    ''' <summary>
    ''' Mixes non-nullable value properties, which always hold a value (False, 0 or the DateTime
    ''' default), with nullable ones that can be left as Nothing to mean "not given".
    ''' </summary>
    Public Class PromocionPuntosModel

        Public Property IdPromocionPuntos As Integer
        Public Property IdPromocionPuntosDetalle As Integer
        Public Property Nombre As String
        Public Property IdTipoPromocion As String
        Public Property TipoPromocionTxt As String
        Public Property IdTipoPublico As String
        Public Property TipoPublicoTxt As String
        Public Property AplicaProductoMenorPrecio As Boolean
        Public Property IdTipoCatProdSegCompra As String
        Public Property IdTipoCatProdSegDescuento As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        ''' <summary>
        ''' The DateTime values and their Txt and Txt2 strings are separate properties, so setting
        ''' one does not update the others.
        ''' </summary>
        Public Property Fecha As DateTime
        Public Property FechaInicial As DateTime
        Public Property FechaFinal As DateTime
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String
        Public Property FechaInicialTxt2 As String
        Public Property FechaFinalTxt2 As String
        ''' <summary>
        ''' Holds one Boolean per weekday, each defaulting to False, so a new instance has no day
        ''' set.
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
        ''' Both hours are nullable, so a promotion can have no hour limit at all, unlike the
        ''' non-nullable initial and final dates.
        ''' </summary>
        Public Property HoraInicial As DateTime?
        Public Property HoraInicialTxt As String
        Public Property HoraFinal As DateTime?
        Public Property HoraFinalTxt As String
        ''' <summary>
        ''' Amount and percentage are both nullable, and nothing here stops both, or neither, from
        ''' being set.
        ''' </summary>
        Public Property Monto As Double?
        Public Property Porcentaje As Double?
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        Public Property TodasSucursales As Boolean?
        Public Property UrlImagenPoS As String
        Public Property UrlImagenWeb As String
        Public Property IdArchivoImagenPoS As Integer?
        Public Property IdArchivoImagenWeb As Integer?
        Public Property PoS As Boolean
        Public Property Web As Boolean
        Public Property Texto As String
        ''' <summary>
        ''' Typed as Integer rather than Boolean, so it can hold values other than 0 and 1.
        ''' </summary>
        Public Property Automatica As Integer

        Public Property IdCliente As String
        Public Property ClienteTxt As String
        Public Property GenerarCodigos As Boolean?
        Public Property CantidadCodigos As Integer?
        Public Property AplicaAcumulacion As Boolean?
        Public Property AplicaCanje As Boolean?
        Public Property IdAlmacenTraspaso As String

        ''' <summary>
        ''' Auto-properties of List type start as Nothing, not as empty lists, so callers must check
        ''' for Nothing before iterating or adding.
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

    ''' <summary>
    ''' Shares the IdPromocionPuntos name and type with the promotion model, but nothing here
    ''' enforces that the two match.
    ''' </summary>
    Public Class PromocionPuntosCodigoModel

        Public Property IdPromocionPuntosCodigo As Integer
        Public Property IdPromocionPuntos As Integer
        Public Property Codigo As String
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        ''' <summary>
        ''' Nullable Boolean, so a code can be used, unused, or unknown (Nothing).
        ''' </summary>
        Public Property Usado As Boolean?
        Public Property FechaUso As DateTime?
        Public Property FechaUsoTxt As String
        Public Property UsuarioUso As String
        Public Property CajeroTxt As String

        ''' <summary>
        ''' Date is the same type as DateTime in Visual Basic; this one is non-nullable and holds
        ''' the type's default until set, whereas FechaEdicion can stay Nothing.
        ''' </summary>
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As DateTime?
        Public Property UsuarioEdicion As String

    End Class

End Namespace
