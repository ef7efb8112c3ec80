' Splash form that shows a version label, fills a progress bar on a timer, then hides itself and
' shows FrmInicial.
Imports System.Data.SqlClient
Imports System.ServiceProcess

Partial Public Class frmSplash

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmSplash_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.lblVersion.Text = "v1.0.51." + GlobalFunctions.VersionAssembly()
        Me.RadProgressBar1.Value1 = 0
        Me.RadProgressBar1.Maximum = 100
        Me.Timer1.Interval = 20
        Timer1.Enabled = True

    End Sub


    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Adding 2 every 20 ms reaches 100 after 50 ticks, roughly one second.
        RadProgressBar1.Value1 += 2

        If RadProgressBar1.Value1 >= 100 Then
            Timer1.Enabled = False
            Me.Hide()
            FrmInicial.Show()
        End If
    End Sub
End Class
