' Maps the TipoAlta table as a named, orderable lookup entity referenced by AltaProducto and
' SucursalMovimiento records.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoAlta")>
Public Class TipoAlta
    Public Sub New()
        AltaProducto = New HashSet(Of AltaProducto)()
        SucursalMovimiento = New HashSet(Of SucursalMovimiento)()
    End Sub

    ''' <summary>
    ''' The 36-character limit fits a GUID in its hyphenated text form.
    ''' </summary>
    <Key>
    <StringLength(36)>
    Public Property IdTipoAlta() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Property Orden() As Int32

    Public Overridable Property AltaProducto() As ICollection(Of AltaProducto)

    Public Overridable Property SucursalMovimiento() As ICollection(Of SucursalMovimiento)

End Class
