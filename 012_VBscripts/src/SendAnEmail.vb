' Sends a plain-text email built from one tilde-delimited parameter string in
' subject~recipient~body order. Main validates and splits the string, then EmailIt builds the
' MailMessage and sends it over authenticated SMTP on port 587 with SSL. EmailIt returns an empty
' string on success or an error text, which Main logs.
Imports System.Net.Mail

Public Class SendAnEmail
    ' parms are "subject~recip~body" ( use ~ delimiter )

    Public Sub Main(ByVal pParms As String)
        ' Rejects very short input before splitting.
        If pParms.Length < 5 Then
            hs.WriteLog("SendAnEmail", "Invalid Parms: " & pParms)
            Exit Sub
        End If

        Dim lRc As String

        Dim lSplit() As String = pParms.Split(Convert.ToChar("~"))
        ' Requires exactly three parts, so a body containing "~" is rejected rather than cut
        ' short.
        If lSplit.Length <> 3 Then
            hs.WriteLog("SendAnEmail", "Invalid Parms: " & pParms)
            Exit Sub
        End If


        ' The parts go in reverse order: index 2 is the body, 1 the recipient and 0 the subject.
        lRc = EmailIt(lSplit(2), lSplit(1), lSplit(0))
        If lRc <> "" Then
            hs.WriteLog("SendAnEmail", lRc)
        End If
    End Sub


    Private Function EmailIt(ByVal EmailBody As String, ByVal EmailTo As String, ByVal EmailSubject As String) As String
        Dim MailMsg As New MailMessage
        ' From
        MailMsg.From = New MailAddress("homeseer@home.example", "HS")
        ' To
        Try
            ' A malformed or empty recipient throws here, and the failure is returned as text
            ' instead of sending.
            MailMsg.To.Add(EmailTo)
        Catch Ex As Exception
            Return ("Invalid Recipient: " & Ex.Message & ".  EmailSubject: " & EmailSubject)
        End Try
        ' Subject and Body
        MailMsg.Subject = EmailSubject
        MailMsg.Body = EmailBody
        MailMsg.IsBodyHtml = False
        MailMsg.Priority = MailPriority.Normal  ' can be normal, high or low
        ' Init SmtpClient and send
        Dim smtpClient As New SmtpClient
        Dim lNW As New System.Net.NetworkCredential("YOUR_SMTP_USER", "YOUR_SMTP_PASSWORD")
        smtpClient.Credentials = lNW
        smtpClient.Port = 587
        smtpClient.Host = "smtp.gmail.com"
        smtpClient.EnableSsl = True

        Try
            smtpClient.Send(MailMsg)
        Catch Ex As Exception
            ' Send errors are returned with the subject so the log line identifies which message
            ' failed.
            Return ("Send Failed: " & Ex.Message & ".  EmailSubject: " & EmailSubject)
        End Try
        Return ("")
    End Function

End Class
