' Defines plain data classes with no logic of their own. They carry synchronization payloads for
' the country, state, municipality, postal code and neighborhood catalogs and for SAP stock, along
' with email messages and points lists with their products and branches. Every class holds
' auto-properties only, and apart from two email constructors nothing validates or converts
' values, so callers must fill and check the fields.
Imports AlraTec.PoS.ClassLibrary

Namespace Models
    Public Class AllCatalogosPaisSyncModel
        ''' <summary>
        ''' None of these five lists is initialized, so each stays Nothing until the sender assigns
        ''' it, and readers must check for that.
        ''' </summary>
        Public Property AllColonia As List(Of CatalogoPaisSyncModel)
        Public Property AllCodigoPostal As List(Of CatalogoPaisSyncModel)
        Public Property AllMunicipio As List(Of CatalogoPaisSyncModel)
        Public Property AllEstado As List(Of CatalogoPaisSyncModel)
        Public Property AllPais As List(Of CatalogoPaisSyncModel)
    End Class

    ''' <summary>
    ''' One shape serves all five catalog lists, so the type alone does not show which catalog an
    ''' entry belongs to.
    ''' </summary>
    Public Class CatalogoPaisSyncModel
        Public Property Nombre As String
        Public Property Orden As Integer
        Public Property IdStatus As String
        Public Property Clave As String
        Public Property IdPais As String
        Public Property IdEstado As String
        Public Property IdMunicipio As String
        Public Property CodigoPostal As String
        Public Property IdColonia As String
    End Class

    Public Class ExistenciasSAPSyncModel
        Public Property CodigoProducto As String
        Public Property Nombre As String
        Public Property Cantidad As Integer
        ''' <summary>
        ''' Max sits beside Cantidad as a whole-number count, unlike the Double stock fields of
        ''' ExistenciasSAPModel.
        ''' </summary>
        Public Property Max As Integer
    End Class
    Public Class EmailModel
        Public Property Sender As EmailAddressModel
        ''' <summary>
        ''' Both lists start empty, so recipients and attachments can be added at once, while Sender
        ''' stays Nothing until it is assigned.
        ''' </summary>
        Public Property AllRecipients As List(Of EmailAddressModel) = New List(Of EmailAddressModel)
        Public Property AllAtachments As List(Of String) = New List(Of String)
        Public Property Subject As String
        Public Property Body As String
    End Class
    Public Class EmailAddressModel
        Public Property Address As String
        Public Property DisplayName As String
        Public Property Password As String
        ''' <summary>
        ''' With no parameterless constructor, an address and display name are always required; this
        ''' overload also stores the sender's password.
        ''' </summary>
        Sub New(ByVal email As String, ByVal nombre As String, ByVal contraseña As String)
            Address = email
            DisplayName = nombre
            Password = contraseña
        End Sub
        ''' <summary>
        ''' Leaves Password as Nothing, which fits recipients that only need an address.
        ''' </summary>
        Sub New(ByVal email As String, ByVal nombre As String)
            Address = email
            DisplayName = nombre
        End Sub
    End Class

    Public Class ExistenciasSAPModel
        Public Property ItemCode As String
        Public Property Description As String
        Public Property Existencias As Double
        Public Property DocDate As Date
        Public Property InQty As Double
        Public Property OutQty As Double
        Public Property DocType As String
        Public Property DocId As String
        Public Property Ref2 As String
        Public Property Comments As String
        Public Property JrnlMemo As String
        ''' <summary>
        ''' Starts False, so a row counts as not OK until some code sets it.
        ''' </summary>
        Public Property OK As Boolean = False
    End Class


    Public Class ExistenciasSAPModel2
        Public Property ItemCode As String
        ''' <summary>
        ''' Holds stock and maximum as strings, so converting them to the numbers used elsewhere is
        ''' left to the caller.
        ''' </summary>
        Public Property Existencias As String
        Public Property MaxStock As String
    End Class

    Public Class ListaPuntosModel
        Public Property IdListaPuntos As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property FechaInicial As Date
        Public Property FechaFinal As Date
        ''' <summary>
        ''' These text forms of the dates are not derived from FechaInicial and FechaFinal, so
        ''' whoever fills the model must keep them in step.
        ''' </summary>
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String
        Public Property FechaInicialTxt2 As String
        Public Property FechaFinalTxt2 As String
        Public Property VigenciaTxt As String
        Public Property Ok As Boolean
        Public Property Msg As String

        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' Nullable, unlike FechaCreacion, so an edit date and user can be absent.
        ''' </summary>
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String

    End Class

    Public Class ListaPuntosProductoModel
        Public Property IdListaPuntosProducto As Integer
        Public Property IdListaPuntos As Integer
        Public Property IdProducto As Integer
        Public Property CodigoProducto As String
        Public Property ProductoTxt As String
        Public Property IdCategoria As String
        Public Property CategoriaTxt As String
        Public Property IdStatus As String
        Public Property PuntosAcumulables As Integer
        Public Property PuntosCanjeables As Integer

    End Class

    Public Class ListaPuntosSucursalModel
        Public Property IdListaPuntosSucursal As Integer
        Public Property IdListaPuntos As Integer
        Public Property IdSucursal As String
        Public Property SucursalTxt As String
        ''' <summary>
        ''' Marks whether the branch is selected for the list.
        ''' </summary>
        Public Property Checked As Boolean

    End Class
    Public Class ListaPuntosSaveModel
        Public Property IdListaPuntos As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        ''' <summary>
        ''' Dates arrive here as strings, unlike the Date fields of ListaPuntosModel, and this model
        ''' does no parsing.
        ''' </summary>
        Public Property FechaInicial As String
        Public Property FechaFinal As String
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String

        ''' <summary>
        ''' Not initialized, so it is Nothing unless the payload includes it.
        ''' </summary>
        Public Property AllProductos As List(Of ListaPuntosProductoModel)
        Public Property AllSucursales As List(Of ListaPuntosSucursalModel)

    End Class

End Namespace
