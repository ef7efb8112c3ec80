''' <summary>
''' Holds one record's data as plain properties: an integer id, string ids for the related Sucursal
''' and Status, a name, and nullable creation and edit stamps with user names. Its three collections
''' start as empty HashSets, so a new instance never returns Nothing for them unless reassigned.
''' </summary>
Public Class SucursalCaja
    Public Property IdSucursalCaja As Integer
    Public Property IdSucursal As String
    Public Property Nombre As String
    Public Property IdStatus As String
    Public Property FechaCreacion As Nullable(Of DateTime)
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Nullable(Of DateTime)
    Public Property UsuarioEdicion As String

    Public Overridable Property Status As Status
    Public Overridable Property CajaApertura As ICollection(Of CajaApertura) = New HashSet(Of CajaApertura)
    Public Overridable Property CajaCorte As ICollection(Of CajaCorte) = New HashSet(Of CajaCorte)
    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property Venta As ICollection(Of Venta) = New HashSet(Of Venta)

End Class
