' Maps the TipoFrecuencia table as a lookup entity, without an ordering column, referenced by
' RutaConfiguracion records.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("TipoFrecuencia")>
Public Class TipoFrecuencia
    Public Sub New()
        RutaConfiguracion = New HashSet(Of RutaConfiguracion)()
    End Sub

    <Key>
    <StringLength(36)>
    Public Property IdTipoFrecuencia() As String

    ''' <summary>
    ''' Required rejects Nothing and, by default, empty or whitespace-only names.
    ''' </summary>
    <Required>
    <StringLength(250)>
    Public Property Nombre() As String
    Public Overridable Property RutaConfiguracion() As ICollection(Of RutaConfiguracion)

End Class
