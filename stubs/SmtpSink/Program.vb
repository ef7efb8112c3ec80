' Stand-in for the mail server the Web API sends through (EmailController.sendEmail:
' smtp.tienda.example, port 587, EnableSsl = STARTTLS, a login). A plain SMTP sink: it answers
' EHLO/HELO, STARTTLS (with the certificate given), AUTH LOGIN and AUTH PLAIN (any user and
' password), MAIL, RCPT, DATA, RSET, NOOP and QUIT, and stores each message it receives, as sent
' (headers, body and MIME attachments), in a file <time>-<n>.eml of the mail folder. It relays nothing.
' Usage: mono SmtpSink.exe [port, default 587] [certificate .pfx without password, default smtp.pfx
' beside the exe] [mail folder, default mail beside the exe]
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module Program

    ' Latin-1 maps every byte to one char and back, so a message is stored byte for byte.
    ReadOnly Bytes As Encoding = Encoding.GetEncoding("ISO-8859-1")
    Const Nombre As String = "smtp.tienda.example"
    Dim certificado As X509Certificate2
    Dim carpeta As String
    Dim contador As Integer

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 587)
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        certificado = New X509Certificate2(If(args.Length > 1, args(1), Path.Combine(baseDir, "smtp.pfx")), "")
        carpeta = If(args.Length > 2, args(2), Path.Combine(baseDir, "mail"))
        Directory.CreateDirectory(carpeta)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SMTP sink listening on 127.0.0.1:{port}, storing in {carpeta}")
        Do
            Dim cliente = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Sub Atender(cliente As TcpClient)
        Using cliente
            Try
                Dim stream As Stream = cliente.GetStream()
                Dim tls = False
                Dim reader As New StreamReader(stream, Bytes)
                Dim writer As New StreamWriter(stream, Bytes) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim de As String = Nothing
                Dim para As New List(Of String)
                writer.WriteLine($"220 {Nombre} ESMTP sink")
                Do
                    Dim linea = reader.ReadLine()
                    If linea Is Nothing Then Exit Do
                    Dim comando = linea.Split(" "c)(0).ToUpperInvariant()
                    Select Case comando
                        Case "EHLO"
                            writer.WriteLine($"250-{Nombre}")
                            writer.WriteLine("250-8BITMIME")
                            writer.WriteLine(If(tls, "250 AUTH LOGIN PLAIN", "250 STARTTLS"))
                        Case "HELO"
                            writer.WriteLine($"250 {Nombre}")
                        Case "STARTTLS"
                            If tls Then writer.WriteLine("503 TLS already active") : Continue Do
                            writer.WriteLine("220 Ready to start TLS")
                            Dim ssl As New SslStream(stream, False)
                            ssl.AuthenticateAsServer(certificado, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                            stream = ssl
                            tls = True
                            reader = New StreamReader(stream, Bytes)
                            writer = New StreamWriter(stream, Bytes) With {.NewLine = vbCrLf, .AutoFlush = True}
                            de = Nothing : para.Clear()
                        Case "AUTH"
                            ' AUTH PLAIN may carry its answer on the same line; AUTH LOGIN asks for user and password.
                            Dim partes = linea.Split(" "c)
                            Dim mecanismo = If(partes.Length > 1, partes(1).ToUpperInvariant(), "")
                            If mecanismo = "LOGIN" Then
                                writer.WriteLine("334 VXNlcm5hbWU6")
                                reader.ReadLine()
                                writer.WriteLine("334 UGFzc3dvcmQ6")
                                reader.ReadLine()
                                writer.WriteLine("235 Authentication successful")
                            ElseIf mecanismo = "PLAIN" Then
                                If partes.Length < 3 Then writer.WriteLine("334 ") : reader.ReadLine()
                                writer.WriteLine("235 Authentication successful")
                            Else
                                writer.WriteLine("504 Unrecognized authentication type")
                            End If
                        Case "MAIL"
                            de = Direccion(linea)
                            para.Clear()
                            writer.WriteLine("250 OK")
                        Case "RCPT"
                            If de Is Nothing Then writer.WriteLine("503 MAIL first") : Continue Do
                            para.Add(Direccion(linea))
                            writer.WriteLine("250 OK")
                        Case "DATA"
                            If para.Count = 0 Then writer.WriteLine("503 RCPT first") : Continue Do
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim mensaje As New StringBuilder
                            Do
                                Dim l = reader.ReadLine()
                                If l Is Nothing Then Return
                                If l = "." Then Exit Do
                                ' Undo the sender's dot-stuffing.
                                If l.StartsWith(".") Then l = l.Substring(1)
                                mensaje.Append(l).Append(vbCrLf)
                            Loop
                            Guardar(mensaje.ToString())
                            de = Nothing : para.Clear()
                            writer.WriteLine("250 OK: message stored")
                        Case "RSET"
                            de = Nothing : para.Clear()
                            writer.WriteLine("250 OK")
                        Case "NOOP"
                            writer.WriteLine("250 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As Exception
                Console.WriteLine("Session ended: " & ex.Message)
            End Try
        End Using
    End Sub

    ' "MAIL FROM:<a@b>" / "RCPT TO:<a@b>" -> "a@b"
    Function Direccion(linea As String) As String
        Dim i = linea.IndexOf("<"c), j = linea.IndexOf(">"c)
        Return If(i >= 0 AndAlso j > i, linea.Substring(i + 1, j - i - 1), linea.Substring(linea.IndexOf(":"c) + 1).Trim())
    End Function

    ' Written under a temporary name and then renamed, so a reader of the folder never sees half a message.
    Sub Guardar(mensaje As String)
        Dim nombreArchivo = $"{Date.Now:yyyyMMddHHmmssfff}-{Interlocked.Increment(contador)}.eml"
        Dim tmp = Path.Combine(carpeta, nombreArchivo & ".tmp")
        File.WriteAllText(tmp, mensaje, Bytes)
        File.Move(tmp, Path.Combine(carpeta, nombreArchivo))
        Console.WriteLine("Stored " & nombreArchivo)
    End Sub

End Module
