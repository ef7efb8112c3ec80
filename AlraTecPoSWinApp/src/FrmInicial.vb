' Hosts the main form of a Windows tray utility that keeps a local point-of-sale installation
' running: it starts the SQL Server service, works out when the first sync should run, runs a
' timer, and offers menu actions that open folders, back up the database and open the local web
' pages. The form is meant to stay alive. Closing only hides it to the notification area, and a
' Windows end-session message raises a flag so a later close attempt can warn the user when
' auto-shutdown is enabled. Status text goes through LlenarTxtMsg, and Application.DoEvents is
' called after each message so it is painted during blocking work on the UI thread.
Imports System.Configuration
Imports System.ServiceProcess
Imports System.IO
Imports Microsoft.Web.Administration
Imports Application = System.Windows.Forms.Application
Imports AlraTec.PoS.ClassLibrary
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports SKIA.FuncionesComunes.v14

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

#Region "Vars"
    ''' <summary>
    ''' Time of the next scheduled sync, set by LlenarSyncTime with seconds precision and no
    ''' milliseconds.
    ''' </summary>
    Dim _syncTime As DateTime
    ''' <summary>
    ''' Both URLs are read from appSettings when the form is constructed, so changes to the config
    ''' file need a restart; a missing key leaves the field Nothing.
    ''' </summary>
    Dim _serverUrl As String = ConfigurationManager.AppSettings("serverURL")
    Dim _webAPIUrl As String = ConfigurationManager.AppSettings("webAPIURL")
    Dim _tipoWinSO As String = ""
    Dim _token As String
    Dim _webAPIVersion As String
    ''' <summary>
    ''' When True, WndProc records end-of-session requests and the Closing handler shows the
    ''' do-not-power-off warning; when False, both ignore shutdown.
    ''' </summary>
    Dim _autoShutdown As Boolean = False
    Dim _autoShutdownTime As DateTime
#End Region

#Region "Collections"
    ''' <summary>
    ''' Holds sync items for the whole life of the form, since the form is never really closed.
    ''' </summary>
    Dim _allSyncItems As New List(Of Models.SyncModel)()
#End Region

#Region "Controles"
    ''' <summary>
    ''' Designer container for components such as the timer, tooltip and tray icon that need
    ''' disposing with the form.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TelerikMetroBlueTheme1 As Telerik.WinControls.Themes.TelerikMetroBlueTheme
    Friend WithEvents TimerSync As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents btnSalir As Telerik.WinControls.UI.RadMenuButtonItem
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents btnSalir2 As ToolStripMenuItem
    Friend WithEvents lblTimer As Telerik.WinControls.UI.RadLabel
    Friend WithEvents txtMsg As Telerik.WinControls.UI.RadTextBox
    Friend WithEvents btnLog As ToolStripMenuItem
    Friend WithEvents btnSync As ToolStripMenuItem
    Friend WithEvents btnInstalacion As ToolStripMenuItem
    Friend WithEvents btnConfigurarIIS As ToolStripMenuItem
    Friend WithEvents btnDownloadWebApp As ToolStripMenuItem
    Friend WithEvents btnDownloadWebAPI As ToolStripMenuItem
    Friend WithEvents btnIniciarSync As ToolStripMenuItem
    Friend WithEvents btnDetenerSync As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents btnDownloadDotNetFramework48 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As ToolStripSeparator
    Friend WithEvents btnDownloadDB As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As ToolStripSeparator
    Friend WithEvents btnDownloadSQLServer As ToolStripMenuItem
    Friend WithEvents btnEnableIIS As ToolStripMenuItem
    Friend WithEvents btnDownloadUrlRewrite As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnSucursal As ToolStripMenuItem
    Friend WithEvents btnSucursal2 As ToolStripMenuItem
    Friend WithEvents btnDownloadDotNetFramework35 As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As ToolStripSeparator
    Friend WithEvents btnAbrirDirectorio As ToolStripMenuItem
    Friend WithEvents btnAbrirDirectorioPoS As ToolStripMenuItem
    Friend WithEvents btnDownloadWinApp As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As ToolStripSeparator
    Friend WithEvents btnBackup As ToolStripMenuItem
    Friend WithEvents btnOpenSistema As ToolStripMenuItem
    Friend WithEvents btnOpenWebApp As ToolStripMenuItem
    Friend WithEvents btnOpenWebAPI As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
    Friend WithEvents btnExistenciasSAP As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As ToolStripSeparator
    Friend WithEvents btnAutoShutdown As ToolStripMenuItem
    Friend WithEvents btnAutoShutdown2 As ToolStripMenuItem
