' Result of cancelling a stamped invoice.
Public Class CancelacionModel
    Public Property Valido As Boolean
    Public Property Msg As String
    Public Property AcuseCancelacion As String
    Public Property AcuseConsultaEstatus As String
End Class
