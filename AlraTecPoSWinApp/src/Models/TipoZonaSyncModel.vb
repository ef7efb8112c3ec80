' Plain property containers with no logic: a zone record, and an aggregate that groups inventory
' headers, inventory product lines and movements into three lists. The Date properties and their
' Txt string companions are set independently, and nothing here checks that they agree.
Namespace Models

#Region "Lista Zonas"

    Public Class TipoZonaSyncModel
        Public Property IdZona As String
        Public Property Nombre As String
        ''' <summary>
        ''' Lat, Lng and Zoom are nullable, so a zone may have no map position, while Orden is a
        ''' plain Integer that defaults to 0 when unset.
        ''' </summary>
        Public Property Lat As Double?
        Public Property Lng As Double?
        Public Property Zoom As Double?
        Public Property Orden As Integer
    End Class

#End Region

#Region "Existencias y Movimientos"

    Public Class AllExistenciasSyncModel
        Public Property AllSucursalInventario As List(Of SucursalInventarioSyncModel)
        Public Property AllSucursalInventarioProducto As List(Of SucursalInventarioProductoSyncModel)
        Public Property AllSucursalMovimiento As List(Of SucursalMovimientoSyncModel)

        ''' <summary>
        ''' All three lists start empty rather than Nothing, so callers can Add to them or loop over
        ''' them at once. Assigning Nothing to a property later removes that guarantee.
        ''' </summary>
        Public Sub New()
            AllSucursalInventario = New List(Of SucursalInventarioSyncModel)
            AllSucursalInventarioProducto = New List(Of SucursalInventarioProductoSyncModel)
            AllSucursalMovimiento = New List(Of SucursalMovimientoSyncModel)
        End Sub
    End Class

    Public Class SucursalInventarioSyncModel
        Public Property IdSucursalInventario As Integer
        Public Property IdTipoInventario As String
        Public Property Fecha As Date
        Public Property FechaTxt As String

        Public Property IdSucursal As String
        Public Property IdAlmacen As String
        Public Property IdStatus As String
        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String

        ''' <summary>
        ''' Edit and inventory dates are nullable, so a record may have none. Fecha and
        ''' FechaCreacion are plain Date values that default to Date.MinValue when unset.
        ''' </summary>
        Public Property FechaEdicion As Nullable(Of Date)
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String

        Public Property FechaInventario As Nullable(Of Date)
        Public Property FechaInventarioTxt As String
    End Class

    Public Class SucursalInventarioProductoSyncModel
        Public Property IdSucursalInventarioProducto As Integer
        ''' <summary>
        ''' Holds the same kind of Integer key as SucursalInventarioSyncModel.IdSucursalInventario,
        ''' but nothing here enforces that a matching header exists.
        ''' </summary>
        Public Property IdSucursalInventario As Integer
        Public Property Fecha As Date
        Public Property FechaTxt As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property IdStatus As String
        ''' <summary>
        ''' Both quantities are stored side by side, and no difference between them is computed
        ''' here.
        ''' </summary>
        Public Property CantidadExistencias As Integer
        Public Property CantidadInventario As Integer

        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String

        Public Property FechaEdicion As Nullable(Of Date)
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
    End Class

#End Region
End Namespace
