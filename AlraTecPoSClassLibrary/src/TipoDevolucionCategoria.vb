' Maps the TipoDevolucionCategoria table as the parent side of TipoDevolucion, whose optional
' IdTipoDevolucionCategoria points back here.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoDevolucionCategoria")>
Public Class TipoDevolucionCategoria
    Public Sub New()
        ' Empty at construction so a new category can collect return types directly.
        TipoDevolucion = New HashSet(Of TipoDevolucion)()
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoDevolucionCategoria() As String

    <StringLength(250)>
    <Required>
    Public Property Nombre() As String

    Public Property Orden() As Int32

    Public Overridable Property TipoDevolucion() As ICollection(Of TipoDevolucion)

End Class
