Imports System.Reflection
Imports AlraTec.PoS.WinApp
Imports Xunit

''' <summary>
''' The WinApp's main window, built by its own InitializeComponent. WinForms on Mono needs an
''' X display: run the tests under xvfb-run (or with DISPLAY set).
''' </summary>
Public Class WinAppTests

    <Fact>
    Public Sub LogBoxGetsEachMessageAsATimedLine()
        Using form As New FrmInicial
            Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
            GetType(FrmInicial).GetMethod("LlenarTxtMsg", flags).Invoke(form, {"Sync >> Ok"})

            Dim txtMsg As Object = GetType(FrmInicial).GetProperty("txtMsg", flags).GetValue(form)
            Assert.Matches("^\d{2}/\p{Lu}\p{Ll}+/\d{4} \d{2}:\d{2} => Sync >> Ok\r\n$", CStr(txtMsg.Text))
        End Using
    End Sub

End Class
