' Result of stamping an invoice. AlraTecPoSCFDIv4 compiles this file too.
Public Class TimbradoModel
    Public Property Valido As Boolean
    ''' <summary>The PAC's message; on a refusal, its error code and message.</summary>
    Public Property Msg As String
    Public Property UUID As String
    Public Property FechaTimbrado As Date
    Public Property SelloCFD As String
End Class
