Imports System.IO
Imports System.Net
Imports System.ServiceProcess
Imports Telerik.WinControls.UI
Imports AlraTec.PoS.BLL
Imports AlraTec.PoS.DAL
Imports System.ComponentModel
Imports Microsoft.Web.Administration
Imports System.Runtime.InteropServices
Imports SKIA.FuncionesComunes
Imports System.Net.Http
Imports Flurl.Http
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports Application = System.Windows.Forms.Application

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region " Download "

    ''' <summary>
    ''' Shared by the IIS setup steps. btnConfigurarIIS_Click clears it, and the catch blocks of
    ''' crearAppPool, crearWebsiteEnIIS and crearWebAPIEnIIS set it. The final summary line reads
    ''' it, so one failed step reports "Error" even when the later steps succeed.
    ''' </summary>
    Private _iisConfigConError As Boolean = False

    Private Sub downloadUrlRewrite_P2()
        LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> Descomprimiendo ZIP")
        Application.DoEvents()

        ' The Using closes the archive before the installer starts, so the ZIP file is no longer
        ' held open while the MSI runs.
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read("C:\www\pos\install\" & _
                                                                "IIS.UrlRewriteModule." & _
                                                                _tipoWinSO & _
                                                                ".zip")
            ' This first pass only counts the entries so the progress label can show a total.
            ' Extraction happens in the second loop.
            Dim count As Integer = 0
            For Each z As Ionic.Zip.ZipEntry In zip
                count += 1
            Next

            ' The counter starts at 1 so the last entry shows 100%. For example, with 4 entries
            ' the label reads 25, 50, 75 and then 100.
            Dim i2 As Integer = 1
            For Each ze As Ionic.Zip.ZipEntry In zip
                Dim perc As Double = i2 / count * 100
                lblTimer.Text = FormatNumber(i2, 0, TriState.False, TriState.False, TriState.True) & " de " & _
                                     FormatNumber(count, 0, TriState.False, TriState.False, TriState.True) & " " & _
                                     "Archivos" & _
                                     " (" & String.Format("{0:00}", perc) & "%)"
                ' Extraction runs on the UI thread, so DoEvents is what lets the label repaint
                ' between entries.
                Application.DoEvents()

                ' OverwriteSilently lets a repeated run replace files left by an earlier
                ' extraction without prompting or throwing.
                ze.Extract("C:\www\pos\urlRewrite", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)

                i2 += 1
            Next

        End Using

        ' Only the install step is inside this Try. An error while reading or extracting the
        ' archive is raised to the caller instead of being logged here.
        Try
            lblTimer.Text = "Instalando IIS Url-Rewrite (" & _tipoWinSO & ")..."
            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> " & "Instalando ")
            Application.DoEvents()

            Dim instProCreate As New ProcessStartInfo()
            Dim instalUrlRewriteProc As New Process()
            With instProCreate
                ' Verb "runas" takes effect only with UseShellExecute set to True. The shell then
                ' opens the .msi with its registered handler and asks for elevation.
                .UseShellExecute = True
                .FileName = "C:\www\pos\urlRewrite\IIS.UrlRewriteModule." & _tipoWinSO & ".msi"
                .WindowStyle = ProcessWindowStyle.Normal
                .Verb = "runas"
            End With
            instalUrlRewriteProc = Process.Start(instProCreate)
            ' WaitForExit blocks the UI thread until the installer window closes, so the "Ok" line
            ' is written only after setup ends. The installer's exit code is not read, so "Ok"
            ' means the process started and ended.
            instalUrlRewriteProc.WaitForExit()
            instalUrlRewriteProc.Dispose()

            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> " & "Ok ")
            Application.DoEvents()
        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Instalando IIS Url-Rewrite (" & _tipoWinSO & ") >> " & "Error Instalando >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the IIS setup in order. The pool comes first because both applications are bound to it
    ''' by name, and the folders come before the applications that point at them. "/PoS" is
    ''' registered before "/PoS/WebAPI". The three IIS steps catch their own errors, so one failure
    ''' does not stop the next step. crearDirectorios has no handler of its own, so an IO error
    ''' there leaves this method before the site steps run.
    ''' </summary>
    Private Sub btnConfigurarIIS_Click(sender As System.Object, e As System.EventArgs)
        lblTimer.Text = "Configurando IIS ...."
        ' Cleared on each click so the summary reflects only this run.
        _iisConfigConError = False

        'Crear AppPool
        '------------------------------------------------------------------------------------
        crearAppPool()

        'Crear Directorios
        '------------------------------------------------------------------------------------
        crearDirectorios()

        'Crear Website
        '------------------------------------------------------------------------------------
        crearWebsiteEnIIS()

        'Crear WebAPI
        '------------------------------------------------------------------------------------
        crearWebAPIEnIIS()

        lblTimer.Text = ""
        ' The single summary line. Per-step details have already been written by each step.
        LlenarTxtMsg("Configurando IIS >> " & If(_iisConfigConError, "Error", "Ok"))
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Creates the AlraTecPoSAppPool pool only when no pool with that exact name exists. An
    ''' existing pool is reported as "Ya existe" and its settings are left untouched.
    ''' </summary>
    Private Sub crearAppPool()
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Configurando IIS >> Instalación AppPool >> AlraTecPoSAppPool")
        Application.DoEvents()

        Try
            ' ServerManager edits the IIS configuration in memory. Nothing is persisted until
            ' CommitChanges, and the Using releases the configuration afterwards.
            Using serverManager As New ServerManager
            Dim appPoolExists As Boolean = False
            For Each appPool As ApplicationPool In serverManager.ApplicationPools
                If appPool.Name = "AlraTecPoSAppPool" Then
                    appPoolExists = True
                    Exit For
                End If
            Next

            If appPoolExists Then
                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> Instalación AppPool >> AlraTecPoSAppPool >> " & "Ya existe")
                Application.DoEvents()
            Else
                Dim appPool As ApplicationPool = serverManager.ApplicationPools.Add("AlraTecPoSAppPool")
                appPool.ManagedPipelineMode = ManagedPipelineMode.Integrated
                appPool.AutoStart = True
                ' Makes the pool's worker process run as 32-bit on 64-bit Windows.
                appPool.Enable32BitAppOnWin64 = True
                ' AlwaysRunning starts the worker process when IIS starts instead of waiting for
                ' the first request.
                appPool.StartMode = StartMode.AlwaysRunning
                appPool.ManagedPipelineMode = ManagedPipelineMode.Integrated
                appPool.ManagedRuntimeVersion = "v4.0"
                ' Writing the IIS configuration needs administrative rights. Without them this
                ' throws, and the catch below flags the error.
                serverManager.CommitChanges()

                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> Instalación AppPool >> AlraTecPoSAppPool >> " & "Ok")
                Application.DoEvents()
            End If
            End Using
        Catch ex As Exception
            _iisConfigConError = True
            lblTimer.Text = ""
            LlenarTxtMsg("Configurando IIS >> Instalación AppPool >> AlraTecPoSAppPool >> " & "Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the c:\www\pos folder tree one level at a time, creating each folder only when it is
    ''' absent. Directory.CreateDirectory also creates missing parents and does nothing for an
    ''' existing folder, so a rerun leaves existing content alone. Unlike the download methods, this
    ''' list does not create the install folder.
    ''' </summary>
    Private Sub crearDirectorios()
        LlenarTxtMsg("Configurando IIS >> Creando directorios >> " & "c:\www\pos")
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
    End Sub

    ''' <summary>
    ''' Registers the web application at "/PoS", backed by c:\www\pos\webapp, under the first site
    ''' in the IIS site collection. An existing application with that path is reported and left
    ''' unchanged.
    ''' </summary>
    Private Sub crearWebsiteEnIIS()
        LlenarTxtMsg("Configurando IIS >> Website @ IIS")
        Application.DoEvents()

        Try
            Using serverManager As New ServerManager
            ' Sites(0) is taken by position, not by name. If the server has no sites this throws,
            ' and the catch flags the error.
            Dim website As Site = serverManager.Sites(0)

            Dim appExists As Boolean = False
            For Each app As Microsoft.Web.Administration.Application In serverManager.Sites(0).Applications
                ' The match is on the exact path string, so an application registered under a
                ' different spelling of the path is not detected here.
                If app.Path = "/PoS" Then
                    appExists = True
                    Exit For
                End If
            Next

            If appExists Then
                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> Website @ IIS >> " & "Ya existe")
                Application.DoEvents()
            Else
                ' The pool is assigned by name only. If crearAppPool failed, the application is
                ' still registered with that pool name.
                Dim newApp As Microsoft.Web.Administration.Application = website.Applications.Add("/PoS", "c:\www\pos\webapp")
                newApp.ApplicationPoolName = "AlraTecPoSAppPool"
                serverManager.CommitChanges()

                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> Website @ IIS >> " & "Ok")
                Application.DoEvents()
            End If
            End Using

        Catch ex As Exception
            _iisConfigConError = True
            lblTimer.Text = ""
            LlenarTxtMsg("Configurando IIS >> Website @ IIS >> " & "Error >> " & ex.Message)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Registers "/PoS/WebAPI", backed by c:\www\pos\webapi, in the same first site. It sits
    ''' beneath "/PoS" by path and shares its pool.
    ''' </summary>
    Private Sub crearWebAPIEnIIS()
        LlenarTxtMsg("Configurando IIS >> WebAPI @ IIS")
        Application.DoEvents()

        Try
            Using serverManager As New ServerManager
            Dim webSite As Site = serverManager.Sites(0)

            Dim appExists As Boolean = False
            For Each app As Microsoft.Web.Administration.Application In serverManager.Sites(0).Applications
                ' This looks for the nested path itself. The existence of "/PoS" does not count as
                ' a match.
                If app.Path = "/PoS/WebAPI" Then
                    appExists = True
                    Exit For
                End If
            Next

            If appExists Then
                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> WebAPI @ IIS >> " & "Ya existe")
                Application.DoEvents()
            Else
                Dim newApp As Microsoft.Web.Administration.Application = webSite.Applications.Add("/PoS/WebAPI", "c:\www\pos\webapi")
                newApp.ApplicationPoolName = "AlraTecPoSAppPool"
                serverManager.CommitChanges()

                lblTimer.Text = ""
                LlenarTxtMsg("Configurando IIS >> WebAPI @ IIS >> " & "Ok")
                Application.DoEvents()
            End If
            End Using

        Catch ex As Exception
            _iisConfigConError = True
            lblTimer.Text = ""
            LlenarTxtMsg("Configurando IIS >> WebAPI @ IIS >> " & "Error >> " & ex.Message)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' First half of the WinApp update. It makes sure the folder tree, including install, exists,
    ''' deletes any old winapp.zip and starts an asynchronous download from _serverUrl. The method
    ''' returns as soon as the download starts. The work continues in
    ''' webClientWinApp_DownloadFileCompleted, which calls downloadWinApp_P2 only on success.
    ''' </summary>
    Private Sub downloadWinApp_P1()
        lblTimer.Text = "Actualizando WinApp...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Actualizando WinApp >> ")
        Application.DoEvents()

        Try

            LlenarTxtMsg("Actualizando WinApp >> " & "Creando Directorios")
            Application.DoEvents()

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

            ' The relative path is appended as is. A base URL that ends in "/" therefore produces
            ' a double slash before "install".
            Dim serverDir As String = _serverUrl + "/install/winapp.zip"

            LlenarTxtMsg("Actualizando WinApp >> Descargando ZIP >> " & serverDir)
            Application.DoEvents()

            ' The previous archive is removed first, so the file that downloadWinApp_P2 later
            ' reads comes from this download.
            If File.Exists("C:\www\pos\install\winapp.zip") Then
                File.Delete("C:\www\pos\install\winapp.zip")
            End If

            ' The client is not in a Using block because the download outlives this method. The
            ' completed handler disposes it.
            Dim webClient As New System.Net.WebClient

            AddHandler webClient.DownloadProgressChanged, AddressOf webClientWinApp_DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, AddressOf webClientWinApp_DownloadFileCompleted
            ' Started from the UI thread, WebClient raises its progress and completion events back
            ' on that thread, which is why the handlers can update lblTimer directly.
            webClient.DownloadFileAsync(New Uri(serverDir), "C:\www\pos\install\winapp.zip")

        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WinApp >> " & "Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Converts byte counts to MB by dividing by 1048576 (1024 × 1024). For example, 5242880 of
    ''' 20971520 bytes shows "5.0 de 20.0 MB (25%)".
    ''' </summary>
    Private Sub webClientWinApp_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            Dim downl As Double = Double.Parse(e.BytesReceived.ToString()) / 1048576
            ' TotalBytesToReceive is -1 when the server sends no length. The label then shows a
            ' negative total and percentage.
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString()) / 1048576

            Dim perc As Double = downl / tot * 100

            lblTimer.Text = FormatNumber(downl, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", perc) & "%)"
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the download ends. It disposes the client, then either logs the error or
    ''' cancellation and stops, or continues with downloadWinApp_P2.
    ''' </summary>
    Private Sub webClientWinApp_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        DirectCast(sender, System.Net.WebClient).Dispose()
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            lblTimer.Text = ""
            ' Cancellation carries no Error, so "Cancelado" is logged in its place.
            LlenarTxtMsg("Actualizando WinApp >> " & "Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadWinApp_P2()
    End Sub

    ''' <summary>
    ''' Same flow as downloadWinApp_P1 for webapp.zip. The completed handler continues with
    ''' downloadWebApp_P2.
    ''' </summary>
    Private Sub downloadWebApp_P1()
        lblTimer.Text = "Actualizando WebApp...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Actualizando WebApp >> ")
        Application.DoEvents()

        Try

            LlenarTxtMsg("Actualizando WebApp >> " & "Creando Directorios")
            Application.DoEvents()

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

            ' Resolves to the base server URL plus "/install/webapp.zip". The file is saved to
            ' C:\www\pos\install\webapp.zip.
            Dim serverDir As String = _serverUrl + "/install/webapp.zip"

            LlenarTxtMsg("Actualizando WebApp >> Descargando ZIP >> " & serverDir)
            Application.DoEvents()

            If File.Exists("C:\www\pos\install\webapp.zip") Then
                File.Delete("C:\www\pos\install\webapp.zip")
            End If

            Dim webClient As New System.Net.WebClient

            AddHandler webClient.DownloadProgressChanged, AddressOf webClientWebApp_DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, AddressOf webClientWebApp_DownloadFileCompleted
            webClient.DownloadFileAsync(New Uri(serverDir), "C:\www\pos\install\webapp.zip")

        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebApp >> " & "Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' MB progress for the WebApp download, using the same arithmetic and the same silent catch as
    ''' the WinApp handler.
    ''' </summary>
    Private Sub webClientWebApp_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            Dim downl As Double = Double.Parse(e.BytesReceived.ToString()) / 1048576
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString()) / 1048576

            Dim perc As Double = downl / tot * 100

            lblTimer.Text = FormatNumber(downl, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", perc) & "%)"
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hands off to downloadWebApp_P2 only when the download neither failed nor was cancelled.
    ''' </summary>
    Private Sub webClientWebApp_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        DirectCast(sender, System.Net.WebClient).Dispose()
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebApp >> " & "Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadWebApp_P2()
    End Sub

    ''' <summary>
    ''' Same flow for webapi.zip. Success continues in downloadWebAPI_P2.
    ''' </summary>
    Private Sub downloadWebAPI_P1()
        lblTimer.Text = "Actualizando WebAPI...."
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Actualizando WebAPI >> ")
        Application.DoEvents()

        Try

            LlenarTxtMsg("Actualizando WebAPI >> " & "Creando Directorios")
            Application.DoEvents()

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

            ' Resolves to the base server URL plus "/install/webapi.zip". The file is saved to
            ' C:\www\pos\install\webapi.zip.
            Dim serverDir As String = _serverUrl + "/install/webapi.zip"

            LlenarTxtMsg("Actualizando WebAPI >> Descargando ZIP >> " & serverDir)
            Application.DoEvents()

            If File.Exists("C:\www\pos\install\webapi.zip") Then
                File.Delete("C:\www\pos\install\webapi.zip")
            End If

            Dim webClient As New System.Net.WebClient

            AddHandler webClient.DownloadProgressChanged, AddressOf webClientWebAPI_DownloadProgressChanged
            AddHandler webClient.DownloadFileCompleted, AddressOf webClientWebAPI_DownloadFileCompleted
            webClient.DownloadFileAsync(New Uri(serverDir), "C:\www\pos\install\webapi.zip")

        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebAPI >> " & "Error >> " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' MB progress for the WebAPI download. Division by 1048576 gives megabytes.
    ''' </summary>
    Private Sub webClientWebAPI_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            Dim downl As Double = Double.Parse(e.BytesReceived.ToString()) / 1048576
            Dim tot As Double = Double.Parse(e.TotalBytesToReceive.ToString()) / 1048576

            Dim perc As Double = downl / tot * 100

            lblTimer.Text = FormatNumber(downl, 1, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(tot, 1, TriState.False, TriState.False, TriState.True) & " MB (" & String.Format("{0:00}", perc) & "%)"
            Application.DoEvents()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the client. On error or cancellation it logs and stops; otherwise it runs
    ''' downloadWebAPI_P2.
    ''' </summary>
    Private Sub webClientWebAPI_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        DirectCast(sender, System.Net.WebClient).Dispose()
        If e.Error IsNot Nothing OrElse e.Cancelled Then
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebAPI >> " & "Error >> " & If(e.Error IsNot Nothing, e.Error.Message, "Cancelado"))
            Exit Sub
        End If
        downloadWebAPI_P2()
    End Sub

#End Region

End Class
