Imports System.ComponentModel.DataAnnotations
Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports AlraTec.PoS.WebAPI.Models
Imports AlraTec.PoS.ClassLibrary

Namespace Controllers
    ''' <summary>
    ''' Builds an HTML email, sends it over SMTP, and writes a database log row for each send
    ''' attempt. The test action assembles a fixed message with two attachments and hands it to
    ''' sendEmail. sendEmail converts the model into a MailMessage, resolves attachment paths
    ''' against the application root, sends the message, and logs both success and failure. It
    ''' reports the outcome as a string: "True" on success, otherwise an error message with its
    ''' stack trace, which test turns into a Boolean response.
    ''' </summary>
    Public Class EmailController
        Inherits ApiController

        ''' <summary>
        ''' One entity context per controller instance; both the success and the error branch of
        ''' sendEmail add their Log row here and save through it.
        ''' </summary>
        Private ReadOnly _dbEntities As AlraTecPoSEntities = New AlraTecPoSEntities()

        <HttpGet>
        <Route("email/test/{token}")>
        Public Function test(<FromUri> ByVal token As String) As HttpResponseMessage
            Dim email As EmailModel = New EmailModel()
            email.Sender = New EmailAddressModel("facturas@tienda.example", "Factura", "<SMTP_PASSWORD>")
            With email
                .AllRecipients.Add(New EmailAddressModel("cliente@correo.example", "Cliente Prueba"))
                .Subject = "Prueba"
                .Body = "<br><hr><center>Prueba</center>"
                .AllAtachments.Add("~/cfdi/cfdi.ART-F210008.20210302.203543.xml")
                .AllAtachments.Add("~/cfdi/cfdi.ART-F210008.20210302.203543.pdf")
            End With
            ' sendEmail returns the text "True" only on success, because Boolean True converts to
            ' "True", the same as CStr(True); any error text compares unequal, so sent becomes
            ' False.
            Dim sent As Boolean = (sendEmail(email) = CStr(True))

            Return Request.CreateResponse(Of Boolean)(HttpStatusCode.OK, sent)
        End Function

        Function sendEmail(ByVal email As EmailModel) As String
            'Creamos un nuevo objeto de e-mail
            Dim correo As New System.Net.Mail.MailMessage()

            With correo
                ' From and Sender are both set to the same address and display name taken from the
                ' model's sender.
                .From = New System.Net.Mail.MailAddress(email.Sender.Address, email.Sender.DisplayName)
                .Sender = New System.Net.Mail.MailAddress(email.Sender.Address, email.Sender.DisplayName)

                For Each destinatario As EmailAddressModel In email.AllRecipients
                    .To.Add(New System.Net.Mail.MailAddress(destinatario.Address, destinatario.DisplayName))
                Next

                .Subject = email.Subject
                .Body = email.Body

                'Si queremos enviarlo en formato HTML

                .IsBodyHtml = True

                ' Attachments are resolved and opened before the Try block, so an exception from a
                ' path or file here propagates to the caller instead of being logged.
                For Each file As String In email.AllAtachments
                    ' MapPath turns "~/" virtual paths into physical paths under the application
                    ' root and needs a live HttpContext, so this only works inside a request.
                    Dim path As String = System.Web.HttpContext.Current.Server.MapPath(file)

                    correo.Attachments.Add(New System.Net.Mail.Attachment(path))
                Next
            End With

            Try

                'Creamos un objeto de cliente de correo
                'y especificamos cuál es el servidor SMTP
                'que vamos a utilizar para el envio

                Dim smtp As New System.Net.Mail.SmtpClient()
                smtp.Host = "smtp.tienda.example"
                smtp.Port = 587
                smtp.UseDefaultCredentials = False
                smtp.EnableSsl = True
                smtp.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
                ' Authenticates with the sender's own address and password, so the model's Sender
                ' must carry a password.
                smtp.Credentials = New System.Net.NetworkCredential(email.Sender.Address, email.Sender.Password)
                ' Timeout is in milliseconds: 10000 allows 10 seconds for the send.
                smtp.Timeout = 10000

                'Enviamos el mensaje      
                smtp.Send(correo)

                Dim registro As New Log
                registro.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                registro.Fecha = MexicoTime(Now)
                registro.Usuario = "soporte"
                registro.TipoItem1 = "Email"
                registro.Item1 = email.Sender.Address
                registro.TipoItem2 = "Email"
                For Each destinatario As EmailAddressModel In email.AllRecipients
                    ' Each address is appended with a trailing separator, so recipients a and b
                    ' give "a, b, ".
                    registro.Item2 += destinatario.Address & ", "
                Next
                registro.TipoItem3 = "Email"
                registro.Item3 = email.Subject
                registro.Detalle = "ENVIO DE EMAIL"
                _dbEntities.Log.Add(registro)
                _dbEntities.SaveChanges()

                ' In this String function, True becomes "True", which is the value test checks
                ' for.
                Return True

            Catch ex As Exception
                'Aquí el mensaje si hubiese error 
                Dim registro As New Log
                registro.IP = System.Web.HttpContext.Current.Request.UserHostAddress
                registro.Fecha = MexicoTime(Now)
                registro.Usuario = "soporte"
                registro.TipoItem1 = "Email"
                registro.Item1 = email.Sender.Address
                registro.TipoItem2 = "Email"
                For Each destinatario As EmailAddressModel In email.AllRecipients
                    registro.Item2 += destinatario.Address & ", "
                Next
                registro.Detalle = "ENVIO DE EMAIL CON ERROR"
                ' The log and the returned text use the inner exception's message and stack trace
                ' when one exists, and the outer exception's otherwise.
                If ex.InnerException Is Nothing Then
                    registro.TipoItem3 = "Email"
                    registro.Item3 = ex.Message
                    _dbEntities.Log.Add(registro)
                    _dbEntities.SaveChanges()
                    Return ex.Message & " - " & ex.StackTrace
                Else
                    registro.TipoItem3 = "Email"
                    registro.Item3 = ex.InnerException.Message
                    _dbEntities.Log.Add(registro)
                    _dbEntities.SaveChanges()
                    Return ex.InnerException.Message & " - " & ex.InnerException.StackTrace
                End If

            End Try

        End Function

    End Class

End Namespace