#End Region

#Region "Memoria"
    ''' <summary>
    ''' P/Invoke declaration of the kernel32 call that sets the process's minimum and maximum
    ''' working set sizes.
    ''' </summary>
    Private Declare Ansi Function SetProcessWorkingSetSize Lib "kernel32.dll" (hProcess As IntPtr, dwMinimumWorkingSetSize As Integer, dwMaximumWorkingSetSize As Integer) As Integer
#End Region

    ''' <summary>
    ''' InitializeComponent must run first because every WithEvents control field above stays
    ''' Nothing until it does.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Cierre de Equipo"
    ''' <summary>
    ''' Windows message sent to each top-level window when the user logs off or the system shuts
    ''' down.
    ''' </summary>
    Const WM_QUERYENDSESSION As Integer = &H11
    Private _isShuttingDown As Boolean = False

    ''' <summary>
    ''' Every path ends with e.Cancel = True, so this handler never lets the form close; it shows
    ''' the tray icon, hides the taskbar button and minimizes instead. The warning appears only when
    ''' auto-shutdown is on and WndProc has already seen WM_QUERYENDSESSION.
    ''' </summary>
    Private Sub FrmInicial_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If _autoShutdown And _isShuttingDown Then
            MessageBox.Show(Me, "Por favor, no apague el equipo. Se requiere terminar tareas de sincronización. El equipo se apagará automáticamente.", "Pastelería AlraTec PoS. Por favor, no apague el equipo. Se requiere terminar tareas de sincronización.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            e.Cancel = True
        End If

        ' Realizamos la acción al cerrar la aplicación 
        NotifyIcon1.Visible = True
        ' The icon is assigned here as well as made visible, so the tray entry shows the logo even
        ' if the designer left the icon unset.
        NotifyIcon1.Icon = My.Resources.logoWeb_48x48
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Minimized

        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Only watches messages; it always passes m on to the base class, so normal window handling
    ''' and the session-end reply are unchanged.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        If _autoShutdown Then
            If (m.Msg = WM_QUERYENDSESSION) Then
                _isShuttingDown = True
            End If
        End If

        MyBase.WndProc(m)
    End Sub
#End Region

#Region "Inicio Automático"
    ''' <summary>
    ''' Writes a .lnk named after the product into the current user's Startup folder that points at
    ''' this executable and its folder, so Windows launches the app at login.
    ''' </summary>
    Private Sub CreateShortcutInStartup()
        Dim wsh As IWshRuntimeLibrary.WshShell = New IWshRuntimeLibrary.WshShell
        Dim startUpsPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Startup)
        Dim shortcut As IWshRuntimeLibrary.IWshShortcut = wsh.CreateShortcut(System.IO.Path.Combine(startUpsPath, Application.ProductName) & ".lnk")

        shortcut.TargetPath = Application.ExecutablePath
        shortcut.WorkingDirectory = Application.StartupPath
        shortcut.Description = "AlraTec PoS Sync"
        shortcut.Save()
    End Sub
#End Region

#Region "SQL Server"
    ''' <summary>
    ''' Two instance names are tried in order: if creating or reading the first service throws, the
    ''' second one is used. A stopped service is started and polled; any other state is reported as
    ''' Running without further checks.
    ''' </summary>
    Private Sub IniciarSQLServer()
        lblTimer.Text = "Revisando Proceso de SQL Server...."
        Application.DoEvents()
        Dim sc As New ServiceController
        Try
            sc = New ServiceController("SQL Server (SQLEXPRESS2014)")
            LlenarTxtMsg("SQL Server >> " & sc.ServiceName)
            Application.DoEvents()
        Catch ex As Exception
            sc = New ServiceController("SQL Server (SQLSERVER2014)")
            LlenarTxtMsg("SQL Server >> " & sc.ServiceName)
            Application.DoEvents()
        End Try

        If sc.Status.Equals(ServiceControllerStatus.Stopped) Then
            LlenarTxtMsg("SQL Server >> Stopped")
            Application.DoEvents()
            LlenarTxtMsg("SQL Server >> Starting...")
            Application.DoEvents()
            Try
                ' Start only asks the service control manager to begin; Refresh is needed because
                ' ServiceController caches Status until it is refreshed.
                sc.Start() 'inicializamos el servicio
                sc.Refresh()

                ' This loop polls once a second with no time limit, and it ends when the
                ' service reports Running or Stopped. DoEvents lets the messages show while it waits.
                While Not sc.Status = ServiceControllerStatus.Running AndAlso Not sc.Status = ServiceControllerStatus.Stopped
                    LlenarTxtMsg("SQL Server >> Wait...")
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(1000)
                    sc.Refresh()
                End While

                If sc.Status.Equals(ServiceControllerStatus.Running) Then
                    LlenarTxtMsg("SQL Server >> Running")
                    Application.DoEvents()
                Else
                    LlenarTxtMsg("SQL Server >> No se pudo iniciar servicio.")
                    Application.DoEvents()
                End If
            Catch ex As Exception
                LlenarTxtMsg("SQL Server >> No se pudo iniciar servicio. >> " & ex.Message)
                Application.DoEvents()
            End Try

        Else
            LlenarTxtMsg("SQL Server >> Running")
            Application.DoEvents()
        End If
    End Sub
#End Region

#Region "SyncTime"
    ''' <summary>
    ''' Sets _syncTime to the Mexico-time clock plus a delay in minutes. The delay comes from the
    ''' Configuracion row "SyncTime" (Valor) when it exists, or 10 minutes when the row is missing.
    ''' Any exception in the lookup or date math, including SingleOrDefault finding more than one
    ''' row, also falls back to 10 minutes.
    ''' </summary>
    Private Sub LlenarSyncTime()
        Using db = New AlraTecPoSEntities()

        Try
            Dim syncConf As Configuracion = db.Configuracion.Where(Function(p) p.IdConfiguracion = "SyncTime").SingleOrDefault

            If syncConf Is Nothing Then
                MessageBox.Show("No existe configuración de SyncTime" & vbNewLine & "Se realizará sync inicial", "Error", MessageBoxButtons.OK, MessageBoxIcon.Information)
                'syncronizar después de 10 minutos al iniciar la aplicación
                LlenarTxtMsg("ERROR >> No existe configuración de SyncTime.")
                Dim fechaSync = MexicoTime(Now()).AddMinutes(10)
                ' Rebuilding the DateTime from its parts drops the milliseconds, for example
                ' 10:15:42.873 becomes 10:15:42.
                _syncTime = New DateTime(fechaSync.Year,
                                         fechaSync.Month,
                                         fechaSync.Day,
                                         fechaSync.Hour,
                                         fechaSync.Minute,
                                         fechaSync.Second)

                'si la fecha de la próxima ejecución es menor a la fecha actual, se agrega 1 minuto más
                If _syncTime < Now() Then
                    _syncTime = _syncTime.AddMinutes(1)
                End If
            Else
                'syncronizar después de lo indicado en la configuración al iniciar la aplicación
                Dim fechaSync = MexicoTime(Now()).AddMinutes(syncConf.Valor)
                _syncTime = New DateTime(fechaSync.Year,
                                         fechaSync.Month,
                                         fechaSync.Day,
                                         fechaSync.Hour,
                                         fechaSync.Minute,
                                         fechaSync.Second)

                'si la fecha de la próxima ejecución es menor a la fecha actual, se agrega 1 minuto más
                If _syncTime < Now() Then
                    _syncTime = _syncTime.AddMinutes(1)
                End If
            End If

        Catch ex As Exception
            'syncronizar después de 10 minutos al iniciar la aplicación
            Dim fechaSync = MexicoTime(Now()).AddMinutes(10)
            _syncTime = New DateTime(fechaSync.Year,
                                     fechaSync.Month,
                                     fechaSync.Day,
                                     fechaSync.Hour,
                                     fechaSync.Minute,
                                     fechaSync.Second)

            'si la fecha de la próxima ejecución es menor a la fecha actual, se agrega 1 minuto más
            If _syncTime < Now() Then
                _syncTime = _syncTime.AddMinutes(1)
            End If
        End Try
        End Using
    End Sub
#End Region

#Region "Timer"
    Private Sub ConfigurarTimer()
        ' A Windows Forms timer raises Tick on the UI thread; 900 ms means about one tick per 0.9
        ' seconds.
        TimerSync.Interval = 900
        TimerSync.Start()
    End Sub
#End Region

#Region "Menú"
    ''' <summary>
    ''' The folder is created first so that Process.Start opens it in Explorer instead of failing on
    ''' a missing path.
    ''' </summary>
    Private Sub btnAbrirDirectorio_Click(sender As Object, e As EventArgs)
        Dim _path As String = AplicacionWindows.ApplicationPath()
        If Not System.IO.Directory.Exists(_path) Then
            System.IO.Directory.CreateDirectory(_path)
        End If
        Process.Start(_path)
    End Sub

    Private Sub btnAbrirDirectorioPoS_Click(sender As Object, e As EventArgs)
        System.Diagnostics.Process.Start("c:\www\pos\")
    End Sub

    ''' <summary>
    ''' Builds a backup script from a template file: the name pos.bak is replaced by a timestamped
    ''' name with minute resolution, so two backups in the same minute get the same file name. The
    ''' result is run as one command, and Explorer then opens the backup folder.
    ''' </summary>
    Private Sub btnBackup_Click(sender As Object, e As EventArgs)
        LlenarTxtMsg("Realizando Respaldo...")
        Application.DoEvents()
        Dim contents As String = File.ReadAllText("c:\www\pos\db\scripts\backup.sql")
        Dim fileName As String = "pos." & Now.ToString("yyyyMMdd.HHmm") & ".bak"
        contents = contents.Replace("pos.bak", fileName)
        ' GO is a batch separator understood by client tools, not T-SQL, so it is stripped before
        ' the text is sent as a single batch.
        contents = contents.Replace("GO", "")
        LlenarTxtMsg("Respaldo: C:\www\pos\db\" & fileName)
        Application.DoEvents()
        Using db As New AlraTecPoSEntities
        ' DoNotEnsureTransaction keeps Entity Framework from wrapping the command in a
        ' transaction, which SQL Server's BACKUP statement does not allow.
        db.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, contents)
        End Using
        LlenarTxtMsg("Respaldo Ok...")
        Application.DoEvents()
        System.Diagnostics.Process.Start("C:\www\pos\db\")
    End Sub

    Private Sub btnOpenWebApp_Click(sender As Object, e As EventArgs)
        ' Process.Start with a URL lets the shell open it in the default browser; the same applies
        ' to the WebAPI action below.
        Dim url As String = "http://localhost/pos"
        LlenarTxtMsg("Abriendo WebApp >> " & url)
        Application.DoEvents()
        System.Diagnostics.Process.Start(url)
    End Sub

    Private Sub btnOpenWebAPI_Click(sender As Object, e As EventArgs)
        Dim url As String = "http://localhost/pos/webapi"
        LlenarTxtMsg("Abriendo WebAPI >> " & url)
        Application.DoEvents()
        System.Diagnostics.Process.Start(url)
    End Sub
#End Region

End Class
