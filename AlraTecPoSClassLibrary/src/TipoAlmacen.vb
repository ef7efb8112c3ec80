' Maps the TipoAlmacen table as a lookup entity that Almacen and TipoInventario records refer to.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoAlmacen")>
Public Class TipoAlmacen
    Public Sub New()
        ' Collections start empty so a new instance can take Add calls without a Nothing check.
        Almacen = New HashSet(Of Almacen)
        TipoInventario = New HashSet(Of TipoInventario)
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoAlmacen() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Property Orden() As Int32

    Public Overridable Property Almacen() As ICollection(Of Almacen)

    Public Overridable Property TipoInventario() As ICollection(Of TipoInventario)

End Class
