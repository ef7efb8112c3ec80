' What the Web API's sync/getAllTraspasosSucursal route sends, with the members the WinApp reads (same JSON names). Its dates come as DateTime values.
Namespace Models
    ''' <summary>
    ''' The same header and line split as AllTraspasoCVSyncModel, but IdTraspasoSucursal and
    ''' IdTraspasoSucursalProducto are Strings here, so key handling written for the Integer CV keys
    ''' does not fit.
    ''' </summary>
    Public Class AllTraspasoSucursalSyncModel
        Public Property AllTraspasoSucursal As List(Of TraspasoSucursalSyncModel)
        Public Property AllTraspasoSucursalProducto As List(Of TraspasoSucursalProductoSyncModel)
    End Class

    Public Class TraspasoSucursalSyncModel
        Public Property IdTraspasoSucursal As String
        Public Property Folio As String
        Public Property FechaTraspaso As DateTime
        Public Property IdConcesion As String
        Public Property IdAlmacenOrigen As String
        Public Property IdAlmacenDestino As String
        ''' <summary>
        ''' Each header names both an origin branch and a destination branch, where the CV header
        ''' has a single IdSucursal.
        ''' </summary>
        Public Property IdSucursalOrigen As String
        Public Property IdSucursalDestino As String
        Public Property IdStatus As String
        Public Property FechaCreacion As DateTime
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As DateTime?
        Public Property UsuarioEdicion As String
        Public Property FechaRecepcion As DateTime?
        Public Property UsuarioRecepcion As String
    End Class

    Public Class TraspasoSucursalProductoSyncModel
        Public Property IdTraspasoSucursalProducto As String
        Public Property IdTraspasoSucursal As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        ''' <summary>
        ''' Each line carries both CantidadExistencias and CantidadTraspaso as Integers, and the
        ''' class does not relate one to the other.
        ''' </summary>
        Public Property CantidadExistencias As Integer
        Public Property CantidadTraspaso As Integer
        Public Property RecepcionEnSucursal As Boolean?
        Public Property CantidadRecibida As Integer?
        Public Property FechaRecepcion As DateTime?
        Public Property UsuarioRecepcion As String
    End Class
End Namespace
