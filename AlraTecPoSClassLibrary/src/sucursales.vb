''' <summary>
''' Two data-only classes that hold record fields and linked objects, with no behavior of their own.
''' SucursalMovimiento pairs identifier properties with object references, and several references
''' share a type. SucursalPedido holds seven Baja_ and seven Alta_ string values, one per weekday
''' suffix, plus fourteen TipoNivelPedido references. Nothing here keeps an identifier and its
''' reference in step, so setting one leaves the other unchanged.
''' </summary>
Public Class SucursalMovimiento
    Public Property IdSucursalMovimiento As Integer
    Public Property Fecha As Date
    Public Property IdTipoProceso As String
    Public Property IdTipoMovimiento As String
    Public Property IdSucursal As String
    Public Property IdAlmacenOrigen As String
    Public Property IdAlmacenDestino As String
    ''' <summary>
    ''' These three are Nullable, so read Value only after checking HasValue; otherwise an
    ''' InvalidOperationException is thrown.
    ''' </summary>
    Public Property IdPedido As Nullable(Of Integer)
    Public Property IdTraspasoCV As Nullable(Of Integer)
    Public Property IdVenta As Nullable(Of Integer)
    ''' <summary>
    ''' A plain Integer defaults to 0, so an unset product cannot be told apart from one whose id is
    ''' 0.
    ''' </summary>
    Public Property IdProducto As Integer
    Public Property CodigoProducto As String
    ''' <summary>
    ''' In a VB condition such as If Kit Then, a Nothing value is treated as False.
    ''' </summary>
    Public Property Kit As Nullable(Of Boolean)
    ''' <summary>
    ''' Nothing here checks the range, so a negative or zero quantity is accepted.
    ''' </summary>
    Public Property Cantidad As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    ''' <summary>
    ''' Sync, FechaSync and IdSync are set independently, so any mix of Nothing and set values can
    ''' occur.
    ''' </summary>
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)
    Public Property IdSync As Nullable(Of Integer)
    Public Property IdProductoCompra As Nullable(Of Integer)
    Public Property CodigoProductoCompra As String
    ''' <summary>
    ''' This is a String, while IdTraspasoCV and IdTraspasoPT are Nullable Integer, so these keys
    ''' cannot be compared directly.
    ''' </summary>
    Public Property IdTraspasoSucursal As String
    Public Property IdSucursalOrigen As String
    Public Property IdSucursalDestino As String
    Public Property IdBaja As String
    Public Property IdTipoBaja As String
    Public Property IdTraspasoPT As Nullable(Of Integer)
    Public Property IdAlta As String
    Public Property IdTipoAlta As String

    ''' <summary>
    ''' Almacen and Almacen1 have the same type, and nothing here says which one matches
    ''' IdAlmacenOrigen or IdAlmacenDestino.
    ''' </summary>
    Public Overridable Property Almacen As Almacen
    Public Overridable Property Almacen1 As Almacen
    ''' <summary>
    ''' The three Sucursal references and the three Sucursal ids are not paired by this code.
    ''' </summary>
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Sucursal1 As Sucursal
    Public Overridable Property Sucursal2 As Sucursal
    Public Overridable Property TipoMovimiento As TipoMovimiento
    Public Overridable Property TipoProceso As TipoProceso
    Public Overridable Property TraspasoSucursal As TraspasoSucursal
    Public Overridable Property Baja As Baja
    Public Overridable Property TipoBaja As TipoBaja
    Public Overridable Property Alta As Alta
    Public Overridable Property TipoAlta As TipoAlta
    ''' <summary>
    ''' Producto and Producto1 are likewise unpaired with IdProducto and IdProductoCompra.
    ''' </summary>
    Public Overridable Property Producto As Producto
    Public Overridable Property Producto1 As Producto
End Class

Public Class SucursalPedido
    Public Property IdSucursalPedido As Integer
    Public Property IdSucursal As String
    Public Property IdTipoTemporada As String
    Public Property Baja_Lun As String
    Public Property Baja_Mar As String
    Public Property Baja_Mie As String
    Public Property Baja_Jue As String
    Public Property Baja_Vie As String
    Public Property Baja_Sab As String
    Public Property Baja_Dom As String
    Public Property Alta_Lun As String
    Public Property Alta_Mar As String
    Public Property Alta_Mie As String
    Public Property Alta_Jue As String
    Public Property Alta_Vie As String
    Public Property Alta_Sab As String
    Public Property Alta_Dom As String
    ''' <summary>
    ''' Nullable, so a schedule may have no Hora.
    ''' </summary>
    Public Property Hora As Nullable(Of Date)

    Public Overridable Property Sucursal As Sucursal
    ''' <summary>
    ''' The pairing of these fourteen references with the fourteen weekday strings is not fixed
    ''' here.
    ''' </summary>
    Public Overridable Property TipoNivelPedido As TipoNivelPedido
    Public Overridable Property TipoNivelPedido1 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido2 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido3 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido4 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido5 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido6 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido7 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido8 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido9 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido10 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido11 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido12 As TipoNivelPedido
    Public Overridable Property TipoNivelPedido13 As TipoNivelPedido
    Public Overridable Property TipoTemporada As TipoTemporada
End Class
