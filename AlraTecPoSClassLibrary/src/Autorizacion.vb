''' <summary>
''' These are plain data classes for point-of-sale records: stock additions and removals per
''' product, uploaded files, notices and cash-register openings. None of them has behaviour. Related
''' records are linked in two ways: by Id fields holding the other record's key, and by Overridable
''' properties holding the related object itself. Classes that own many children create empty
''' HashSet collections in their constructor, so children can be added at once.
''' </summary>
Public Class AltaProducto
    Public Property IdAltaProducto As String
    Public Property IdAlta As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadExistencias As Integer
    Public Property CantidadAlta As Integer
    Public Property IdTipoAlta As String
    ''' <summary>
    ''' These three are nullable, so a record can carry no sync data at all. The same trio recurs on
    ''' Baja, BajaProducto and CajaApertura.
    ''' </summary>
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)

    ''' <summary>
    ''' Each of these object properties matches an Id field above (Alta with IdAlta, TipoAlta with
    ''' IdTipoAlta, Producto with IdProducto). The code does not keep each pair in step, so anyone
    ''' setting one must set the other.
    ''' </summary>
    Public Overridable Property Alta As Alta
    Public Overridable Property TipoAlta As TipoAlta
    Public Overridable Property Producto As Producto
End Class

Public Class Archivo
    ''' <summary>
    ''' Every collection starts empty rather than Nothing, so code can call Add on a new Archivo
    ''' straight away. Assigning Nothing to one later would make such calls fail.
    ''' </summary>
    Public Sub New()
        Pedido = New HashSet(Of Pedido)
        Promocion = New HashSet(Of Promocion)
        Promocion1 = New HashSet(Of Promocion)
        PromocionPuntos = New HashSet(Of PromocionPuntos)
        PromocionPuntos1 = New HashSet(Of PromocionPuntos)
        Producto = New HashSet(Of Producto)
        Producto1 = New HashSet(Of Producto)
    End Sub

    Public Property IdArchivo As Integer
    Public Property Fecha As Date
    Public Property NombreArchivo As String
    Public Property NombreArchivoOriginal As String
    Public Property Accion As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    ''' <summary>
    ''' Unlike FechaCreacion, this date is nullable, so Nothing means no edit date has been
    ''' recorded.
    ''' </summary>
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String

    Public Overridable Property Pedido As ICollection(Of Pedido)
    ''' <summary>
    ''' Promocion and Promocion1 are two separate collections of the same type. An Archivo can
    ''' therefore be linked to promotions through two distinct associations, and the same holds for
    ''' the PromocionPuntos and Producto pairs.
    ''' </summary>
    Public Overridable Property Promocion As ICollection(Of Promocion)
    Public Overridable Property Promocion1 As ICollection(Of Promocion)
    Public Overridable Property PromocionPuntos As ICollection(Of PromocionPuntos)
    Public Overridable Property PromocionPuntos1 As ICollection(Of PromocionPuntos)
    Public Overridable Property Producto As ICollection(Of Producto)
    Public Overridable Property Producto1 As ICollection(Of Producto)
End Class

Public Class Aviso
    Public Property IdAviso As String
    Public Property Texto As String
    Public Property IdStatus As String

    Public Overridable Property Status As Status
End Class

Public Class Baja
    Public Sub New()
        SucursalMovimiento = New HashSet(Of SucursalMovimiento)
        BajaProducto = New HashSet(Of BajaProducto)
    End Sub

    ''' <summary>
    ''' The key here is a String, while Archivo and CajaApertura use Integer keys, so code that
    ''' looks records up must use the matching key type.
    ''' </summary>
    Public Property IdBaja As String
    Public Property Fecha As Date
    Public Property Folio As String
    Public Property IdSucursal As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)

    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property SucursalMovimiento As ICollection(Of SucursalMovimiento)
    Public Overridable Property BajaProducto As ICollection(Of BajaProducto)
End Class

Public Class BajaProducto
    Public Property IdBajaProducto As String
    ''' <summary>
    ''' This must equal the IdBaja of the Baja whose BajaProducto collection holds this line.
    ''' </summary>
    Public Property IdBaja As String
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    Public Property CantidadExistencias As Integer
    Public Property CantidadBaja As Integer
    Public Property IdTipoBaja As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)

    Public Overridable Property Baja As Baja
    Public Overridable Property TipoBaja As TipoBaja
    Public Overridable Property Producto As Producto
End Class

Public Class CajaApertura
    Public Sub New()
        CajaCorte = New HashSet(Of CajaCorte)
        Venta = New HashSet(Of Venta)
    End Sub

    Public Property IdCajaApertura As Integer
    Public Property Fecha As Date
    Public Property IdTipoTurno As String
    Public Property Cajero As String
    Public Property Monto As Double
    ''' <summary>
    ''' Two branch references coexist: IdSucursal matches Sucursal, and IdSucursalCaja matches
    ''' SucursalCaja.
    ''' </summary>
    Public Property IdSucursal As String
    Public Property IdSucursalCaja As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property IdStatus As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of DateTime)
    Public Property IdSync As Nullable(Of Integer)

    Public Overridable Property SucursalCaja As SucursalCaja
    Public Overridable Property TipoTurno As TipoTurno
    Public Overridable Property CajaCorte As ICollection(Of CajaCorte)
    Public Overridable Property Status As Status
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Venta As ICollection(Of Venta)
End Class
