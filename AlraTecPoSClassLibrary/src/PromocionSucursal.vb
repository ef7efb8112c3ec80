' Links one Promocion to one Sucursal, the Promocion counterpart of PromocionPuntosSucursal.
Imports System

Public Class PromocionSucursal
    Public Property IdPromocionSucursal As Integer

    Public Property IdPromocion As Integer

    Public Property IdSucursal As String

    Public Overridable Property Sucursal As Sucursal

    Public Overridable Property Promocion As Promocion

End Class
