Imports SKIA.FuncionesComunes.v14

''' <summary>
''' Helpers the WinApp calls unqualified or as GlobalFunctions.X, in the form the Web API uses.
''' </summary>
Public Module GlobalFunctions

    ''' <summary>
    ''' The assembly's build date and time (from its version's build and revision numbers) as yyMMdd.HHmm.
    ''' </summary>
    Public Function VersionAssembly() As String
        Dim objAssembly As System.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim dteBuild As New Date(2000, 1, 1)
        dteBuild = dteBuild.AddDays(objAssembly.Build)
        dteBuild = dteBuild.AddSeconds(objAssembly.Revision * 2)
        Return dteBuild.ToString("yyMMdd.HHmm")
    End Function

    Public Function DBNullIfNothing(valor As Object) As Object
        If valor Is Nothing Then Return DBNull.Value Else Return valor
    End Function

    ''' <summary>
    ''' A date as the Web API reads it from a URL segment or a *Txt field (yyyyMMddHHmmss); "" for none.
    ''' </summary>
    Public Function DateTimeToWebAPI(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Return fecha.Value.ToString("yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' "dd/Mmm/yyyy HH:mm", the month abbreviated with its first letter in upper case and without a dot.
    ''' </summary>
    Public Function FechaHoraMayusculasMinusculas(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Dim f As Date = fecha.Value
        Return f.ToString("dd/") & Texto.MayusculaPrimerLetra(f.ToString("MMM")).Replace(".", "") & f.ToString("/yyyy") & f.ToString(" HH:mm")
    End Function

    Public Function MexicoTime(fecha As DateTime) As Date
        Dim tz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)")
        Dim fmx = TimeZoneInfo.ConvertTime(fecha, tz)
        If fmx.Hour = 23 And fmx.Minute = 0 And fmx.Second = 0 Then
            If fecha.Hour = 0 And fmx.Minute = 0 And fmx.Second = 0 Then
                Return fecha
            End If
        End If
        Return fmx
    End Function

End Module
