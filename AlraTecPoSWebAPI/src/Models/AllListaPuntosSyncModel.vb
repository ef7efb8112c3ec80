Imports System.Web
Imports AlraTec.PoS.ClassLibrary

Namespace Models

    ''' <summary>
    ''' Esta clase es para sincronizar con el central todos las Listas de Puntos
    ''' </summary>
    ''' <FechaCreacion>12-JUNIO-2022</FechaCreacion>
    Public Class AllListaPuntosSyncModel
        ''' <summary>
        ''' None of the three lists is initialized, so each stays Nothing until assigned. Check for
        ''' Nothing before iterating.
        ''' </summary>
        Property AllListaPuntos As List(Of ListaPuntosSyncModel)
        Property AllListaPuntosProducto As List(Of ListaPuntosProductoSyncModel)
        Property AllListaPuntosSucursal As List(Of ListaPuntosSucursalSyncModel)
    End Class


    ''' <summary>
    ''' Esta clase es para sincronizar con el central los detalles de una Lista de Puntos
    ''' </summary>
    ''' <FechaCreacion>13-JUNIO-2022</FechaCreacion>
    Public Class ListaPuntosSyncModel
        Property IdListaPuntos As Integer
        Property Nombre As String
        Property IdStatus As String
        Property FechaInicial As DateTime
        Property FechaFinal As DateTime
        Property FechaCreacion As DateTime
        Property UsuarioCreacion As String
        ''' <summary>
        ''' This is nullable, unlike the other dates, so it may carry no value. Read HasValue before
        ''' using it.
        ''' </summary>
        Property FechaEdicion As DateTime?
        Property UsuarioEdicion As String
    End Class

    ''' <summary>
    ''' Esta clase es para sincronizar con el central todos los productos de una Lista de Puntos
    ''' </summary>
    ''' <FechaCreacion>12-JUNIO-2022</FechaCreacion>
    Public Class ListaPuntosProductoSyncModel
        Property IdListaPuntosProducto As Integer
        ''' <summary>
        ''' Has the same name and type as ListaPuntosSyncModel.IdListaPuntos. It is the only field
        ''' that ties a product row to a list.
        ''' </summary>
        Property IdListaPuntos As Integer
        Property IdProducto As Integer
        Property CodigoProducto As String
        Property PuntosAcumulables As Integer
        Property PuntosCanjeables As Integer
    End Class

    ''' <summary>
    ''' Esta clase es para sincronizar con el central todos las sucursales afectadas por la Lista de Puntos
    ''' </summary>
    ''' <FechaCreacion>13-JUNIO-2022</FechaCreacion>
    Public Class ListaPuntosSucursalSyncModel
        Property IdListaPuntosSucursal As Integer
        Property IdListaPuntos As Integer
        ''' <summary>
        ''' IdSucursal is a String, while the other identifiers in this file are Integer.
        ''' </summary>
        Property IdSucursal As String
    End Class

End Namespace
