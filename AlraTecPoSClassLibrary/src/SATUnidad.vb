''' <summary>
''' Catalog row keyed by the string IdClaveUnidad. The constructor creates empty HashSets for
''' Producto and VentaProducto, so related rows can be added right after construction without null
''' checks.
''' </summary>
Public Class SATUnidad

    Public Sub New()

        Me.Producto = New HashSet(Of Producto)
        Me.VentaProducto = New HashSet(Of VentaProducto)

    End Sub

    Public Property IdClaveUnidad As String

    Public Property Nombre As String

    Public Property IdStatus As String

    Public Overridable Property Producto As ICollection(Of Producto)

    Public Overridable Property VentaProducto As ICollection(Of VentaProducto)

End Class
