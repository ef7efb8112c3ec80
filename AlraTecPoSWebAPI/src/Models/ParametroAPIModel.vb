' Two parameter shapes. ParametroAPIModel carries one name with an untyped Valor, while
' ParametroModel keeps separate nullable integer, double and string slots alongside tipoValor.
Namespace Models
Public Class ParametroAPIModel
    Public Property Parametro As String
    Public Property Valor As Object
    Public Property Equipo As String
    Public Property Ip As String
End Class

Public Class ParametroModel
    Public Property IdParametro As String
    Public Property valorInteger As Integer?
    Public Property valorDouble As Double?
    Public Property valorString As String
    Public Property comentarios As String
    Public Property orden As Integer?
    Public Property tipoValor As String
End Class
End Namespace
