''' <summary>
''' Holds one StockSugerido record: its Sucursal, date, days to evaluate, two percentage thresholds,
''' an adjustment count, creation and edit audit fields, and nullable sync fields. The constructor
''' starts both child collections as empty HashSets, so items can be added at once. IdSucursal and
''' the Sucursal reference are separate properties that this class does not keep in step.
''' </summary>
Public Class StockSugerido
    Public Sub New()
        Me.StockSugeridoProducto = New HashSet(Of StockSugeridoProducto)
        Me.StockSugeridoProductoFecha = New HashSet(Of StockSugeridoProductoFecha)
    End Sub

    Public Property IdStockSugerido As String
    Public Property IdSucursal As String
    Public Property Fecha As Date
    Public Property DiasAEvaluar As Integer
    Public Property PorcentajeEnRojoParaSugerirCambio As Integer
    Public Property PorcentajeEnVerdeParaSugerirCambio As Integer
    Public Property CantidadProductosAjuste As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String
    Public Property Sync As Boolean?
    Public Property FechaSync As Date?
    Public Property IdSync As Integer?

    Public Overridable Property Sucursal As Sucursal
    Public Overridable Property StockSugeridoProducto As ICollection(Of StockSugeridoProducto)
    Public Overridable Property StockSugeridoProductoFecha As ICollection(Of StockSugeridoProductoFecha)

End Class
