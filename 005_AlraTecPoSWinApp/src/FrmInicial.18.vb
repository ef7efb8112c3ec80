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

End Class
