' Maps the TipoLineaPanificacion table as a named, orderable lookup entity that Producto records
' reference.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoLineaPanificacion")>
Public Class TipoLineaPanificacion
    Public Sub New()
        Producto = New HashSet(Of Producto)
    End Sub
    ''' <summary>
    ''' The Key attribute, not naming convention, makes IdLineaPanificacion the primary key.
    ''' </summary>
    <Key>
    <StringLength(36)>
    Public Property IdLineaPanificacion() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String


    Public Property Orden() As Int32


    Public Overridable Property Producto() As ICollection(Of Producto)

End Class
