''' <summary>
''' Stores one code issued for a promotion, with its Sucursal, use state and audit fields; Usado and
''' Sync are nullable, so Nothing is a third state besides True and False.
''' </summary>
Public Class PromocionCodigo
    Public Property IdPromocionCodigo As Integer
    Public Property IdPromocion As Integer
    Public Property Codigo As String
    Public Property IdSucursal As String
    Public Property Usado As Nullable(Of Boolean)
    Public Property FechaUso As Nullable(Of Date)
    Public Property UsuarioUso As String
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of Date)
    Public Property UsuarioEdicion As String
    Public Property Sync As Nullable(Of Boolean)
    Public Property FechaSync As Nullable(Of Date)

    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Promocion As Promocion

End Class
