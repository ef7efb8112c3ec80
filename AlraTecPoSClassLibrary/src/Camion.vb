''' <summary>
''' Describes a truck by code, name and an Orden number with audit fields, and links it to its
''' Pedido and RutaConfiguracionCamion collections.
''' </summary>
Public Class Camion
    Public Sub New()
        ' Both collections start empty, so they can be filled without a null check.
        Me.Pedido = New HashSet(Of Pedido)
        Me.RutaConfiguracionCamion = New HashSet(Of RutaConfiguracionCamion)
    End Sub

    Public Property IdCamion As String
    Public Property Nombre As String
    Public Property Orden As Integer
    Public Property FechaCreacion As Date
    Public Property UsuarioCreacion As String
    Public Property FechaEdicion As Date?
    Public Property UsuarioEdicion As String

    Public Overridable Property Pedido As ICollection(Of Pedido)
    Public Overridable Property RutaConfiguracionCamion As ICollection(Of RutaConfiguracionCamion)
End Class
