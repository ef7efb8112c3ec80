' Holds one code record linked to a PromocionPuntos through IdPromocionPuntos and to a Sucursal
' through the string IdSucursal; FechaCreacion is its only date that cannot be Nothing.
Imports System

Public Class PromocionPuntosCodigo
    Public Property IdPromocionPuntosCodigo As Integer

    Public Property IdPromocionPuntos As Integer

    Public Property Codigo As String

    Public Property IdSucursal As String

    ''' <summary>
    ''' Usado is Boolean?, so Nothing is a third state apart from True and False.
    ''' </summary>
    Public Property Usado As Boolean?

    Public Property FechaUso As Date?

    Public Property UsuarioUso As String

    Public Property FechaCreacion As Date

    Public Property UsuarioCreacion As String

    Public Property FechaEdicion As Date?

    Public Property UsuarioEdicion As String

    Public Property Sync As Boolean?

    Public Property FechaSync As Date?

    Public Overridable Property PromocionPuntos As PromocionPuntos

    Public Overridable Property Sucursal As Sucursal

End Class
