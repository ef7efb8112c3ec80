Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TelerikMetroBlueTheme1 = New Telerik.WinControls.Themes.TelerikMetroBlueTheme()
        Me.TimerSync = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.btnSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnIniciarSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDetenerSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnSucursal = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnInstalacion = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnOpenSistema = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnSalir = New Telerik.WinControls.UI.RadMenuButtonItem()
        Me.btnDownloadDotNetFramework35 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadDotNetFramework48 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDownloadSQLServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadDB = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnEnableIIS = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadUrlRewrite = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnConfigurarIIS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnDownloadWinApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadWebApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadWebAPI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnOpenWebApp = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnOpenWebAPI = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAbrirDirectorio = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAbrirDirectorioPoS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnBackup = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnSucursal2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnExistenciasSAP = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAutoShutdown = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnAutoShutdown2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnSalir2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblTimer = New Telerik.WinControls.UI.RadLabel()
        Me.txtMsg = New Telerik.WinControls.UI.RadTextBox()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSync, Me.btnIniciarSync, Me.btnDetenerSync, Me.btnSucursal, Me.btnInstalacion, Me.btnOpenSistema, Me.btnLog, Me.btnSalir})
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'btnInstalacion
        '
        Me.btnInstalacion.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnDownloadDotNetFramework35, Me.btnDownloadDotNetFramework48, Me.ToolStripSeparator1, Me.btnDownloadSQLServer, Me.btnDownloadDB, Me.ToolStripSeparator2, Me.btnEnableIIS, Me.btnDownloadUrlRewrite, Me.btnConfigurarIIS, Me.ToolStripSeparator3, Me.btnDownloadWinApp, Me.btnDownloadWebApp, Me.btnDownloadWebAPI, Me.ToolStripSeparator4, Me.btnOpenWebApp, Me.btnOpenWebAPI, Me.ToolStripSeparator5, Me.btnAbrirDirectorio, Me.btnAbrirDirectorioPoS, Me.ToolStripSeparator6, Me.btnBackup, Me.ToolStripSeparator7, Me.btnSucursal2, Me.btnExistenciasSAP, Me.ToolStripSeparator8, Me.btnAutoShutdown, Me.btnAutoShutdown2, Me.ToolStripSeparator9, Me.btnSalir2})
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Text = "Sync"
        Me.btnIniciarSync.Name = "btnIniciarSync"
        Me.btnIniciarSync.Text = "Iniciar Sync"
        Me.btnDetenerSync.Name = "btnDetenerSync"
        Me.btnDetenerSync.Text = "Detener Sync"
        Me.btnSucursal.Name = "btnSucursal"
        Me.btnSucursal.Text = "Sucursal"
        Me.btnInstalacion.Name = "btnInstalacion"
        Me.btnInstalacion.Text = "Instalación"
        Me.btnOpenSistema.Name = "btnOpenSistema"
        Me.btnOpenSistema.Text = "Abrir Sistema"
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Text = "Log"
        Me.btnSalir.Name = "btnSalir"
        Me.btnSalir.Text = "Salir"
        Me.btnDownloadDotNetFramework35.Name = "btnDownloadDotNetFramework35"
        Me.btnDownloadDotNetFramework35.Text = "Instalar .NET Framework 3.5"
        Me.btnDownloadDotNetFramework48.Name = "btnDownloadDotNetFramework48"
        Me.btnDownloadDotNetFramework48.Text = "Instalar .NET Framework 4.8"
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.btnDownloadSQLServer.Name = "btnDownloadSQLServer"
        Me.btnDownloadSQLServer.Text = "Instalar SQL Server Express 2014"
        Me.btnDownloadDB.Name = "btnDownloadDB"
        Me.btnDownloadDB.Text = "Instalar Base de Datos"
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.btnEnableIIS.Name = "btnEnableIIS"
        Me.btnEnableIIS.Text = "Habilitar IIS"
        Me.btnDownloadUrlRewrite.Name = "btnDownloadUrlRewrite"
        Me.btnDownloadUrlRewrite.Text = "Instalar IIS Url-Rewrite"
        Me.btnConfigurarIIS.Name = "btnConfigurarIIS"
        Me.btnConfigurarIIS.Text = "Configurar IIS"
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.btnDownloadWinApp.Name = "btnDownloadWinApp"
        Me.btnDownloadWinApp.Text = "Actualizar WinApp"
        Me.btnDownloadWebApp.Name = "btnDownloadWebApp"
        Me.btnDownloadWebApp.Text = "Actualizar WebApp"
        Me.btnDownloadWebAPI.Name = "btnDownloadWebAPI"
        Me.btnDownloadWebAPI.Text = "Actualizar WebAPI"
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.btnOpenWebApp.Name = "btnOpenWebApp"
        Me.btnOpenWebApp.Text = "Abrir WebApp"
        Me.btnOpenWebAPI.Name = "btnOpenWebAPI"
        Me.btnOpenWebAPI.Text = "Abrir WebAPI"
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.btnAbrirDirectorio.Name = "btnAbrirDirectorio"
        Me.btnAbrirDirectorio.Text = "Abrir Directorio WinApp"
        Me.btnAbrirDirectorioPoS.Name = "btnAbrirDirectorioPoS"
        Me.btnAbrirDirectorioPoS.Text = "Abrir Directorio PoS"
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.btnBackup.Name = "btnBackup"
        Me.btnBackup.Text = "Respaldar Base de Datos"
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.btnSucursal2.Name = "btnSucursal2"
        Me.btnSucursal2.Text = "Seleccionar Sucursal"
        Me.btnExistenciasSAP.Name = "btnExistenciasSAP"
        Me.btnExistenciasSAP.Text = "Enviar Existencias a SAP"
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.btnAutoShutdown.Name = "btnAutoShutdown"
        Me.btnAutoShutdown.Text = "Activar Apagado Automático"
        Me.btnAutoShutdown2.Name = "btnAutoShutdown2"
        Me.btnAutoShutdown2.Text = "Desactivar Apagado Automático"
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.btnSalir2.Name = "btnSalir2"
        Me.btnSalir2.Text = "Salir"
        '
        'lblTimer
        '
        Me.lblTimer.AutoSize = False
        Me.lblTimer.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTimer.Name = "lblTimer"
        Me.lblTimer.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        Me.lblTimer.Size = New System.Drawing.Size(800, 26)
        Me.lblTimer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtMsg
        '
        Me.txtMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMsg.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9.0!)
        Me.txtMsg.Multiline = True
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.ReadOnly = True
        Me.txtMsg.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = My.Resources.logoWeb_48x48
        Me.NotifyIcon1.Text = "AlraTec PoS Sync"
        '
        'FrmInicial
        '
        Me.ClientSize = New System.Drawing.Size(800, 500)
        Me.Controls.Add(Me.txtMsg)
        Me.Controls.Add(Me.lblTimer)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = My.Resources.logoWeb_48x48
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "FrmInicial"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AlraTec PoS Sync " & ResourceKeys.VERSION_SISTEMA
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

        ' Handlers written without a Handles clause.
        AddHandler Me.btnLog.Click, AddressOf btnLog_Click
        AddHandler Me.btnSalir2.Click, AddressOf btnSalir2_Click
        AddHandler Me.btnSalir.Click, AddressOf btnSalir2_Click
        AddHandler Me.btnDownloadDotNetFramework35.Click, AddressOf btnDownloadDotNetFramework35_Click
        AddHandler Me.btnDownloadDotNetFramework48.Click, AddressOf btnDownloadDotNetFramework48_Click
        AddHandler Me.btnDownloadSQLServer.Click, AddressOf btnDownloadSQLServer_Click
        AddHandler Me.btnDownloadDB.Click, AddressOf btnDownloadDB_Click
        AddHandler Me.btnEnableIIS.Click, AddressOf btnEnableIIS_Click
        AddHandler Me.btnDownloadUrlRewrite.Click, AddressOf btnDownloadUrlRewrite_Click
        AddHandler Me.btnConfigurarIIS.Click, AddressOf btnConfigurarIIS_Click
        AddHandler Me.btnDownloadWinApp.Click, AddressOf btnDownloadWinApp_Click
        AddHandler Me.btnDownloadWebApp.Click, AddressOf btnDownloadWebApp_Click
        AddHandler Me.btnOpenWebApp.Click, AddressOf btnOpenWebApp_Click
        AddHandler Me.btnOpenSistema.Click, AddressOf btnOpenWebApp_Click
        AddHandler Me.btnOpenWebAPI.Click, AddressOf btnOpenWebAPI_Click
        AddHandler Me.btnAbrirDirectorio.Click, AddressOf btnAbrirDirectorio_Click
        AddHandler Me.btnAbrirDirectorioPoS.Click, AddressOf btnAbrirDirectorioPoS_Click
        AddHandler Me.btnBackup.Click, AddressOf btnBackup_Click
        AddHandler Me.NotifyIcon1.DoubleClick, AddressOf NotifyIcon1_DoubleClick
    End Sub

End Class
