' Stand-in for System.ServiceProcess.ServiceController (Windows' service manager), for the WinApp's
' SQL Server check (FrmInicial.IniciarSQLServer). The one service here is "SQL Server
' (SQLEXPRESS2014)": the MariaDB server (SQL Server's place). Its status is Running while that
' server answers on 127.0.0.1:3306 and Stopped otherwise; Start runs scripts/db-start.sh, found
' from the WinApp's bin folder (AlraTecPoSWinApp/src/bin).
Imports System.IO
Imports System.Net.Sockets

Public Enum ServiceControllerStatus
    Stopped = 1
    Running = 4
End Enum

Public Class ServiceController

    Private Const SqlServerService As String = "SQL Server (SQLEXPRESS2014)"

    Public Sub New()
    End Sub

    Public Sub New(name As String)
        If name <> SqlServerService Then Throw New InvalidOperationException($"Cannot open {name} service on computer '.'.")
        ServiceName = name
        Refresh()
    End Sub

    Public Property ServiceName As String

    Public ReadOnly Property Status As ServiceControllerStatus

    Public Sub Refresh()
        Try
            Using client As New TcpClient("127.0.0.1", 3306)
            End Using
            _Status = ServiceControllerStatus.Running
        Catch ex As SocketException
            _Status = ServiceControllerStatus.Stopped
        End Try
    End Sub

    Public Sub Start()
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "scripts", "db-start.sh"))
        Process.Start(New ProcessStartInfo("/bin/bash", """" & script & """") With {.UseShellExecute = False})
    End Sub

End Class
