Public Class ResourceKeys
    ''' <summary>
    ''' Los cambios en los diferentes API's que puedan impactar al APP tienen que volver a publicar versión en Play Store.
    ''' </summary>
    Public Const VERSION_SISTEMA As String = "v1.1.6"

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Other assemblies get the current value here; the constant itself compiles into them.
    ''' </summary>
    Public Function GetVersion() As String
        Return VERSION_SISTEMA
    End Function

End Class
