' Links one PromocionPuntos to one Sucursal, using the integer IdPromocionPuntos and the string
' IdSucursal as keys.
Imports System

Public Class PromocionPuntosSucursal
    Public Property IdPromocionPuntosSucursal As Integer

    Public Property IdPromocionPuntos As Integer

    Public Property IdSucursal As String

    Public Overridable Property PromocionPuntos As PromocionPuntos

    Public Overridable Property Sucursal As Sucursal

End Class
