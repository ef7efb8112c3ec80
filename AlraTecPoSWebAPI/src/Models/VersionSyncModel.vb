' Holds an Id and five version strings as plain String properties that stay Nothing until set.
Namespace Models
    Public Class VersionSyncModel
        Public Property Id As String
        Public Property Version As String
        Public Property VersionDB As String
        Public Property VersionWebAPI As String
        Public Property VersionWebApp As String
        Public Property VersionWinApp As String
    End Class
End Namespace
