''' <summary>
''' Declares two shared upload routines that take a server, user, password, remote path and file
''' name, so callers invoke them on the class without an instance.
''' </summary>
Public Class FTP
    ''' <summary>
    ''' This takes the same five inputs, in the same order, as SendFTPNative, plus transporte and
    ''' idItem.
    ''' </summary>
    Public Shared Sub SendFTPByWinSCP(
                                  ByVal ftpServer As String,
                                  ByVal ftpUser As String,
                                  ByVal ftpPwd As String,
                                  ByVal path As String,
                                  ByVal fileName As String,
                                  ByVal transporte As String,
                                  ByVal idItem As Integer
                                  )

    End Sub

    Public Shared Sub SendFTPNative(
                                  ByVal ftpServer As String,
                                  ByVal ftpUser As String,
                                  ByVal ftpPwd As String,
                                  ByVal path As String,
                                  ByVal fileName As String
                                  )

    End Sub
End Class
