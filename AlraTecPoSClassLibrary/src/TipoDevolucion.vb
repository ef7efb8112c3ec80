' Maps the TipoDevolucion table as a return type with an optional category and linked Tag
' entities.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoDevolucion")>
Public Class TipoDevolucion
    Public Sub New()
        Tag = New HashSet(Of Tag)()
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoDevolucion() As String

    <StringLength(250)>
    <Required>
    Public Property Nombre() As String

    ''' <summary>
    ''' Not Required, so the category link may be absent; pairs with the TipoDevolucionCategoria
    ''' navigation.
    ''' </summary>
    <StringLength(36)>
    Public Property IdTipoDevolucionCategoria() As String

    Public Property Orden() As Int32

    Public Property UsaDefecto() As Boolean

    ''' <summary>
    ''' Has no length limit, unlike the other identifiers.
    ''' </summary>
    Public Property IdAlmacenDevolucion() As String

    Public Overridable Property TipoDevolucionCategoria() As TipoDevolucionCategoria

    Public Overridable Property Tag() As ICollection(Of Tag)

End Class
