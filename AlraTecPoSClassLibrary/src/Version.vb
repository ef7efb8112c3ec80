' Holds version strings for the database, web API, web app and Windows app, keyed by a string Id.
Partial Public Class Version
        Public Property Id As String
        Public Property Version1 As String
        Public Property VersionDB As String
        Public Property VersionWebAPI As String
        Public Property VersionWebApp As String
        Public Property VersionWinApp As String

End Class
