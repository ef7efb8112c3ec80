Imports Ionic.Zip
Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Web.Administration
Imports Application = System.Windows.Forms.Application
Imports AlraTec.PoS.ClassLibrary

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm


#Region "Instalar SQL Server"

    ''' <summary>
    ''' Starts the SQL Server Express setup chain. It prepares the folder tree, clears any earlier
    ''' zip, and begins an asynchronous download. The work then continues in
    ''' webClientSQLServer_DownloadFileCompleted, which hands off to downloadSQLServer_P2 for
    ''' extraction and installation.
    ''' </summary>
    Private Sub downloadSQLServer_P1()

        ' _tipoWinSO appears in every message and also picks the zip name on the server and the
        ' installer subfolder that install.bat is run from, so those server files must carry the
        ' same suffix.
        Me.lblTimer.Text = "Instalando SQL Server Express 2014 (" & _tipoWinSO & ")...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ")")
        ' All this work runs on the UI thread, so DoEvents is what lets the label and message box
        ' repaint before the next blocking step.
        Application.DoEvents()

        Try
            ' Builds the same c:\www\pos tree that downloadDB_P1 and downloadUrlRewrite_P1 build,
            ' so whichever setup step runs first prepares the folders the others expect. Each
            ' check skips folders that already exist, which makes the step repeatable.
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

            ' The remote name follows the pattern sqlServerExpress2014.T.zip under /install, where
            ' T is the value of _tipoWinSO. The local copy in c:\www\pos\install uses the same
            ' name, which is the path downloadSQLServer_P2 later reads.
            Dim fileZipUrl As String = _serverUrl & "/install/sqlServerExpress2014." & _tipoWinSO & ".zip"
            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Descargando ZIP >> " & fileZipUrl)
            Application.DoEvents()


            ' Removes a copy left by an earlier run before the new download writes to the same
            ' path.
            If File.Exists(("C:\www\pos\install\sqlServerExpress2014." & _tipoWinSO & ".zip")) Then
                File.Delete("C:\www\pos\install\sqlServerExpress2014." & _tipoWinSO & ".zip")
            End If

            ' WebClient raises its progress and completion events through the context captured
            ' when the download starts. Because this is started from the form, the handlers can
            ' set lblTimer directly.
            Dim w As New System.Net.WebClient
            AddHandler w.DownloadProgressChanged, AddressOf webClientSQLServer_DownloadProgressChanged
            AddHandler w.DownloadFileCompleted, AddressOf webClientSQLServer_DownloadFileCompleted
            ' DownloadFileAsync returns at once; the transfer continues in the background while
            ' the form stays responsive.
            w.DownloadFileAsync(New Uri(fileZipUrl), "C:\www\pos\install\sqlServerExpress2014." & _tipoWinSO & ".zip")
            ' Returns right after the download starts. Nothing after this point in the method runs
            ' on success; the next stage begins only from the completion handler.
            Exit Sub

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Error >> " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Shows download progress in megabytes. For example, 52428800 of 104857600 bytes gives "50.0
    ''' de 100.0 MB (50%)". The empty Catch makes sure a failing progress update never interrupts
    ''' the transfer.
    ''' </summary>
    Private Sub webClientSQLServer_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs)
        Try
            ' Dividing by 1048576 (1024 × 1024) turns the Int64 byte counts into megabytes; the
            ' Parse of ToString only converts the value to Double.
            Dim recd As Double = Double.Parse(e.BytesReceived.ToString) / 1048576
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString) / 1048576
            Dim percentage As Double = recd / tot * 100

            ' FormatNumber is called with one decimal and digit grouping on. The "{0:00}" format
            ' rounds to a whole number and pads it to at least two digits, so 7.4 shows as "07"
            ' and 100 shows as "100".
            Me.lblTimer.Text = FormatNumber(recd, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", percentage) & "%)"
            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Ends the chain on a failed or cancelled download, showing the error message or "Cancelado".
    ''' Only a completed download moves on to extraction and installation.
    ''' </summary>
    Private Sub webClientSQLServer_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadSQLServer_P2()
    End Sub


    ''' <summary>
    ''' Second stage, reached only after a successful download. It unpacks the zip into
    ''' sqlServer\installer, then runs the packaged install.bat elevated and waits for it, judging
    ''' success by the exit code.
    ''' </summary>
    Private Sub downloadSQLServer_P2()

        LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Descomprimiendo ZIP")
        Application.DoEvents()

        ' Reading and extracting happen before the Try below. An exception from a damaged zip is
        ' therefore not logged through LlenarTxtMsg here; it leaves this method and propagates up
        ' into the completion handler.
        Using zip As ZipFile = ZipFile.Read("C:\www\pos\install\sqlServerExpress2014." & _tipoWinSO & ".zip")
            ' The first pass only counts entries so the second pass can show "i de cantidad". With
            ' an empty zip the second loop never runs, so the division below is never reached with
            ' zero.
            Dim cantidad As Integer = 0
            For Each z As ZipEntry In zip
                cantidad += 1
            Next

            Dim i As Integer = 1
            Dim porcentaje = 0.0
            For Each entry As ZipEntry In zip
                ' With 12 entries, the third one gives 3 / 12 × 100 = 25, shown as "3 de 12
                ' Archivos (25%)". Counting starts at 1, so the last entry shows 100%.
                porcentaje = (CType(i, Double) / CType(cantidad, Double)) * 100
                Me.lblTimer.Text = FormatNumber(i, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(cantidad, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", porcentaje) & "%)"
                Application.DoEvents()
                ' Entries keep their folder paths from the zip. For the file named at the start of
                ' the next step to exist, the archive must hold a folder sqlServerExpress2014.T
                ' containing install.bat.
                entry.Extract("C:\www\pos\sqlServer\installer", ExtractExistingFileAction.OverwriteSilently)
                i = i + 1
            Next

        End Using

        Try
            Me.lblTimer.Text = "Instalando SQL Server Express 2014 (" & _tipoWinSO & ") ..."
            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Instalando ")
            Application.DoEvents()

            Dim mStartInfo As ProcessStartInfo = New ProcessStartInfo()
            Dim mProcess As Process = New Process()
            With mStartInfo
                ' UseShellExecute must be True for the "runas" verb to take effect; that is what
                ' raises the elevation prompt that an installer needs.
                .UseShellExecute = True
                .FileName = "C:\www\pos\sqlServer\installer\sqlServerExpress2014." & _tipoWinSO & "\install.bat"
                .WindowStyle = ProcessWindowStyle.Normal
                .Verb = "runas"
            End With

            ' Process.Start replaces the Process created above. If the user declines the elevation
            ' prompt, it throws a Win32Exception, which the Catch below reports.
            mProcess = Process.Start(mStartInfo)
            ' Blocks the UI thread until the batch file ends. The form will not repaint during the
            ' install, and the label keeps its last text.
            mProcess.WaitForExit()

            ' Any nonzero exit code from install.bat counts as failure. The code itself is printed
            ' so the cause can be traced in the batch file.
            If mProcess.ExitCode <> 0 Then
                Me.lblTimer.Text = ""
                LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Error >> " & mProcess.ExitCode)
                Exit Sub
            End If

            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Ok ")
            Application.DoEvents()

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Instalando SQL Server Express 2014 (" & _tipoWinSO & ") >> Error >> " & ex.Message)
        End Try

    End Sub

#End Region


#Region "Crear Base de Datos"
    ''' <summary>
    ''' Button entry point for the database setup chain.
    ''' </summary>
    Private Sub btnDownloadDB_Click(sender As Object, e As EventArgs)
        downloadDB_P1()
    End Sub


    ''' <summary>
    ''' Starts the database setup with the same pattern as the SQL Server stage: create the folder
    ''' tree, clear the old zip, and begin an asynchronous download.
    ''' webClientDB_DownloadFileCompleted then runs downloadDB_P2.
    ''' </summary>
    Private Sub downloadDB_P1()
        Me.lblTimer.Text = "Descargando Base de Datos...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Descargando Base de Datos >> ")
        Application.DoEvents()

        Try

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

            ' Unlike the other downloads, the database archive has a fixed name with no _tipoWinSO
            ' suffix.
            Dim fileZipUrl As String = _serverUrl & "/install/db.zip"
            LlenarTxtMsg("Descargando Base de Datos >> Descargando ZIP >> " & fileZipUrl)
            Application.DoEvents()

            If File.Exists(("C:\www\pos\install\db.zip")) Then
                File.Delete("C:\www\pos\install\db.zip")
            End If

            Dim w As New System.Net.WebClient
            AddHandler w.DownloadProgressChanged, AddressOf webClientDB_DownloadProgressChanged
            AddHandler w.DownloadFileCompleted, AddressOf webClientDB_DownloadFileCompleted
            ' The download runs in the background; this method returns right after and does
            ' nothing more on success.
            w.DownloadFileAsync(New Uri(fileZipUrl), "C:\www\pos\install\db.zip")
            Exit Sub

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Descargando Base de Datos >> Error >> " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Same megabyte progress display as the SQL Server download, writing to the shared lblTimer
    ''' label.
    ''' </summary>
    Private Sub webClientDB_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs)
        Try
            Dim recd As Double = Double.Parse(e.BytesReceived.ToString) / 1048576
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString) / 1048576
            Dim percentage As Double = recd / tot * 100

            Me.lblTimer.Text = FormatNumber(recd, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", percentage) & "%)"
            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Continues to extraction and database creation only when the download neither failed nor was
    ''' cancelled.
    ''' </summary>
    Private Sub webClientDB_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Descargando Base de Datos >> Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadDB_P2()
    End Sub


    ''' <summary>
    ''' Unpacks db.zip into c:\www\pos\db. It then connects to master to create the PoS database and
    ''' afterwards restores it from the unpacked backup. Creation and restore sit in separate Try
    ''' blocks, so the restore is still tried when creation fails.
    ''' </summary>
    Private Sub downloadDB_P2()

        LlenarTxtMsg("Descargando Base de Datos >> Descomprimiendo ZIP")
        Application.DoEvents()

        Using zip As ZipFile = ZipFile.Read("C:\www\pos\install\db.zip")
            Dim cantidad As Integer = 0
            For Each z As ZipEntry In zip
                cantidad += 1
            Next

            Dim i As Integer = 1
            Dim porcentaje = 0.0
            For Each entry As ZipEntry In zip
                porcentaje = (CType(i, Double) / CType(cantidad, Double)) * 100
                Me.lblTimer.Text = FormatNumber(i, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(cantidad, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", porcentaje) & "%)"
                Application.DoEvents()
                ' The restore below reads c:\www\PoS\db\db.bak, so the archive must carry db.bak
                ' at its root. Windows paths ignore case, so PoS and pos name the same folder.
                entry.Extract("C:\www\pos\db", ExtractExistingFileAction.OverwriteSilently)
                i = i + 1
            Next

        End Using

        Me.lblTimer.Text = "Creando Base de Datos..."
        LlenarTxtMsg("Descargando Base de Datos >> Creando Base de Datos >> PoS ")

        Try
            ' The entity context is used only to get its connection string.
            Dim context As New AlraTecPoSEntities

            ' Points the connection at master, because PoS does not exist yet and cannot be
            ' opened. String.Replace is case-sensitive, so the stored string must contain "initial
            ' catalog=PoS" exactly; otherwise it is left unchanged.
            Dim sSQL As String = context.Database.Connection.ConnectionString.Replace("initial catalog=PoS", "initial catalog=master")
            Dim sqlConn As New SqlClient.SqlConnection(sSQL)
            Using sqlConn

                sqlConn.Open()

                Dim cmd As SqlClient.SqlCommand
                cmd = sqlConn.CreateCommand()
                ' A timeout of 0 removes the command time limit, so creating a large file cannot
                ' be cut off.
                cmd.CommandTimeout = 0

                ' Places the data and log files under c:\www\pos\sqlServer at 100 MB and 10 MB,
                ' each growing 10% at a time. If PoS already exists this fails. The failure is
                ' only logged, and the restore below still runs.
                cmd.CommandText = "CREATE DATABASE PoS ON PRIMARY (NAME = PoS,  FILENAME = 'c:\www\pos\sqlServer\pos.mdf',  SIZE = 100MB,  FILEGROWTH = 10%)  LOG ON (NAME = PoS_Log,  FILENAME = 'c:\www\pos\sqlServer\pos.ldf',  SIZE = 10MB,  FILEGROWTH = 10%)"
                cmd.ExecuteNonQuery()

            End Using

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Descargando Base de Datos >> Error Creando DB >> PoS >> " & ex.Message)
        End Try

        ' Kept separate from the creation step so that a database left by an earlier run can still
        ' be overwritten from the backup.
        Try
            Me.lblTimer.Text = "Restaurando Base de Datos. Espere..."
            LlenarTxtMsg("Descargando Base de Datos >> Restaurando Base de Datos >> PoS ")

            Dim context As New AlraTecPoSEntities

            Dim sSQL As String = context.Database.Connection.ConnectionString.Replace("initial catalog=PoS", "initial catalog=master")
            Dim sqlConn As New SqlClient.SqlConnection(sSQL)
            Using sqlConn

                sqlConn.Open()

                Dim cmd As SqlClient.SqlCommand
                cmd = sqlConn.CreateCommand()
                cmd.CommandTimeout = 0

                ' WITH REPLACE overwrites an existing PoS. The MOVE clauses map the backup's
                ' logical files PoS and PoS_Log onto the same paths used at creation, so those
                ' logical names must match the ones stored in db.bak.
                cmd.CommandText = "RESTORE DATABASE PoS  FROM DISK = 'c:\www\PoS\db\db.bak'  WITH REPLACE,  MOVE 'PoS' TO 'c:\www\pos\sqlServer\pos.mdf',  MOVE 'PoS_Log' TO 'c:\www\pos\sqlServer\pos.ldf'"
                cmd.ExecuteNonQuery()

            End Using

            Me.lblTimer.Text = ""
            LlenarTxtMsg("Descargando Base de Datos >> Ok ")

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Descargando Base de Datos >> Error Restaurando DB >> PoS >> " & ex.Message)
        End Try

    End Sub

#End Region


#Region "Habilitar Funcionalidades de IIS"

    Private Sub btnEnableIIS_Click(sender As Object, e As EventArgs)

        Me.lblTimer.Text = "Habilitando Funcionalidades de IIS ...."

        ' The order puts each parent feature before its children. The /all switch also enables any
        ' parents that are missing.
        Dim listaFeatures As New List(Of String)

        '--Management Tools
        listaFeatures.Add("IIS-WebServer")
        listaFeatures.Add("IIS-WebServerRole")
        listaFeatures.Add("IIS-WebServerManagementTools")
        listaFeatures.Add("IIS-ManagementConsole")
        listaFeatures.Add("IIS-ManagementService")

        '--Common HTTP Features
        listaFeatures.Add("IIS-CommonHttpFeatures")
        listaFeatures.Add("IIS-StaticContent")
        listaFeatures.Add("IIS-DefaultDocument")
        listaFeatures.Add("IIS-HttpErrors")
        listaFeatures.Add("IIS-DirectoryBrowsing")


        '--Performance
        listaFeatures.Add("IIS-Performance")
        listaFeatures.Add("IIS-HttpCompressionStatic")
        listaFeatures.Add("IIS-HttpCompressionDynamic")

        '--Application Development
        listaFeatures.Add("IIS-ApplicationDevelopment")
        listaFeatures.Add("IIS-NetFxExtensibility")
        listaFeatures.Add("IIS-NetFxExtensibility45")
        listaFeatures.Add("IIS-ASPNET")
        listaFeatures.Add("IIS-ASPNET45")
        listaFeatures.Add("IIS-ASP")
        listaFeatures.Add("IIS-CGI")
        listaFeatures.Add("IIS-ISAPIExtensions")
        listaFeatures.Add("IIS-ISAPIFilter")

        '--Health and Diagnostics 
        listaFeatures.Add("IIS-HealthAndDiagnostics")
        listaFeatures.Add("IIS-HttpLogging")

        '--Security 
        listaFeatures.Add("IIS-Security")
        listaFeatures.Add("IIS-RequestFiltering")

        ' Stays True only if every dism call ended with 0 or 3010 and none threw.
        Dim todoOk As Boolean = True


        For Each item In listaFeatures
            Try
                LlenarTxtMsg("Habilitando Funcionalidades de IIS >> " & item)
                Application.DoEvents()

                Dim mStartInfo As ProcessStartInfo = New ProcessStartInfo()
                Dim mProcess As Process = New Process()
                With mStartInfo
                    .UseShellExecute = True
                    .FileName = "dism"
                    ' For IIS-ASPNET45 the command line becomes "dism /online /enable-feature
                    ' /featurename:IIS-ASPNET45 /all"; /online targets the running Windows
                    ' installation.
                    .Arguments = " /online /enable-feature /featurename:" & item & " /all"
                    .WindowStyle = ProcessWindowStyle.Normal
                    .Verb = "runas"
                End With

                mProcess = Process.Start(mStartInfo)
                ' Each feature blocks the UI thread until its dism process ends, so the list is
                ' enabled one item at a time.
                mProcess.WaitForExit()

                ' Exit code 3010 means success with a restart required, so it is counted as
                ' success along with 0.
                If mProcess.ExitCode <> 0 AndAlso mProcess.ExitCode <> 3010 Then
                    todoOk = False
                    LlenarTxtMsg("Habilitando Funcionalidades de IIS >> Error >> " & item & " >> " & mProcess.ExitCode)
                Else
                    LlenarTxtMsg("Habilitando Funcionalidades de IIS >> " & item & " >> Ok")
                End If
            Catch ex As Exception
                todoOk = False
                Me.lblTimer.Text = ""
                LlenarTxtMsg("Habilitando Funcionalidades de IIS >> Error >> " & item & " >> " & ex.Message)
            End Try
        Next

        ' Clears the progress label once all features have been tried and writes one overall
        ' result line.
        Me.lblTimer.Text = ""
        If todoOk Then
            LlenarTxtMsg("Habilitando Funcionalidades de IIS >> Ok")
        Else
            LlenarTxtMsg("Habilitando Funcionalidades de IIS >> Error")
        End If
        Application.DoEvents()

    End Sub

#End Region


#Region "Instalar URL-Rewrite"

    ''' <summary>
    ''' Button entry point for the URL Rewrite setup chain.
    ''' </summary>
    Private Sub btnDownloadUrlRewrite_Click(sender As Object, e As EventArgs)
        downloadUrlRewrite_P1()
    End Sub

    ''' <summary>
    ''' Starts the URL Rewrite setup with the same steps as the other two download stages. After a
    ''' successful download, webClientUrlRewrite_DownloadFileCompleted hands off to
    ''' downloadUrlRewrite_P2.
    ''' </summary>
    Private Sub downloadUrlRewrite_P1()

        Me.lblTimer.Text = "Instalando IIS Url-Rewrite (" & _tipoWinSO & ")...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> ")
        Application.DoEvents()

        Try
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

            ' The remote name IIS.UrlRewriteModule.T.zip depends on _tipoWinSO, so the server
            ' needs one archive for each value it can take.
            Dim fileZipUrl As String = _serverUrl & "/install/IIS.UrlRewriteModule." & _tipoWinSO & ".zip"
            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> Descargando ZIP >> " & fileZipUrl)
            Application.DoEvents()


            ' Clears a copy from an earlier run at the exact path the download below writes to.
            If File.Exists(("C:\www\pos\install\IIS.UrlRewriteModule." & _tipoWinSO & ".zip")) Then
                File.Delete("C:\www\pos\install\IIS.UrlRewriteModule." & _tipoWinSO & ".zip")
            End If

            Dim w As New System.Net.WebClient
            AddHandler w.DownloadProgressChanged, AddressOf webClientUrlRewrite_DownloadProgressChanged
            AddHandler w.DownloadFileCompleted, AddressOf webClientUrlRewrite_DownloadFileCompleted
            w.DownloadFileAsync(New Uri(fileZipUrl), "C:\www\pos\install\IIS.UrlRewriteModule." & _tipoWinSO & ".zip")
            ' Returns right after the download starts; all later work waits for the completion
            ' event.
            Exit Sub

        Catch ex As Exception
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same megabyte progress display as the other downloads; the empty Catch keeps a progress
    ''' error from reaching the transfer.
    ''' </summary>
    Private Sub webClientUrlRewrite_DownloadProgressChanged(sender As Object, e As Net.DownloadProgressChangedEventArgs)
        Try
            Dim recd As Double = Double.Parse(e.BytesReceived.ToString) / 1048576
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString) / 1048576
            Dim percentage As Double = recd / tot * 100

            Me.lblTimer.Text = FormatNumber(recd, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", percentage) & "%)"
            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A failed or cancelled download is logged and stops here; only a completed download reaches
    ''' the next stage.
    ''' </summary>
    Private Sub webClientUrlRewrite_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            Me.lblTimer.Text = ""
            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadUrlRewrite_P2()
    End Sub

#End Region

End Class
