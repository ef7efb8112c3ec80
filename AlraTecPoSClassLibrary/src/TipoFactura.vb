' Maps the TipoFactura table as a named, orderable lookup entity that Factura records reference.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("TipoFactura")>
Public Class TipoFactura
    Public Sub New()
        Factura = New HashSet(Of Factura)()
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoFactura() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    ''' <summary>
    ''' An unset Orden defaults to 0, since Int32 is not nullable.
    ''' </summary>
    Public Property Orden() As Int32

    Public Overridable Property Factura() As ICollection(Of Factura)

End Class
