Imports System.Configuration
Imports Flurl.Http
Imports Ionic.Zip
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WinApp.Models

Partial Public Class FrmInicial
    Inherits Telerik.WinControls.UI.RadForm

    ''' <summary>
    ''' The branch this machine serves (SucursalActiva); "000" when none is set.
    ''' </summary>
    Private Function GetSucursalActiva() As String
        Using db As New AlraTecPoSEntities
            Dim idSucursal As String = db.SucursalActiva.Select(Function(a) a.IdSucursal).FirstOrDefault
            Return If(String.IsNullOrEmpty(idSucursal), "000", idSucursal)
        End Using
    End Function

    ''' <summary>
    ''' A token of the Web API's sign-in route (usuarios/login) for the program's user, named with
    ''' its password in the config (usuarioSync, passwordSync). The last one is reused unless forzar.
    ''' </summary>
    Private Async Function GetToken(forzar As Boolean) As Task(Of String)
        If Not forzar AndAlso Not String.IsNullOrEmpty(_token) Then Return _token

        Dim usuario As New UsuarioModel With {.Usuario = ConfigurationManager.AppSettings("usuarioSync"),
                                              .Password = ConfigurationManager.AppSettings("passwordSync")}
        Dim result = Await (_webAPIUrl & "/usuarios/login").WithTimeout(1800).PostJsonAsync(usuario).ReceiveJson(Of UsuarioModel)()
        _token = result.Token
        Return _token
    End Function

    Private Async Sub downloadWebAPI_P2()
        Try
            LlenarTxtMsg("Actualizando WebAPI >> Descomprimiendo ZIP")
            Application.DoEvents()

            Using zip As ZipFile = ZipFile.Read("C:\www\pos\install\webapi.zip")

                Dim zipCount As Integer = zip.Count

                Dim temp As Integer = 1
                Dim tempPercent As Double
                For Each e As ZipEntry In zip

                    tempPercent = (temp / zipCount) * 100

                    lblTimer.Text = FormatNumber(temp, 0, TriState.False, TriState.False, TriState.True) & " de " & FormatNumber(zipCount, 0, TriState.False, TriState.False, TriState.True) & " Archivos (" & String.Format("{0:00}", tempPercent) & "%)"
                    Application.DoEvents()

                    e.Extract("C:\www\pos", ExtractExistingFileAction.OverwriteSilently)
                    temp += 1
                Next
            End Using

            Dim SucursalID As String = GetSucursalActiva()
            Dim _URL = _webAPIUrl & "/sync/getWebAPI/" & SucursalID
            Await (_URL & "/" & _token).WithTimeout(1800).GetJsonAsync(Of Boolean)()
            lblTimer.Text = ""

            LlenarTxtMsg("Actualizando WebAPI >> Ok")
            Application.DoEvents()

            SyncItemSaveUpdate("WebAPI")
        Catch ex As Exception
            lblTimer.Text = ""
            LlenarTxtMsg("Actualizando WebAPI >> Error >> " & ex.Message)
        End Try
    End Sub

    Dim _sincronizando As Boolean

    Private Sub FrmInicial_Load(sender As Object, e As EventArgs) Handles Me.Load
        _tipoWinSO = If(Environment.Is64BitOperatingSystem, "x64", "x86")
        CreateShortcutInStartup()
        LlenarSyncTime()
        ConfigurarTimer()
    End Sub

    Private Async Sub FrmInicial_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            IniciarSQLServer()
        Catch ex As Exception
            LlenarTxtMsg("SQL Server >> ERROR >> " & ex.Message)
        End Try
        Await Sincronizar()
    End Sub

    ''' <summary>
    ''' Each tick shows the time left until _syncTime (LlenarSyncTime); once it is reached, one
    ''' cycle runs and the next time is set.
    ''' </summary>
    Private Async Sub TimerSync_Tick(sender As Object, e As EventArgs) Handles TimerSync.Tick
        If _sincronizando Then Return
        If MexicoTime(Now) < _syncTime Then
            lblTimer.Text = "Sync >> " & (_syncTime - MexicoTime(Now)).ToString("hh\:mm\:ss")
            Return
        End If
        Await Sincronizar()
        LlenarSyncTime()
    End Sub

    ''' <summary>
    ''' One sync cycle: the central's sync items (sync/getAllSyncItems), each pull whose item is due
    ''' (SyncItemRequiereUpdate), the pushes, then the program updates. A failed sign-in or item
    ''' list stops the cycle; any other step logs its result or its error and the next one runs.
    ''' </summary>
    Private Async Function Sincronizar() As Task
        If _sincronizando Then Return
        _sincronizando = True
        LlenarTxtMsg("--------------------------------------")
        LlenarTxtMsg("Sync >> Inicio")
        Try
            _token = Await GetToken(False)
            _allSyncItems = Await (_webAPIUrl & "/sync/getAllSyncItems/" & _token).WithTimeout(1800).GetJsonAsync(Of List(Of SyncModel))()
        Catch ex As Exception
            LlenarTxtMsg("Sync >> ERROR >> " & MensajeError(ex))
            ' A token holds for the day it was made only: the next cycle signs in again.
            _token = Nothing
            _sincronizando = False
            Return
        End Try

        Await SyncPaso(GlobalConstants.SYNC_SUCURSALES, "Get >> Sucursales", AddressOf GetSucursales)
        Await SyncPaso(GlobalConstants.SYNC_CATALOGOS, "Get >> Catálogos", Async Function() CStr(Await Get_Catalogos()))
        Await SyncPaso(GlobalConstants.SYNC_USUARIOS, "Get >> Usuarios", AddressOf GetUsuarios)
        Await SyncPaso(GlobalConstants.SYNC_LISTAS_PRECIOS, "Get >> Listas de Precios", AddressOf GetListasPrecios)
        Await SyncPaso(GlobalConstants.SYNC_PROMOCIONES, "Get >> Promociones", AddressOf GetPromociones)
        Await SyncPaso(GlobalConstants.SYNC_PEDIDOS, "Get >> Pedidos", AddressOf GetPedidos)
        Await SyncPaso(GlobalConstants.SYNC_TRASPASOS_CV, "Get >> Traspasos Compra-Venta", AddressOf GetTraspasosCV)
        Await SyncPaso(GlobalConstants.SYNC_TRASPASOS_SUC, "Get >> Traspasos entre Sucursales", AddressOf GetTraspasosSucursales)
        Await SyncPaso(Nothing, "Send >> Existencias", AddressOf SendExistencias)
        Await SyncPaso(Nothing, "Send >> Clientes", AddressOf SendClientes)
        Await SyncPaso(Nothing, "Send >> Ventas", AddressOf SendVentas)
        Await SyncPaso(Nothing, "Send >> SAP", Async Function() CStr(Await SendSAP()))
        Await SyncPaso(GlobalConstants.SYNC_WINAPP, "Update >> WinApp", Async Function() CStr(Await GetWinApp()))
        Await SyncPaso(GlobalConstants.SYNC_WEBAPI, "Update >> WebAPI", Async Function() CStr(Await GetWebAPI()))
        Await SyncPaso(GlobalConstants.SYNC_WEBAPP, "Update >> WebApp", Async Function() CStr(Await GetWebApp()))

        LlenarTxtMsg("Sync >> Ok")
        lblTimer.Text = ""
        _sincronizando = False
        If _autoShutdown Then ApagarEquipo()
    End Function

    ''' <summary>
    ''' Runs one step of the cycle when its sync item is due (always when idSync is Nothing) and
    ''' logs what it returns, or its error.
    ''' </summary>
    Private Async Function SyncPaso(idSync As String, nombre As String, paso As Func(Of Task(Of String))) As Task
        Try
            If idSync IsNot Nothing AndAlso Not SyncItemRequiereUpdate(idSync) Then Return
            LlenarTxtMsg(nombre & " >> Ok >> " & Await paso())
        Catch ex As Exception
            LlenarTxtMsg(nombre & " >> ERROR >> " & MensajeError(ex))
        End Try
    End Function

    ''' <summary>
    ''' An error's message for the log box, with the token (the last segment of each URL, where
    ''' Flurl writes it encoded) masked.
    ''' </summary>
    Private Function MensajeError(ex As Exception) As String
        Return If(String.IsNullOrEmpty(_token), ex.Message, ex.Message.Replace(_token, "********").Replace(Flurl.Url.EncodeIllegalCharacters(_token), "********"))
    End Function

    ''' <summary>
    ''' Stand-in for the Windows shutdown (a host action this machine does not take): logs it.
    ''' </summary>
    Private Sub ApagarEquipo()
        LlenarTxtMsg("Apagado Automático >> Apagando equipo")
    End Sub

    Private Async Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        Await Sincronizar()
    End Sub

    Private Sub btnIniciarSync_Click(sender As Object, e As EventArgs) Handles btnIniciarSync.Click
        LlenarSyncTime()
        ConfigurarTimer()
        LlenarTxtMsg("Sync >> Iniciado >> Próximo: " & _syncTime.ToString("HH:mm:ss"))
    End Sub

    Private Sub btnDetenerSync_Click(sender As Object, e As EventArgs) Handles btnDetenerSync.Click
        TimerSync.Stop()
        lblTimer.Text = ""
        LlenarTxtMsg("Sync >> Detenido")
    End Sub

    Private Sub btnSucursal_Click(sender As Object, e As EventArgs) Handles btnSucursal.Click
        Try
            Dim idSucursal As String = GetSucursalActiva()
            Using db As New AlraTecPoSEntities
                LlenarTxtMsg("Sucursal >> " & idSucursal & " - " & db.Sucursal.Where(Function(s) s.IdSucursal = idSucursal).Select(Function(s) s.Nombre).FirstOrDefault)
            End Using
        Catch ex As Exception
            LlenarTxtMsg("Sucursal >> ERROR >> " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the central's branches (sync/getAllSucursales/{token}) and makes the one typed in
    ''' the machine's active branch (SucursalActiva).
    ''' </summary>
    Private Async Sub btnSucursal2_Click(sender As Object, e As EventArgs) Handles btnSucursal2.Click
        Try
            _token = Await GetToken(False)
            Dim sucursales = Await (_webAPIUrl & "/sync/getAllSucursales/" & _token).WithTimeout(1800).GetJsonAsync(Of List(Of SucursalSyncModel))()
            Dim idSucursal As String = InputBox(String.Join(vbCrLf, sucursales.Select(Function(s) s.IdSucursal & " - " & s.Nombre)), "Seleccionar Sucursal", GetSucursalActiva())
            If Not sucursales.Any(Function(s) s.IdSucursal = idSucursal) Then Return
            Using db As New AlraTecPoSEntities
                Dim activa As SucursalActiva = db.SucursalActiva.FirstOrDefault
                If activa Is Nothing Then activa = db.SucursalActiva.Add(New SucursalActiva With {.Id = "actual"})
                activa.IdSucursal = idSucursal
                db.SaveChanges()
            End Using
            LlenarTxtMsg("Sucursal >> Seleccionada >> " & idSucursal)
        Catch ex As Exception
            LlenarTxtMsg("Sucursal >> ERROR >> " & MensajeError(ex))
        End Try
    End Sub

    Private Async Sub btnExistenciasSAP_Click(sender As Object, e As EventArgs) Handles btnExistenciasSAP.Click
        Try
            _token = Await GetToken(False)
            LlenarTxtMsg("Send >> SAP >> Ok >> " & Await SendSAP())
        Catch ex As Exception
            LlenarTxtMsg("Send >> SAP >> ERROR >> " & MensajeError(ex))
        End Try
    End Sub

    Private Async Sub btnDownloadWebAPI_Click(sender As Object, e As EventArgs) Handles btnDownloadWebAPI.Click
        _token = Await GetToken(True)
        LlenarTxtMsg("Autenticación >> Token: " & If(String.IsNullOrEmpty(_token), _token, "********"))

        downloadWebAPI_P1()
    End Sub

    ''' <summary>
    ''' Activar (btnAutoShutdown) / Desactivar (btnAutoShutdown2): with it on, the machine shuts
    ''' down once a sync cycle has ended.
    ''' </summary>
    Private Sub btnAutoShutdown_Click(sender As Object, e As EventArgs) Handles btnAutoShutdown.Click, btnAutoShutdown2.Click
        _autoShutdown = sender Is btnAutoShutdown
        LlenarTxtMsg("Apagado Automático >> " & If(_autoShutdown, "Activado", "Desactivado"))
    End Sub

End Class
