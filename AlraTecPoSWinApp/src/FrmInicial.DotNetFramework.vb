Imports System.Data.SqlClient
Imports System.IO
Imports Flurl.Http
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models
Imports Newtonsoft.Json
Imports SKIA.FuncionesComunes.v14.AplicacionWindows
Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    ''' <summary>
    ''' Opens the logs folder under ApplicationPath() in the shell. The folder is created first so
    ''' that Process.Start has an existing directory to open. SendTextboxToLog writes into this same
    ''' folder, so this button shows the files it produces.
    ''' </summary>
    Private Sub btnLog_Click(sender As Object, e As EventArgs)

        Dim pathApp As String = ApplicationPath() & "\logs"
        If Not Directory.Exists(pathApp) Then
            Directory.CreateDirectory(pathApp)
        End If

        Process.Start(pathApp)

    End Sub

    Private Sub btnSalir2_Click(sender As Object, e As EventArgs)

        ' The closing message is appended and the UI pumped so it is drawn. SendTextboxToLog then
        ' flushes the whole text box, including that message, to a log file before
        ' Application.Exit ends the process.
        LlenarTxtMsg("Cerrando App...")
        Application.DoEvents()
        SendTextboxToLog()
        Application.Exit()

    End Sub
    ''' <summary>
    ''' Restores the form from the tray. It goes back into the taskbar in normal window state, and
    ''' the notify icon is hidden so only one entry point stays visible.
    ''' </summary>
    Private Sub NotifyIcon1_DoubleClick(sender As Object, e As EventArgs)
        Me.ShowInTaskbar = True
        Me.WindowState = FormWindowState.Normal
        NotifyIcon1.Visible = False
    End Sub
    ''' <summary>
    ''' Every progress and error message in this class passes through here, prefixed with the
    ''' timestamp from FechaHoraMayusculasMinusculas. The size check runs after appending. For
    ''' example, text at 29,950 characters plus a 120-character line reaches 30,070, which is over
    ''' 30,000, so the whole box is written to a new log file and cleared. DoEvents lets the text
    ''' box repaint while long work runs on the UI thread.
    ''' </summary>
    Private Sub LlenarTxtMsg(txt As String)

        txtMsg.AppendText(FechaHoraMayusculasMinusculas(Now) & " => " & txt & vbCrLf)
        If txtMsg.TextLength > 30000 Then
            SendTextboxToLog()
        End If
        Application.DoEvents()

    End Sub
    Private Sub SendTextboxToLog()
        ' The folder is created on demand, as in btnLog_Click, because a first flush can happen
        ' before anyone has opened the logs.
        Dim pathApp As String = ApplicationPath() & "\logs"
        If Not Directory.Exists(pathApp) Then
            Directory.CreateDirectory(pathApp)
        End If
        Try
            ' Each flush goes to a file named by a second-resolution timestamp in the form
            ' log.yyyyMMdd.HHmmss.txt. Two flushes within the same second land in the same file,
            ' and AppendAllText adds to it rather than replacing it.
            Dim pathFile As String = pathApp & "\log." & Now.ToString("yyyyMMdd.HHmmss") & ".txt"
            System.IO.File.AppendAllText(pathFile, txtMsg.Text)
        Catch ex As Exception
            Try
                ' The second attempt recomputes the name and writes once more. If it fails too,
                ' the exception is swallowed and that batch of text is not saved anywhere.
                Dim pathFile As String = pathApp & "\log." & Now.ToString("yyyyMMdd.HHmmss") & ".txt"
                System.IO.File.AppendAllText(pathFile, txtMsg.Text)
            Catch ex2 As Exception
            End Try
        End Try
        ' The box is cleared whether or not either write succeeded, so LlenarTxtMsg always starts
        ' again from an empty box after a flush.
        txtMsg.Text = String.Empty
    End Sub
    ''' <summary>
    ''' Decides whether the item identified by idSync must be pulled again. It compares FechaEdicion
    ''' from the in-memory _allSyncItems list, which is the source side, with FechaUpdate stored in
    ''' the local Sync table. SingleOrDefault throws if _allSyncItems holds more than one entry with
    ''' the same IdSync.
    ''' </summary>
    Private Function SyncItemRequiereUpdate(idSync As String) As Boolean

        'Obtenemos FechaEdicion
        Dim syncItem As SyncModel = _allSyncItems.Where(Function(a) a.IdSync = idSync).Select(Function(a) a).SingleOrDefault

        'Obtenemos Fch Update
        Dim syncUpdate As Sync
        ' The context lives only for this lookup, so the comparison below works on a detached
        ' entity and no changes are tracked.
        Using dbb As New AlraTecPoSEntities
            syncUpdate = dbb.Sync.Where(Function(a) a.IdSync = idSync).Select(Function(a) a).SingleOrDefault
        End Using

        'Si no existe la marcamos como que requiere actualización
        If syncItem Is Nothing Or syncUpdate Is Nothing Then
            ' If either side is missing, the item counts as needing an update, so an unknown or
            ' never-applied IdSync is always processed.
            Return True
        End If

        Dim fechaOrigen As DateTime = syncItem.FechaEdicion
        Dim fechaUpdate As DateTime? = syncUpdate.FechaUpdate

        If fechaUpdate Is Nothing Then
            ' A Sync row that exists but has never been stamped by SyncItemSaveUpdate also forces
            ' an update.
            Return True
        Else
            ' A strictly newer source date means an update. For example, FechaEdicion 10:05
            ' against FechaUpdate 10:00 gives True, while equal timestamps fall to the Else branch
            ' and give False.
            If fechaOrigen > fechaUpdate = True Then

                'NOTA: En idSyncExistencia puede venir de todos los usuarios, Pero solamente marcar como requiere actualizar este equipo de acuerdo a su clave de sucursal.
                If idSync = "SyncAllExistencias" Then
                    ' For SyncAllExistencias only, UsuarioEdicion must contain the active branch
                    ' code or the text "all". Contains is a case-sensitive substring test, so a
                    ' value containing the branch code anywhere matches, but "ALL" does not.
                    Dim sucursal_activa As String = GetSucursalActiva()

                    'Verificamos que el item corresponda a todos o esta sucursal.
                    'SyncAllExistencias, SyncExistCEDISxYYY
                    If (syncItem.UsuarioEdicion.Contains(sucursal_activa) Or syncItem.UsuarioEdicion.Contains("all")) = True Then
                        Return True
                    Else
                        Return False
                    End If

                End If

                'Para las demás idSyncs regresamos True
                Return True
            Else

                Return False

            End If

        End If

    End Function

    ''' <summary>
    ''' Marks idSync as applied by stamping FechaUpdate with MexicoTime(Now). After this,
    ''' SyncItemRequiereUpdate returns False for the item until its source FechaEdicion moves past
    ''' the stamp. Single requires exactly one existing row and throws otherwise; that exception is
    ''' the only failure signal, since the function returns True whenever it completes.
    ''' </summary>
    Private Function SyncItemSaveUpdate(idSync As String) As Boolean

        'Obtenemos Fch Update
        Using dbb As New AlraTecPoSEntities
            Dim syncUpdate As Sync = dbb.Sync.Where(Function(a) a.IdSync = idSync).Select(Function(a) a).Single
            syncUpdate.FechaUpdate = MexicoTime(Now)
            dbb.SaveChanges()
        End Using

        Return True

    End Function

    Private Sub btnDownloadDotNetFramework35_Click(sender As Object, e As EventArgs)

        ' Starts a chain that crosses an async boundary. Part 1 prepares the folders and begins
        ' the download, the completion handler runs when it finishes, and part 2 unzips and
        ' installs.
        downloadDotNetFramework35_P1()

    End Sub
    Private Sub downloadDotNetFramework35_P1()

        'Mostramos mensaje en txtMsg
        lblTimer.Text = "Instalando .NET Framework 3.5 SP1...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> ")
        Application.DoEvents()

        ' Any failure while creating folders or starting the download is reported through
        ' LlenarTxtMsg and clears lblTimer. Errors that happen during the download itself arrive
        ' later in the completion handler.
        Try
            'Creamos c:\www, c:\www\pos y sus subcarpetas
            If Not Directory.Exists("c:\www") Then
                ' Creates the entire c:\www\pos folder tree, not only the .NET folders. The 4.8
                ' path repeats this block, so either button leaves the same layout in place.
                Directory.CreateDirectory("c:\www")
            End If
            If Not Directory.Exists("c:\www\pos") Then
                Directory.CreateDirectory("c:\www\pos")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework\v3.5") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework\v3.5")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework\v4.8") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework\v4.8")
            End If

            If Not Directory.Exists("c:\www\pos\sqlServer") Then
                Directory.CreateDirectory("c:\www\pos\sqlServer")
            End If
            If Not Directory.Exists("c:\www\pos\sqlServer\installer") Then
                Directory.CreateDirectory("c:\www\pos\sqlServer\installer")
            End If
            If Not Directory.Exists("c:\www\pos\urlRewrite") Then
                Directory.CreateDirectory("c:\www\pos\urlRewrite")
            End If

            If Not Directory.Exists("c:\www\pos\db") Then
                Directory.CreateDirectory("c:\www\pos\db")
            End If

            If Not Directory.Exists("c:\www\pos\winapp") Then
                Directory.CreateDirectory("c:\www\pos\winapp")
            End If
            If Not Directory.Exists("c:\www\pos\webapp") Then
                Directory.CreateDirectory("c:\www\pos\webapp")
            End If
            If Not Directory.Exists("c:\www\pos\webapi") Then
                Directory.CreateDirectory("c:\www\pos\webapi")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images\productos") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images\productos")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images\promociones") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images\promociones")
            End If
            If Not Directory.Exists("c:\www\pos\install") Then
                Directory.CreateDirectory("c:\www\pos\install")
            End If


            Dim webClient As System.Net.WebClient
            Dim urlFileDownload As String = _serverUrl & "/install/dotNetFramework.v35.sp1.zip"

            'Mostramos mensaje en txtMsg
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Descargando ZIP >> " & urlFileDownload)
            Application.DoEvents()

            ' A zip left over from an earlier run is deleted so the new download starts from an
            ' empty target file.
            If System.IO.File.Exists("C:\www\pos\install\dotNetFramework.v35.sp1.zip") Then
                System.IO.File.Delete("C:\www\pos\install\dotNetFramework.v35.sp1.zip")
            End If

            'Iniciamos el proceso de descarga de 100MBs aprox
            webClient = New System.Net.WebClient()
            ' DownloadFileAsync returns at once, so this method ends while the transfer continues.
            ' Progress and completion are reported only through these two handlers, which run back
            ' on the UI thread.
            AddHandler webClient.DownloadProgressChanged, AddressOf webClientDotNetFramework35_DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, AddressOf webClientDotNetFramework35_DownloadFileCompleted
            webClient.DownloadFileAsync(New Uri(urlFileDownload), "C:\www\pos\install\dotNetFramework.v35.sp1.zip")

        Catch ex As Exception

            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Error >> " & ex.Message)

        End Try

    End Sub
    Private Sub webClientDotNetFramework35_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ' Converts bytes to MB by dividing by 1024 twice. For example, 52,428,800 of
            ' 104,857,600 bytes shows "50.0 de 100.0 MB (50%)". Any exception here is swallowed,
            ' so a faulty progress event only skips one label update.
            Dim mbReceibed As Double = Double.Parse(e.BytesReceived.ToString()) / 1024 / 1024
            Dim mbTotal As Double = Double.Parse(e.TotalBytesToReceive.ToString()) / 1024 / 1024
            Dim percentage As Double = mbReceibed / mbTotal * 100

            'Mostramos mensaje en txtMsg
            lblTimer.Text = FormatNumber(mbReceibed, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(mbTotal, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", percentage) & "%)"
            Application.DoEvents()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub webClientDotNetFramework35_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A cancelled or failed download stops here without unzipping, and the message shows
        ' either the error text or "Descarga cancelada". Only a completed file reaches part 2, and
        ' its exceptions are also caught and logged.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Descarga cancelada"))
            Return
        End If
        Try
            downloadDotNetFramework35_P2()
        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Error >> " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs three steps in order: extract the downloaded zip, run the installer, then on Windows 10
    ''' enable the NetFX3 feature. The installer and DISM failures are caught separately, so a
    ''' failing installer still lets the DISM step run.
    ''' </summary>
    Private Sub downloadDotNetFramework35_P2()

        'Mostramos mensaje en txtMsg
        LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Descomprimiendo ZIP")
        Application.DoEvents()

        'Descomprimimos todo el zip en dotNetFramework\v3.5
        Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read("C:\www\pos\install\dotNetFramework.v35.sp1.zip")

            'Determinamos cuántos archivos en total hay dentro del Zip
            Dim totalZipped As Integer = 0
            ' Entries are counted in a first pass so the label can show "n de total". For example,
            ' entry 1 of 3 gives 33.33, which {0:00} formats as "33%".
            Dim e As Ionic.Zip.ZipEntry
            For Each e In zip1
                totalZipped += 1
            Next

            'Recorremos archivo por archivo e iremos extrayendolos
            Dim actualFile As Integer = 1
            For Each e In zip1
                Dim percentage As Double = (actualFile / totalZipped) * 100

                'Mostramos mensaje en txtMsg
                lblTimer.Text = FormatNumber(actualFile, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(totalZipped, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", percentage) & "%)"
                Application.DoEvents()

                ' Files are overwritten silently so that rerunning the install over an earlier
                ' extraction does not fail on existing files.
                e.Extract("C:\www\pos\dotNetFramework\v3.5\", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)

                actualFile += 1

            Next

        End Using

        Try

            'Mostramos mensaje en txtMsg
            lblTimer.Text = "Instalando .NET Framework 3.5 SP1 ..."
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Instalando ")
            Application.DoEvents()

            'Ejecutamos instalación...
            Dim psi As New ProcessStartInfo
            Dim p As New Process
            With psi
                ' UseShellExecute must be True for Verb "runas" to request elevation. The /q
                ' /norestart arguments are passed to the extracted installer, and WaitForExit
                ' blocks the UI thread until the installer finishes.
                .UseShellExecute = True
                .FileName = "C:\www\pos\dotNetFramework\v3.5\dotNetFramework.v35.sp1.exe"
                .Arguments = " /q /norestart"
                .WindowStyle = ProcessWindowStyle.Normal
                .Verb = "runas"
            End With
            p = Process.Start(psi)
            p.WaitForExit()

        Catch ex As Exception

            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 3.5 SP1 >> Error Instalando >> " & ex.Message)

        End Try

        Try

            ' Only when the OS reports major version 10 is DISM run to enable NetFX3 with /all,
            ' which also enables its parent features. Other versions log success directly after
            ' the installer step.
            If Environment.OSVersion.Version.Major = 10 Then
                Dim featureName As String = "NetFX3"

                Try
                    LlenarTxtMsg("Habilitando .NET Framework 3.5 para Windows 10 >> " & featureName)
                    Application.DoEvents()

                    Dim dismArgs As String = " /online /enable-feature /featurename:" & featureName & " /all"
                    Dim dismProcess As Process = Process.Start("dism", dismArgs)
                    ' Waiting for DISM keeps its OK messages after the feature step. The messages
                    ' are written once the process ends, without reading its exit code.
                    dismProcess.WaitForExit()

                    LlenarTxtMsg("Habilitando .NET Framework 3.5 para Windows 10 >> " & featureName & " >> OK")
                    LlenarTxtMsg("Instalando .NET Framework >> Ok ")
                    Application.DoEvents()
                Catch ex As Exception
                    lblTimer.Text = ""
                    LlenarTxtMsg("Habilitando .NET Framework 3.5 para Windows 10 >> Error >> " & featureName & " >> " & ex.Message)
                End Try

            Else

                LlenarTxtMsg("Instalando .NET Framework >> Ok ")
                Application.DoEvents()

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnDownloadDotNetFramework48_Click(sender As Object, e As EventArgs)

        ' Same three-stage flow as the 3.5 button: prepare folders and download, then the
        ' completion handler, then unzip and install. It uses the v48 zip and the
        ' dotNetFramework\v4.8 folder.
        downloadDotNetFramework48_P1()

    End Sub
    Private Sub downloadDotNetFramework48_P1()

        'Mostramos mensaje en txtMsg
        lblTimer.Text = "Instalando .NET Framework 4.8...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Instalando .NET Framework 4.8 >> ")
        Application.DoEvents()

        ' Creates the same folder tree as the 3.5 path, so running either installer first leaves
        ' every folder present.
        Try
            'Creamos c:\www, c:\www\pos y sus subcarpetas
            If Not Directory.Exists("c:\www") Then
                Directory.CreateDirectory("c:\www")
            End If
            If Not Directory.Exists("c:\www\pos") Then
                Directory.CreateDirectory("c:\www\pos")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework\v3.5") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework\v3.5")
            End If
            If Not Directory.Exists("c:\www\pos\dotNetFramework\v4.8") Then
                Directory.CreateDirectory("c:\www\pos\dotNetFramework\v4.8")
            End If

            If Not Directory.Exists("c:\www\pos\sqlServer") Then
                Directory.CreateDirectory("c:\www\pos\sqlServer")
            End If
            If Not Directory.Exists("c:\www\pos\sqlServer\installer") Then
                Directory.CreateDirectory("c:\www\pos\sqlServer\installer")
            End If
            If Not Directory.Exists("c:\www\pos\urlRewrite") Then
                Directory.CreateDirectory("c:\www\pos\urlRewrite")
            End If

            If Not Directory.Exists("c:\www\pos\db") Then
                Directory.CreateDirectory("c:\www\pos\db")
            End If

            If Not Directory.Exists("c:\www\pos\winapp") Then
                Directory.CreateDirectory("c:\www\pos\winapp")
            End If
            If Not Directory.Exists("c:\www\pos\webapp") Then
                Directory.CreateDirectory("c:\www\pos\webapp")
            End If
            If Not Directory.Exists("c:\www\pos\webapi") Then
                Directory.CreateDirectory("c:\www\pos\webapi")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images\productos") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images\productos")
            End If
            If Not Directory.Exists("c:\www\pos\webapi\images\promociones") Then
                Directory.CreateDirectory("c:\www\pos\webapi\images\promociones")
            End If
            If Not Directory.Exists("c:\www\pos\install") Then
                Directory.CreateDirectory("c:\www\pos\install")
            End If


            Dim webClient As System.Net.WebClient
            Dim urlFileDownload As String = _serverUrl & "/install/dotNetFramework.v48.zip"

            'Mostramos mensaje en txtMsg
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Descargando ZIP >> " & urlFileDownload)
            Application.DoEvents()

            ' A previous v48 zip is removed before downloading so the async download writes a
            ' fresh file.
            If System.IO.File.Exists("C:\www\pos\install\dotNetFramework.v48.zip") Then
                System.IO.File.Delete("C:\www\pos\install\dotNetFramework.v48.zip")
            End If

            'Iniciamos el proceso de descarga de 100MBs aprox
            webClient = New System.Net.WebClient()
            ' These handlers are the only continuation of the flow. Once DownloadFileAsync
            ' returns, part 1 is done and the Catch no longer applies.
            AddHandler webClient.DownloadProgressChanged, AddressOf webClientDotNetFramework48_DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, AddressOf webClientDotNetFramework48_DownloadFileCompleted
            webClient.DownloadFileAsync(New Uri(urlFileDownload), "C:\www\pos\install\dotNetFramework.v48.zip")

        Catch ex As Exception

            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Error >> " & ex.Message)

        End Try

    End Sub
    Private Sub webClientDotNetFramework48_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Try
            ' Same MB conversion as the 3.5 handler. For example, 26,214,400 of 104,857,600 bytes
            ' shows "25.0 de 100.0 MB (25%)". Exceptions are ignored so the transfer continues.
            Dim mbReceibed As Double = Double.Parse(e.BytesReceived.ToString()) / 1024 / 1024
            Dim mbTotal As Double = Double.Parse(e.TotalBytesToReceive.ToString()) / 1024 / 1024
            Dim percentage As Double = mbReceibed / mbTotal * 100

            'Mostramos mensaje en txtMsg
            lblTimer.Text = FormatNumber(mbReceibed, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(mbTotal, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", percentage) & "%)"
            Application.DoEvents()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub webClientDotNetFramework48_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Stops without touching the zip when the download was cancelled or failed. Otherwise part
        ' 2 runs, with its own errors caught and logged.
        If e.Cancelled OrElse e.Error IsNot Nothing Then
            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Descarga cancelada"))
            Return
        End If
        Try
            downloadDotNetFramework48_P2()
        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Error >> " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the 3.5 path, there is no DISM step. Success is logged right after the installer
    ''' process exits, inside the same Try as the installer.
    ''' </summary>
    Private Sub downloadDotNetFramework48_P2()

        'Mostramos mensaje en txtMsg
        LlenarTxtMsg("Instalando .NET Framework 4.8 >> Descomprimiendo ZIP")
        Application.DoEvents()

        'Descomprimimos todo el zip en dotNetFramework\v4.8
        Using zip1 As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read("C:\www\pos\install\dotNetFramework.v48.zip")

            'Determinamos cuántos archivos en total hay dentro del Zip
            Dim totalZipped As Integer = 0
            Dim e As Ionic.Zip.ZipEntry
            ' Counts the entries first so each extraction step can show its position and
            ' percentage against a known total.
            For Each e In zip1
                totalZipped += 1
            Next

            'Recorremos archivo por archivo e iremos extrayendolos
            Dim actualFile As Integer = 1
            For Each e In zip1
                Dim percentage As Double = (actualFile / totalZipped) * 100

                'Mostramos mensaje en txtMsg
                lblTimer.Text = FormatNumber(actualFile, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(totalZipped, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", percentage) & "%)"
                Application.DoEvents()

                ' Extracts into dotNetFramework\v4.8, overwriting files from any earlier run so
                ' that reinstalling does not stop on existing files.
                e.Extract("C:\www\pos\dotNetFramework\v4.8\", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)

                actualFile += 1

            Next

        End Using

        Try

            'Mostramos mensaje en txtMsg
            lblTimer.Text = "Instalando .NET Framework 4.8 ..."
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Instalando ")
            Application.DoEvents()

            'Ejecutamos instalación...
            Dim psi As New ProcessStartInfo
            Dim p As New Process
            With psi
                ' Shell execute with the "runas" verb requests elevation for the installer. Quiet
                ' mode with no restart lets the app keep running, and WaitForExit holds the UI
                ' until the installer ends.
                .UseShellExecute = True
                .FileName = "C:\www\pos\dotNetFramework\v4.8\dotNetFramework.v48.exe"
                .Arguments = " /q /norestart"
                .WindowStyle = ProcessWindowStyle.Normal
                .Verb = "runas"
            End With
            p = Process.Start(psi)
            p.WaitForExit()

            'Mostramos mensaje en txtMsg
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Ok ")

            Application.DoEvents()

        Catch ex As Exception

            lblTimer.Text = ""
            LlenarTxtMsg("Instalando .NET Framework 4.8 >> Error Instalando >> " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Begins the SQL Server setup chain at its first stage, in the same way as the .NET Framework
    ''' buttons.
    ''' </summary>
    Private Sub btnDownloadSQLServer_Click(sender As Object, e As EventArgs)

        downloadSQLServer_P1()

    End Sub

End Class
