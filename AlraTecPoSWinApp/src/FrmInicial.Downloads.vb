' Three near-identical async checks ask the web API whether the WinApp, WebAPI or WebApp component
' has an update since the last sync date for that component in the local Sync table. When the
' server answers True, the matching download routine starts. WinApp and WebApp record a sync entry
' before downloading; WebAPI does not. When no date is stored, each records a sync entry and
' returns Nothing, which is False for Boolean.
Imports Flurl.Http

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Downloads"
#Region "Download - Getter - WinApp"
    Private Async Function GetWinApp() As Task(Of Boolean)
        LlenarTxtMsg("--------------------------------------")
        Dim _db As New ClassLibrary.AlraTecPoSEntities
        ' DefaultIfEmpty().Max() gives Nothing when no "WinApp" row exists, so a first run skips
        ' the server call.
        Dim syncDate = (From a In _db.Sync Where a.IdSync = "WinApp").Select(Function(a) a.FechaUpdate).DefaultIfEmpty().Max()
        _db.Dispose()

        If syncDate.HasValue Then
            Dim syncString = GlobalFunctions.DateTimeToWebAPI(syncDate)
            Dim url = _webAPIUrl & "/sync/getUpdate/WinApp/" & syncString

            LlenarTxtMsg("Update WinApp >> " & url)
            ' The token goes in the final path segment, and Flurl reads the timeout of 1800 as
            ' seconds.
            Dim result = Await String.Concat(url, "/", _token).WithTimeout(1800).GetJsonAsync(Of Boolean)()

            If result Then
                SyncItemSaveUpdate("WinApp")

                downloadWinApp_P1()
            End If

            Return result
        End If

        SyncItemSaveUpdate("WinApp")

        ' Returning Nothing from a Task(Of Boolean) function yields False.
        Return Nothing

    End Function
#End Region

#Region "Download - Getter - WebAPI"
    Private Async Function GetWebAPI() As Task(Of Boolean)
        LlenarTxtMsg("--------------------------------------")
        Dim _db As New ClassLibrary.AlraTecPoSEntities
        ' Same date lookup as GetWinApp, keyed by "WebAPI".
        Dim syncDate = (From a In _db.Sync Where a.IdSync = "WebAPI").Select(Function(a) a.FechaUpdate).DefaultIfEmpty().Max()
        _db.Dispose()

        If syncDate.HasValue Then
            Dim syncString = GlobalFunctions.DateTimeToWebAPI(syncDate)
            Dim url = _webAPIUrl & "/sync/getUpdate/WebAPI/" & syncString

            LlenarTxtMsg("Update WebAPI >> " & url)
            Dim result = Await String.Concat(url, "/", _token).WithTimeout(1800).GetJsonAsync(Of Boolean)()

            If result Then
                ' No SyncItemSaveUpdate call comes before this download, unlike the other two
                ' checks.
                downloadWebAPI_P1()
            End If

            Return result
        End If

        SyncItemSaveUpdate("WebAPI")

        Return Nothing
    End Function
#End Region

#Region "Download - Getter - WebApp"
    Private Async Function GetWebApp() As Task(Of Boolean)
        LlenarTxtMsg("--------------------------------------")
        Dim _db As New ClassLibrary.AlraTecPoSEntities
        ' Same date lookup, keyed by "WebApp".
        Dim syncDate = (From a In _db.Sync Where a.IdSync = "WebApp").Select(Function(a) a.FechaUpdate).DefaultIfEmpty().Max()
        _db.Dispose()

        If syncDate.HasValue Then
            Dim syncString = GlobalFunctions.DateTimeToWebAPI(syncDate)
            Dim url = _webAPIUrl & "/sync/getUpdate/WebApp/" & syncString

            LlenarTxtMsg("Update WebApp >> " & url)
            Dim result = Await String.Concat(url, "/", _token).WithTimeout(1800).GetJsonAsync(Of Boolean)()

            If result Then
                SyncItemSaveUpdate("WebApp")

                downloadWebApp_P1()
            End If

            Return result
        End If

        SyncItemSaveUpdate("WebApp")

        Return Nothing
    End Function
#End Region

#End Region

End Class
