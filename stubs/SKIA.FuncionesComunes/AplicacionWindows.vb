' Stand-in for AplicacionWindows of the maker's private library SKIA.FuncionesComunes (v14).

Public NotInheritable Class AplicacionWindows

    ''' <summary>
    ''' The folder of the running program, without a trailing separator.
    ''' </summary>
    Public Shared Function ApplicationPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
    End Function

End Class
