' Defines lookup types for order levels, payment types, order types, platforms, process types,
' promotion types and audience types, each keyed by a string Id and carrying a Nombre. Most also
' carry an Orden value for ordering. They have no methods and share no state. Every collection
' property starts as an empty HashSet, so callers can add items at once without a null check.
' Single references such as Pais or SATFormaPago start as Nothing.
Imports System
Imports System.Collections
Imports System.Collections.Generic

Public Class TipoNivelPedido
    Public Property IdTipoNivelPedido As String
    Public Property Nombre As String
    Public Property Orden As Integer

    ''' <summary>
    ''' Each of the fourteen collections below is a separate HashSet instance, so an order added to
    ''' one does not appear in the others. Re-adding an item the set already holds is ignored, as
    ''' judged by SucursalPedido's own equality.
    ''' </summary>
    Public Overridable Property SucursalPedido As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido1 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido2 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido3 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido4 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido5 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido6 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido7 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido8 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido9 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido10 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido11 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido12 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)
    Public Overridable Property SucursalPedido13 As ICollection(Of SucursalPedido) = New HashSet(Of SucursalPedido)

End Class
Public Class TipoPago
    Public Property IdTipoPago As String
    Public Property Nombre As String
    Public Property NombreTicket As String
    Public Property MostrarTerminacionTicket As Boolean
    ''' <summary>
    ''' Nothing here means no invoice position is set, which is distinct from 0.
    ''' </summary>
    Public Property OrdenFactura As Nullable(Of Integer)
    ''' <summary>
    ''' This string Id and the SATFormaPago reference below are separate properties. Nothing in this
    ''' class keeps them matching.
    ''' </summary>
    Public Property IdFormaPago As String

    Public Overridable Property VentaPago As ICollection(Of VentaPago) = New HashSet(Of VentaPago)
    Public Overridable Property SATFormaPago As SATFormaPago
    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
Public Class TipoPedido
    Public Property IdTipoPedido As String
    Public Property Nombre As String
    ''' <summary>
    ''' Unlike the Integer Orden in TipoNivelPedido, which defaults to 0, this one can be Nothing.
    ''' </summary>
    Public Property Orden As Nullable(Of Integer)

    Public Overridable Property Pedido As ICollection(Of Pedido) = New HashSet(Of Pedido)
    Public Overridable Property Carrito As ICollection(Of Carrito) = New HashSet(Of Carrito)

End Class
Public Class TipoPlataforma
    Public Property IdTipoPlataforma As String
    Public Property Nombre As String
    Public Property Orden As Integer
    Public Property RazonSocial As String
    Public Property RFC As String
    Public Property IdPais As String
    Public Property IdEstado As String
    Public Property IdMunicipio As String
    Public Property Direccion As String
    Public Property NumeroExterior As String
    Public Property NumeroInterior As String
    Public Property IdColonia As String
    ''' <summary>
    ''' This holds the code as text, while the CodigoPostal1 reference below points to a
    ''' CodigoPostal object. The reference needs the numeric suffix because this property already
    ''' uses the name CodigoPostal.
    ''' </summary>
    Public Property CodigoPostal As String
    Public Property Email As String
    Public Property Email2 As String
    Public Property Telefono1 As String
    Public Property Telefono2 As String
    Public Property IdCliente As String
    ''' <summary>
    ''' Both commissions are nullable, so Nothing means no commission is recorded, which is distinct
    ''' from 0.0.
    ''' </summary>
    Public Property ComisionPT As Nullable(Of Double)
    Public Property ComisionCV As Nullable(Of Double)

    Public Overridable Property CodigoPostal1 As CodigoPostal
    Public Overridable Property Colonia As Colonia
    Public Overridable Property Estado As Estado
    Public Overridable Property Municipio As Municipio
    Public Overridable Property Pais As Pais
    Public Overridable Property Factura As ICollection(Of Factura) = New HashSet(Of Factura)

End Class
Public Class TipoProceso
    Public Property IdTipoProceso As String
    Public Property Nombre As String

    Public Overridable Property SucursalMovimiento As ICollection(Of SucursalMovimiento) = New HashSet(Of SucursalMovimiento)
    Public Overridable Property Tag As ICollection(Of Tag) = New HashSet(Of Tag)

End Class
Public Class TipoPromocion
    Public Property IdTipoPromocion As String
    Public Property Nombre As String
    Public Property Orden As Nullable(Of Integer)
    ''' <summary>
    ''' These three flags are tri-state. In a VB If test, a flag that is Nothing behaves as False,
    ''' so an unset flag is treated the same as an explicit False unless HasValue is checked.
    ''' </summary>
    Public Property ValeEmpresarial As Nullable(Of Boolean)
    Public Property Cupon As Nullable(Of Boolean)
    Public Property PublicoGeneral As Nullable(Of Boolean)

    Public Overridable Property Promocion As ICollection(Of Promocion) = New HashSet(Of Promocion)
    Public Overridable Property PromocionPuntos As ICollection(Of PromocionPuntos) = New HashSet(Of PromocionPuntos)

End Class
Public Class TipoPublico
    Public Property IdTipoPublico As String
    Public Property Nombre As String
    Public Property Orden As Nullable(Of Integer)
    ''' <summary>
    ''' Only this type, of the two that carry Promocion and PromocionPuntos collections, adds a
    ''' free-text Detalle.
    ''' </summary>
    Public Property Detalle As String

    Public Overridable Property Promocion As ICollection(Of Promocion) = New HashSet(Of Promocion)
    Public Overridable Property PromocionPuntos As ICollection(Of PromocionPuntos) = New HashSet(Of PromocionPuntos)

End Class
