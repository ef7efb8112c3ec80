' Maps the TipoMovimiento table as a lookup entity, with no ordering column, referenced by
' SucursalMovimiento records.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoMovimiento")>
Public Class TipoMovimiento
    Public Sub New()
        ' Empty at construction so a new instance never exposes Nothing here.
        SucursalMovimiento = New HashSet(Of SucursalMovimiento)()
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoMovimiento() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Overridable Property SucursalMovimiento() As ICollection(Of SucursalMovimiento)

End Class
