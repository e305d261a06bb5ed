Option Explicit On

Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

''' <summary>
''' Sends one HTML message over SMTP. The sender address serves as both the From address and the
''' login name.
''' </summary>
Public Class mySendMail
    ''' <summary>
    ''' Passed on in the form you want to receive it.  
    ''' The smtp will support it.
    ''' </summary>
    ''' <param name="subject"></param>
    ''' <param name="messageBody"></param>
    ''' <param name="fromAddress"></param>
    ''' <param name="toAddress"></param>
    ''' <param name="ccAddress"></param>
    ''' <param name="attachfilepath"></param>
    ''' <param name="smtpServer"></param>
    ''' <param name="portNumber"></param>
    ''' <param name="senderEmail"></param>
    ''' <param name="senderPassword"></param>
    ''' <param name="useSSL"></param>
    ''' <remarks></remarks>
    Public Sub SendMessage(ByVal subject As String, ByVal messageBody As String, ByVal fromAddress As String, ByVal toAddress As String, ByVal ccAddress As String, ByVal attachfilepath As String, ByVal smtpServer As String, ByVal portNumber As Integer, ByVal senderEmail As String, ByVal senderPassword As String, ByVal useSSL As Boolean, ByVal useSPA As Boolean)

        Using smtpClient As New SmtpClient(smtpServer, portNumber), messageToSend As New MailMessage
            ' toAddress must hold exactly one address, or MailAddress throws FormatException.
            Dim mailAddress As New MailAddress(toAddress)

            messageToSend.To.Add(mailAddress)
            messageToSend.From = New MailAddress(senderEmail)
            ' An empty ccAddress or attachfilepath adds no copy or attachment.
            If ccAddress <> "" Then messageToSend.CC.Add(ccAddress)
            If attachfilepath <> "" Then messageToSend.Attachments.Add(New Attachment(attachfilepath))

            messageToSend.IsBodyHtml = True

            messageToSend.Subject = subject
            messageToSend.Body = messageBody

            ' The login uses senderEmail as the user name together with senderPassword.
            smtpClient.Credentials = New Net.NetworkCredential(senderEmail, senderPassword)

            'Some mail systems will not support ssl.
            smtpClient.EnableSsl = useSSL

            ' Send is synchronous and throws SmtpException on failure, which is not caught here.
            smtpClient.Send(messageToSend)
        End Using
    End Sub

    Public Shared Function ValidateServerCertificate() As Boolean
        Return True
    End Function

    'Back compatible version of the method
    Public Shared Function ValidateServerCertificate(ByVal sender As Object, _
         ByVal certificate As X509Certificate, _
         ByVal chain As X509Chain, _
         ByVal sslPolicyErrors As SslPolicyErrors) _
         As Boolean
        ' Matches the RemoteCertificateValidationCallback signature and accepts only a certificate
        ' with no policy errors.
        If sslPolicyErrors = SslPolicyErrors.None Then
            Return True
        End If

        Console.WriteLine("Certificate error: {0}", sslPolicyErrors)

        ' Do not allow this client to communicate with unauthenticated servers.
        Return False
    End Function
End Class
