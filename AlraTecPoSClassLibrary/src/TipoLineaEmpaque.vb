' Maps the TipoLineaEmpaque table as a named, orderable lookup entity that Producto records
' reference.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoLineaEmpaque")>
Public Class TipoLineaEmpaque
    Public Sub New()
        Producto = New HashSet(Of Producto)
    End Sub
    ''' <summary>
    ''' Key marks IdLineaEmpaque as the key even though its name omits the Tipo prefix.
    ''' </summary>
    <Key>
    <StringLength(36)>
    Public Property IdLineaEmpaque() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Property Orden() As Int32

    Public Overridable Property Producto() As ICollection(Of Producto)

End Class
