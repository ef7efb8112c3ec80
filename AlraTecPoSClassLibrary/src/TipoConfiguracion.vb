' Maps the TipoConfiguracion table as a lookup entity, with no ordering column, referenced by
' Configuracion and SucursalConfiguracion rows.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("TipoConfiguracion")>
Public Class TipoConfiguracion
    Public Sub New()
        ' Starting empty keeps both collections usable on an instance not loaded from the
        ' database.
        Configuracion = New HashSet(Of Configuracion)()
        SucursalConfiguracion = New HashSet(Of SucursalConfiguracion)()
    End Sub
    <Key>
    <StringLength(36)>
    Public Property IdTipoConfiguracion() As String

    <Required>
    <StringLength(250)>
    Public Property Nombre() As String

    Public Overridable Property Configuracion() As ICollection(Of Configuracion)

    Public Overridable Property SucursalConfiguracion() As ICollection(Of SucursalConfiguracion)

End Class
