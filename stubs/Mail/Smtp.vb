' Stand-in for the commercial mail library (Limilabs.Client, Limilabs.Client.SMTP): the SMTP
' client. Hands on to MailKit's SmtpClient; refused recipients make a partial success.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports MailKit.Security
Imports MimeKit

Namespace Client

    ''' <summary>Asks the handler whether to trust the server's certificate; IsValid starts True only when SSL found no error.</summary>
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs

        Public ReadOnly Property Certificate As X509Certificate
        Public ReadOnly Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean

        Friend Sub New(ByVal certificate As X509Certificate, ByVal sslPolicyErrors As SslPolicyErrors)
            Me.Certificate = certificate
            Me.SslPolicyErrors = sslPolicyErrors
            IsValid = (sslPolicyErrors = SslPolicyErrors.None)
        End Sub
    End Class

End Namespace

Namespace Client.SMTP

    Public Class Smtp
        Implements IDisposable

        Private ReadOnly _client As New RecordingClient()

        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Public Sub New()
            _client.ServerCertificateValidationCallback = AddressOf ValidateCertificate
        End Sub

        ''' <summary>Connects in plain text.</summary>
        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            _client.Connect(host, port, SecureSocketOptions.None)
        End Sub

        ''' <summary>Connects over SSL from the first byte.</summary>
        Public Sub ConnectSSL(ByVal host As String, ByVal port As Integer)
            _client.Connect(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        Public Sub Login(ByVal user As String, ByVal password As String)
            _client.Authenticate(user, password)
        End Sub

        ''' <summary>Logs in with the strongest method that the server offers.</summary>
        Public Sub UseBestLogin(ByVal user As String, ByVal password As String)
            _client.Authenticate(user, password)
        End Sub

        Public Function SendMessage(ByVal mail As Mail.IMail) As SendMessageResult
            Dim message As MimeMessage = DirectCast(mail, Mail.MimeMail).Message
            Dim recipients As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each box As MailboxAddress In message.To.Mailboxes.Concat(message.Cc.Mailboxes).Concat(message.Bcc.Mailboxes)
                recipients.Add(box.Address)
            Next
            _client.Refused.Clear()
            Try
                _client.Send(message)
            Catch ex As MailKit.Net.Smtp.SmtpCommandException When _client.Refused.Count >= recipients.Count
                Return New SendMessageResult(SendMessageStatus.Failure)
            End Try
            If _client.Refused.Count > 0 Then Return New SendMessageResult(SendMessageStatus.PartialSuccess)
            Return New SendMessageResult(SendMessageStatus.Success)
        End Function

        Public Sub Close()
            _client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub

        Private Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs(certificate, sslPolicyErrors)
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        ' Notes the recipients that the server refuses instead of stopping at the first.
        Private NotInheritable Class RecordingClient
            Inherits MailKit.Net.Smtp.SmtpClient

            Public ReadOnly Refused As New List(Of String)

            Protected Overrides Sub OnRecipientNotAccepted(ByVal message As MimeMessage, ByVal mailbox As MailboxAddress, ByVal response As MailKit.Net.Smtp.SmtpResponse)
                Refused.Add(mailbox.Address)
            End Sub
        End Class

    End Class

    Public Class SendMessageResult

        Public ReadOnly Property Status As SendMessageStatus

        Friend Sub New(ByVal status As SendMessageStatus)
            Me.Status = status
        End Sub
    End Class

    ''' <summary>How a sending went: Success, PartialSuccess (some recipients refused) or Failure (all refused).</summary>
    Public NotInheritable Class SendMessageStatus

        Public Shared ReadOnly Success As New SendMessageStatus("The message was accepted for all recipients.")
        Public Shared ReadOnly PartialSuccess As New SendMessageStatus("The server refused some of the recipients.")
        Public Shared ReadOnly Failure As New SendMessageStatus("The server refused all of the recipients.")

        Public ReadOnly Property Description As String

        Private Sub New(ByVal description As String)
            Me.Description = description
        End Sub

        Public Shared Operator =(ByVal a As SendMessageStatus, ByVal b As SendMessageStatus) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As SendMessageStatus, ByVal b As SendMessageStatus) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

End Namespace
