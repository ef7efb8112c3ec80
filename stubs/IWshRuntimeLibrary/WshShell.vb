' Stand-in for the Windows Script Host interop (IWshRuntimeLibrary): WshShell.CreateShortcut and the
' shortcut members the WinApp sets. Save writes the shortcut as a small text file (an .lnk is a Windows shell format).
Public Class WshShell

    Public Function CreateShortcut(pathLink As String) As IWshShortcut
        Return New IWshShortcut(pathLink)
    End Function

End Class

Public Class IWshShortcut

    Private ReadOnly _pathLink As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Description As String

    Friend Sub New(pathLink As String)
        _pathLink = pathLink
    End Sub

    Public Sub Save()
        Dim folder As String = System.IO.Path.GetDirectoryName(_pathLink)
        If folder <> "" Then System.IO.Directory.CreateDirectory(folder)
        System.IO.File.WriteAllLines(_pathLink, {"TargetPath=" & TargetPath,
                                                "WorkingDirectory=" & WorkingDirectory,
                                                "Description=" & Description})
    End Sub

End Class
