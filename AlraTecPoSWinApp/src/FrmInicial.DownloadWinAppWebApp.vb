Imports System.Data.OleDb
Imports AlraTec.PoS.ClassLibrary
Imports SKIA.Librerias
Imports Telerik.WinControls
Imports Ionic.Zip
Imports System.IO
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Runtime.Versioning
Imports Microsoft.Win32
Imports SKIA.FuncionesComunes
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports Telerik.WinControls.Data
Imports Telerik.WinControls.UI.Docking
Imports System.Timers
Imports Telerik.WinControls.Rendering
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Flurl
Imports System.Net.Http
Imports Flurl.Http

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    Private Async Function SendSAP() As Task(Of Boolean)
        Dim SucursalID As String = GetSucursalActiva()

        Dim ok As Boolean = False

        Dim _URL = _webAPIUrl & "/sync/sap/invPayStTr/" & SucursalID

        LlenarTxtMsg("Send >> SAP Sync Invoices/payments >> " & _URL)

        ok = Await (_URL & "/" & _token).WithTimeout(1800).PostJsonAsync(SucursalID).ReceiveJson(Of Boolean)()

        Return ok

    End Function

    ''' <summary>
    ''' Gets a fresh token before the WinApp download starts. The log prints any non-empty token as
    ''' asterisks and an empty one as it is.
    ''' </summary>
    Private Async Sub btnDownloadWinApp_Click(sender As Object, e As EventArgs)
        _token = Await GetToken(True)
        LlenarTxtMsg("Autenticación >> Token: " & If(String.IsNullOrEmpty(_token), _token, "********"))

        downloadWinApp_P1()
    End Sub
    ''' <summary>
    ''' Second stage of the WinApp update. It unpacks winapp.zip over the install folder, starts the
    ''' copy batch, notifies the server, records the sync and ends the process. Any exception goes
    ''' to the final Catch, which logs it and leaves the app open.
    ''' </summary>
    Private Async Sub downloadWinApp_P2()
        Try
            LlenarTxtMsg("Actualizando WinApp >> Descomprimiendo ZIP")
            Application.DoEvents()

            Dim original As Boolean = False

            Using zip As ZipFile = ZipFile.Read("C:\www\pos\install\winapp.zip")

                ' A first pass over the entries gives the total that the progress label shows.
                Dim zipCount As Integer = 0
                For Each e As ZipEntry In zip
                    zipCount += 1
                Next

                Dim temp As Integer = 1
                Dim tempPercent As Double
                For Each e As ZipEntry In zip

                    ' temp starts at 1, so the last entry shows 100%. With 250 entries, entry 1
                    ' gives 0.4, which formats as "00", and entry 125 gives 50.
                    tempPercent = (temp / zipCount) * 100

                    lblTimer.Text = FormatNumber(temp, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(zipCount, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", tempPercent) & "%)"
                    ' This loop runs on the UI thread, so DoEvents is what lets the label repaint
                    ' between entries.
                    Application.DoEvents()

                    If e.IsDirectory Then
                        If e.FileName = "www/" Then original = True
                    End If

                    ' Entries keep their archive paths. The copy step below relies on
                    ' winapp\__copy.txt coming out of this extraction. Existing files are replaced
                    ' without prompting.
                    e.Extract("C:\www\pos\install\", ExtractExistingFileAction.OverwriteSilently)
                    temp += 1
                Next

            End Using

            ' copy.bat is rebuilt from __copy.txt every time. Process.Start returns at once, so
            ' the batch keeps running after this process ends below.
            File.Copy("C:\www\pos\install\winapp\__copy.txt", "C:\www\pos\install\winapp\copy.bat", True)
            Process.Start("C:\www\pos\install\winapp\copy.bat")

            Application.DoEvents()

            Dim SucursalID As String = GetSucursalActiva()
            Dim _URL = _webAPIUrl & "/sync/getWinApp/" & SucursalID
            ' Tells the server the WinApp download is done for this branch. If this call throws,
            ' the Catch logs it, and neither the sync step nor the exit runs.
            Dim respuesta = Await (_URL & "/" & _token).WithTimeout(1800).GetJsonAsync(Of String)()
            lblTimer.Text = ""

            LlenarTxtMsg("Actualizando WinApp >> Ok")

            Application.DoEvents()

            ' Called with the same WinApp key that GetWinApp looks up in Sync.
            SyncItemSaveUpdate("WinApp")

            LlenarTxtMsg("Cerrando App...")
            Application.DoEvents()

            ' The log is sent before exiting, because nothing after Environment.Exit runs.
            Me.SendTextboxToLog()

            ' Application.Exit asks the forms to close, and Environment.Exit(0) then ends the
            ' process at once with code 0.
            Application.Exit()
            Environment.Exit(0)
            Me.Close()
        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WinApp >> Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same token step as the WinApp button, followed by the WebApp download.
    ''' </summary>
    Private Async Sub btnDownloadWebApp_Click(sender As Object, e As EventArgs)
        _token = Await GetToken(True)
        LlenarTxtMsg("Autenticación >> Token: " & If(String.IsNullOrEmpty(_token), _token, "********"))

        downloadWebApp_P1()
    End Sub

    ''' <summary>
    ''' Second stage of the WebApp update. It unpacks webapp.zip into C:\www\pos and renames an
    ''' extracted www folder to webapp. It then clears Chrome's default-profile cache, code cache,
    ''' history and cookies, notifies the server, records the sync and restarts the app.
    ''' </summary>
    Private Async Sub downloadWebApp_P2()
        Try
            LlenarTxtMsg("Actualizando WebApp >> Descomprimiendo ZIP")
            Application.DoEvents()

            Dim original As Boolean = False

            Using zip As ZipFile = ZipFile.Read("C:\www\pos\install\webapp.zip")


                Dim zipCount As Integer = 0
                For Each e As ZipEntry In zip
                    zipCount += 1
                Next

                Dim temp As Integer = 1
                Dim tempPercent As Double
                For Each e As ZipEntry In zip

                    tempPercent = (temp / zipCount) * 100

                    lblTimer.Text = FormatNumber(temp, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(zipCount, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", tempPercent) & "%)"
                    Application.DoEvents()

                    If e.IsDirectory Then
                        ' Only an explicit "www/" directory entry sets original. An archive that
                        ' holds www/ files without that entry leaves it False, and the rename is
                        ' skipped.
                        If e.FileName = "www/" Then original = True
                    End If

                    e.Extract("C:\www\pos", ExtractExistingFileAction.OverwriteSilently)
                    temp += 1
                Next
            End Using

            If original = True Then
                lblTimer.Text = "Moviendo Directorio >> c:\www\pos\www -> c:\www\pos\webapp. Espere..."
                LlenarTxtMsg("Actualizando WebApp >> Moviendo Directorio >> c:\www\pos\www -> c:\www\pos\webapp")

                Application.DoEvents()

                ' With overwrite True, the move merges into an existing webapp folder and replaces
                ' same-named files.
                My.Computer.FileSystem.MoveDirectory("c:\www\pos\www", "c:\www\pos\webapp", True)
            End If

            ' Borrar cache chrome
            Try
                ' Each Chrome step has its own empty Catch. A missing folder skips only that step,
                ' but one locked file also abandons the rest of that step's deletions, and the
                ' update goes on either way.
                lblTimer.Text = "Eliminando Cache de Google Chrome..."
                LlenarTxtMsg("Actualizando WebApp >> Eliminando Cache de Google Chrome...")
                Application.DoEvents()

                ' Only the Default profile under the current user's local application data is
                ' cleared.
                Dim directoriesPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\Cache\"

                Dim directories As String() = Directory.GetDirectories(directoriesPath)
                For Each subDirectory In directories
                    Directory.Delete(subDirectory, True)
                Next

                Dim files As String() = Directory.GetFiles(directoriesPath)
                For Each filePath In files
                    File.Delete(filePath)
                Next

            Catch ex As Exception

            End Try

            ' Borrar code cache chrome
            Try
                lblTimer.Text = "Eliminando Code Cache de Google Chrome..."
                LlenarTxtMsg("Actualizando WebApp >> Eliminando Cache de Google Chrome...")
                Application.DoEvents()

                Dim directoriesPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\Code Cache"

                Dim directories As String() = Directory.GetDirectories(directoriesPath)
                For Each subDirectory In directories
                    Directory.Delete(subDirectory, True)
                Next

                Dim files As String() = Directory.GetFiles(directoriesPath)
                For Each filePath In files
                    File.Delete(filePath)
                Next

            Catch ex As Exception

            End Try

            ' Borrar history
            Try
                lblTimer.Text = "Eliminando Historia de Google Chrome..."
                LlenarTxtMsg("Actualizando WebApp >> Eliminando Cache de Google Chrome...")
                Application.DoEvents()

                ' File.Delete ignores an absent file but throws if the folder is missing, and the
                ' Catch absorbs that.
                Dim history As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\History"
                File.Delete(history)
            Catch ex As Exception

            End Try

            ' Borrar cookies
            Try
                lblTimer.Text = "Eliminando Cookies de Google Chrome..."
                LlenarTxtMsg("Actualizando WebApp >> Eliminando Cache de Google Chrome...")
                Application.DoEvents()

                Dim cookies As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Google\Chrome\User Data\Default\Cookies"
                File.Delete(cookies)
            Catch ex As Exception

            End Try

            Dim SucursalID As String = GetSucursalActiva()
            Dim _URL = _webAPIUrl & "/sync/getWebApp/" & SucursalID
            ' Same server notice as for WinApp. A failure here skips the sync record and the
            ' restart.
            Dim respuesta = Await (_URL & "/" & _token).WithTimeout(1800).GetJsonAsync(Of String)()
            lblTimer.Text = ""

            LlenarTxtMsg("WebApp >> Ok")
            Application.DoEvents()

            SyncItemSaveUpdate("WebApp")

            LlenarTxtMsg("Cerrando App...")
            Application.DoEvents()

            Me.SendTextboxToLog()

            ' Unlike the WinApp path, which exits and leaves the rest to its batch, this closes
            ' the app and starts a new instance of it.
            Application.Restart()

        Catch ex As Exception
            ' Errors from extraction, the folder move or the server call land here. The Chrome
            ' steps cannot reach this Catch.
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebApp >> Error >> " & ex.Message)
        End Try
    End Sub

End Class
