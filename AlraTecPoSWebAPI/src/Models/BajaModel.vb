Imports System.Collections.Generic

Namespace Models

    ''' <summary>
    ''' Fecha holds the date as a value, while FechaTxt and FechaTxt2 carry text forms of it.
    ''' Nothing here keeps them in agreement, so set them together. AllProductos stays Nothing
    ''' unless it is assigned, so check it before iterating.
    ''' </summary>
    Public Class BajaModel

        ''' <summary>
        ''' Id de la Baja
        ''' </summary>
        Public Property IdBaja As String

        ''' <summary>
        ''' Folio de la Baja
        ''' </summary>
        Public Property Folio As String


        ''' <summary>
        ''' Fecha de la Baja
        ''' </summary>
        Public Property Fecha As Date

        ''' <summary>
        ''' Fecha de la Baja
        ''' </summary>
        Public Property FechaTxt As String

        ''' <summary>
        ''' Fecha de la Baja 2
        ''' </summary>
        Public Property FechaTxt2 As String

        ''' <summary>
        ''' Id de la sucursal
        ''' </summary>
        Public Property IdSucursal As String


        ''' <summary>
        ''' Nombre Sucursal
        ''' </summary>
        Public Property SucursalTxt As String


        ''' <summary>
        ''' Identificador del registro de baja que no se puede actualizar
        ''' </summary>
        Public Property IdStatus As String


        ''' <summary>
        ''' Nombre Status
        ''' </summary>
        Public Property StatusTxt As String

        ''' <summary>
        ''' Termino o no termino el proceso
        ''' </summary>
        Public Property Ok As Boolean

        ''' <summary>
        ''' Mensaje final
        ''' </summary>
        Public Property Msg As String

        ''' <summary>
        ''' All productos de la baja
        ''' </summary>
        Public Property AllProductos As List(Of ProductoBajaModel)

    End Class

    ''' <summary>
    ''' Unlike BajaModel, this carries IdAlmacen and has no Date field. The date arrives only as
    ''' text, and whoever saves it must parse it.
    ''' </summary>
    Public Class BajaSaveModel

        ''' <summary>
        ''' Id de la Baja
        ''' </summary>
        Public Property IdBaja As String

        ''' <summary>
        ''' Folio de la Baja
        ''' </summary>
        Public Property Folio As String

        ''' <summary>
        ''' Fecha de la Baja
        ''' </summary>
        Public Property FechaTxt As String

        ''' <summary>
        ''' Fecha de la Baja 2
        ''' </summary>
        Public Property FechaTxt2 As String

        ''' <summary>
        ''' Id de la sucursal
        ''' </summary>
        Public Property IdSucursal As String


        ''' <summary>
        ''' Nombre Sucursal
        ''' </summary>
        Public Property SucursalTxt As String

        ''' <summary>
        ''' el id del almacen en el que se esta haciendo la baja
        ''' </summary>
        Public Property IdAlmacen As String

        ''' <summary>
        ''' Identificador del registro de baja que no se puede actualizar
        ''' </summary>
        Public Property IdStatus As String


        ''' <summary>
        ''' Nombre Status
        ''' </summary>
        Public Property StatusTxt As String

        ''' <summary>
        ''' Termino o no termino el proceso
        ''' </summary>
        Public Property Ok As Boolean

        ''' <summary>
        ''' Mensaje final
        ''' </summary>
        Public Property Msg As String

        ''' <summary>
        ''' All productos de la baja
        ''' </summary>
        Public Property AllProductos As List(Of ProductoBajaModel)

    End Class

    ''' <summary>
    ''' The two lists are flat rather than nested; each product points to its write-off through
    ''' IdBaja. Either list is Nothing when it is not filled.
    ''' </summary>
    Public Class AllBajaSyncModel

        ''' <summary>
        ''' Todas las bajas
        ''' </summary>
        Public Property AllBaja As List(Of BajaSyncModel)

        ''' <summary>
        ''' Todos los productos de baja
        ''' </summary>
        Public Property AllBajaProducto As List(Of BajaProductoSyncModel)

    End Class

    ''' <summary>
    ''' Every date here travels as text. Sync and IdSync are nullable, so an absent value stays
    ''' distinct from False or zero.
    ''' </summary>
    Public Class BajaSyncModel
        Public Property IdBaja As String
        Public Property FechaTxt As String
        Public Property Folio As String
        Public Property IdSucursal As String
        Public Property IdStatus As String
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacion As String
        Public Property FechaEdicionTxt As String
        Public Property UsuarioEdicion As String
        Public Property Sync As System.Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As System.Nullable(Of Integer)
    End Class

    ''' <summary>
    ''' IdBaja ties this row to the BajaSyncModel with the same IdBaja. IdProducto and both
    ''' quantities are plain Integer, so an unset value reads as zero rather than Nothing.
    ''' </summary>
    Public Class BajaProductoSyncModel
        Public Property IdBajaProducto As String
        Public Property IdBaja As String
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property CantidadExistencias As Integer
        Public Property CantidadBaja As Integer
        Public Property IdTipoBaja As String
        Public Property Sync As System.Nullable(Of Boolean)
        Public Property FechaSyncTxt As String
        Public Property IdSync As System.Nullable(Of Integer)
    End Class

End Namespace
