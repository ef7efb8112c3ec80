' Bundles an error report: a text date, user and device models, a message, a URL and a String
' status.
Namespace Models

    Public Class ErrorModel

        Public Property FechaTxt As String
        Public Property Usuario As UsuarioSaveModel
        Public Property DeviceInfo As DeviceInfoModel
        Public Property Mensaje As String
        Public Property URL As String
        Public Property Status As String

    End Class

End Namespace
