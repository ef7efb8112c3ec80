' Maps the TipoBaja table as a named, orderable lookup entity referenced by SucursalMovimiento and
' BajaProducto records.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoBaja")>
Public Class TipoBaja
    Public Sub New()
        SucursalMovimiento = New HashSet(Of SucursalMovimiento)
        BajaProducto = New HashSet(Of BajaProducto)
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoBaja() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    ''' <summary>
    ''' Non-nullable, so an instance whose Orden is never set holds 0.
    ''' </summary>
    Public Property Orden() As Int32

    Public Overridable Property SucursalMovimiento() As ICollection(Of SucursalMovimiento)

    Public Overridable Property BajaProducto() As ICollection(Of BajaProducto)

End Class
