' Maps the TipoInventario table as an inventory type that must belong to one TipoAlmacen and is
' referenced by SucursalInventario records.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoInventario")>
Public Class TipoInventario
    Public Sub New()
        SucursalInventario = New HashSet(Of SucursalInventario)
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoInventario() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    ''' <summary>
    ''' Required, so every instance must name a TipoAlmacen; this pairs with the TipoAlmacen
    ''' navigation and its inverse TipoAlmacen.TipoInventario.
    ''' </summary>
    <Required>
    <StringLength(36)>
    Public Property IdTipoAlmacen() As String

    Public Property Orden() As Int32

    Public Overridable Property SucursalInventario() As ICollection(Of SucursalInventario)

    Public Overridable Property TipoAlmacen() As TipoAlmacen
End Class
