' Plain data classes with no behavior of their own. They hold SAT catalog rows (CFDI use, payment
' method, currency, unit), a global invoice configuration, imported file records with their order
' codes, and price lists in read and save shapes. Several read models carry an Ok flag and Msg
' text next to their data. Dates appear both as Date values and as preformatted strings. Nothing
' here keeps the two forms in step, so whoever fills a model must set both.
Namespace Models
    Public Class SATUsoCFDIModel
        Public Property IdUsoCFDI As String
        Public Property Nombre As String
        Public Property IdStatus As String
        ''' <summary>
        ''' These are two independent flags, so an entry can apply to both kinds of taxpayer, to
        ''' one, or to neither.
        ''' </summary>
        Public Property AplicaPersonaFisica As Boolean
        Public Property AplicaPersonaMoral As Boolean
    End Class
    Public Class SATMetodoPagoModel
        Public Property IdMetodoPago As String
        Public Property Nombre As String
        Public Property IdStatus As String
    End Class
    Public Class SATMonedaModel
        Public Property IdMoneda As String
        Public Property Nombre As String
        Public Property IdStatus As String
    End Class
    Public Class SATUnidadModel
        Public Property IdClaveUnidad As String
        Public Property Nombre As String
        Public Property IdStatus As String
    End Class
    Public Class ConfigFacturaGlobal
        Public Property RFC As String
        Public Property RazonSocial As String
        Public Property IdUsoCFDI As String
        Public Property ClaveProducto As String
        Public Property ClaveUnidad As String
        Public Property Descripcion As String
        Public Property Email1 As String
        Public Property Email2 As String
        Public Property Version As String
    End Class

    Public Class ArchivoModel
        Public Property IdArchivo As Integer
        Public Property Fecha As Date
        ''' <summary>
        ''' This is the text form of Fecha and is not derived from it. A caller that changes Fecha
        ''' must also refresh FechaTxt.
        ''' </summary>
        Public Property FechaTxt As String
        Public Property NombreArchivo As String
        Public Property NombreArchivoOriginal As String
        Public Property Accion As String
        Public Property FechaCreacion As Date
        Public Property FechaCreacionTxt As String
        Public Property UsuarioCreacionTxt As String
        Public Property CantidadPedidos As Integer

        ''' <summary>
        ''' The initializer gives each new instance an empty list, so callers can call Add without a
        ''' null check unless the list is replaced with Nothing.
        ''' </summary>
        Public Property AllPedidos As New List(Of String)


        Public Property Ok As Boolean
        Public Property Msg As String

    End Class

    Public Class ArchivoSyncModel
        Public Property IdArchivo As Integer
        Public Property Fecha As Date
        Public Property NombreArchivo As String
        Public Property NombreArchivoOriginal As String
        Public Property Accion As String
        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        ''' <summary>
        ''' Edit fields are nullable while creation fields are not. A record never edited keeps
        ''' FechaEdicion as Nothing instead of a default date.
        ''' </summary>
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    Public Class ListaPrecioModel
        Public Property IdListaPrecio As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        Public Property FechaInicial As Date
        Public Property FechaFinal As Date

        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String

        ''' <summary>
        ''' This is a second text form of each date, kept apart from FechaInicialTxt so two formats
        ''' can travel together.
        ''' </summary>
        Public Property FechaInicialTxt2 As String
        Public Property FechaFinalTxt2 As String

        Public Property VigenciaTxt As String

        Public Property Ok As Boolean
        Public Property Msg As String

        ''' <summary>
        ''' These are independent Booleans, so one list can be flagged for any mix of the three
        ''' platforms.
        ''' </summary>
        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean

        Public Property FechaCreacion As Date
        Public Property UsuarioCreacion As String
        Public Property FechaEdicion As Date?
        Public Property UsuarioEdicion As String
    End Class
    Public Class ListaPrecioSaveModel
        Public Property IdListaPrecio As Integer
        Public Property Nombre As String
        Public Property IdStatus As String
        Public Property StatusTxt As String
        ''' <summary>
        ''' Dates here are Strings, unlike the Date properties of ListaPrecioModel, so they must be
        ''' parsed before use as dates.
        ''' </summary>
        Public Property FechaInicial As String
        Public Property FechaFinal As String
        Public Property FechaInicialTxt As String
        Public Property FechaFinalTxt As String

        Public Property Uber As Boolean
        Public Property Rappi As Boolean
        Public Property Didi As Boolean

        ''' <summary>
        ''' Neither list is initialized, so both stay Nothing until assigned or deserialized.
        ''' </summary>
        Public Property AllProductos As List(Of ListaPrecioProductoModel)
        Public Property AllSucursales As List(Of ListaPrecioSucursalModel)
    End Class
End Namespace
