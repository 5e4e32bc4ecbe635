' Queues outgoing email and sends it from one background thread through the mail library, either
' to Gmail or to a configured SMTP server. aq normalises the recipients, expands the subject and
' body with ReplacementVariables, enqueues an emailinfo and signals MREV_Send. The worker thread
' started by the constructor peeks at the head of the shared queue and calls SendMailReal. It
' removes the item only once it is sent, has used up its retries, or is judged unrecoverable.
' SendMailReal builds the message from global sender, domain, server and credential settings and
' reports a SendMailReal_Result, which drives the worker's retry decisions. Items are peeked, not
' dequeued, so a failing message holds back every message behind it until it is dropped.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

Friend Class SendMail

    ''' <summary>
    ''' Outcome of one send attempt. Good removes the job. Bad is retried by the worker, up to four
    ''' attempts in all, with a 10 second pause after each failure. Bad_No_Retry drops the job at
    ''' once.
    ''' </summary>
    Friend Enum SendMailReal_Result
        Good = 1
        Bad = 2
        Bad_No_Retry = 3
    End Enum


    ''' <summary>
    ''' Created and started in New; its loop exits once gInShutDown is True.
    ''' </summary>
    Public gSendMailThread As Thread
    ''' <summary>
    ''' Shared between callers of aq, which only enqueue, and the worker thread, which peeks and
    ''' dequeues, so the concurrent queue lets producers add from any thread.
    ''' </summary>
    Public jobs As New ConcurrentQueue(Of emailinfo)
    ''' <summary>
    ''' Shared across all instances. aq sets it to wake the worker early; without a signal the
    ''' worker still polls about once a second.
    ''' </summary>
    Public Shared MREV_Send As New ManualResetEvent(False)

    ''' <summary>
    ''' Does no network work. It only prepares and queues the message, so callers return at once.
    ''' Exceptions are logged and swallowed, so a caller gets no sign that a message failed to
    ''' queue.
    ''' </summary>
    Public Sub aq(ByVal smtp_to As String, ByVal smtp_from As String, ByVal smtp_subj As String, ByVal smtp_body As String,
                  Optional ByVal mcc As String = "",
                  Optional ByVal mbcc As String = "",
                  Optional ByVal attach_path As String = "")
        Try
            Dim x1 As New emailinfo
            Dim s1 As String = ""
            If smtp_to.Contains("<") And smtp_to.Contains(">") Then
                Do
                    Dim temp_s As String = smtp_to.Substring(smtp_to.IndexOf("<") + 1, smtp_to.IndexOf(">") - smtp_to.IndexOf("<") - 1)
                    If s1 = "" Then
                        s1 = temp_s
                    Else
                        s1 = s1 & ";" & temp_s
                    End If
                    smtp_to = smtp_to.Substring(smtp_to.IndexOf(">") + 1)
                Loop While smtp_to.Contains("<")
                smtp_to = s1
            End If
            x1.addr_to = smtp_to
            x1.addr_from = smtp_from
            ' The subject is always expanded in plain mode. The body's mode depends on the check
            ' below.
            x1.subject = ReplacementVariables(smtp_subj, False)

            'Handle HTML email
            If smtp_body.ToLower.Contains("<html>") Then
                ' The True argument tells ReplacementVariables the body is HTML. Here only a
                ' literal "<html>" tag, in any letter case, selects that mode. SendMailReal later
                ' uses a broader tag test to decide how to send it.
                x1.body = ReplacementVariables(smtp_body, True)
            Else
                x1.body = ReplacementVariables(smtp_body, False)
            End If

            ' Optional parameters can still be passed Nothing explicitly, so each one is
            ' normalised before Trim. Blank or whitespace-only values leave the emailinfo field
            ' unset.
            If attach_path Is Nothing Then attach_path = ""
            If String.IsNullOrEmpty(attach_path.Trim) = False Then
                x1.file = attach_path
            End If

            If mcc Is Nothing Then mcc = ""
            If mbcc Is Nothing Then mbcc = ""
            If String.IsNullOrEmpty(mcc.Trim) = False Then
                x1.mcc = mcc
            End If
            If String.IsNullOrEmpty(mbcc.Trim) = False Then
                x1.mbcc = mbcc
            End If

            ' Re-creates the queue if it was set to Nothing; the worker makes the same check.
            If jobs Is Nothing Then jobs = New ConcurrentQueue(Of emailinfo)
            jobs.Enqueue(x1)
            ' Wakes the worker if it is blocked in WaitOne, so the new message does not wait out
            ' the one-second poll.
            MREV_Send.Set()
        Catch ex As Exception
            WriteMon("Error", "Exception sending email(" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub
    ''' <summary>
    ''' Single consumer loop, so only one message is in flight at a time. send_count counts failures
    ''' of the job at the queue head and is reset whenever that job leaves the queue.
    ''' </summary>
    Private Sub SendMailThread()
        Dim jb As emailinfo
        Dim smr As SendMailReal_Result = Nothing
        Dim send_count As Integer
        While True
            If gInShutDown = True Then
                Exit While
            End If
            If jobs Is Nothing Then jobs = New ConcurrentQueue(Of emailinfo)
            If jobs.Count > 0 Then
                Try
                    jb = Nothing
                    ' TryPeek leaves the job queued so a failed attempt can retry the same
                    ' message. This thread is the only one that dequeues, so a later TryDequeue
                    ' removes the same job that was peeked.
                    If jobs.TryPeek(jb) = True Then
                        If jb Is Nothing = False Then
                            smr = SendMailReal(jb.addr_to, jb.addr_from, jb.subject, jb.body, jb.mcc, jb.mbcc, jb.file)
                            If smr = SendMailReal_Result.Good Then
                                jobs.TryDequeue(jb)
                                send_count = 0
                            ElseIf smr = SendMailReal_Result.Bad Then
                                send_count += 1
                                ' Worked example: the first Bad sets send_count to 1 and sleeps 10
                                ' s. The fourth Bad reaches 4, drops the job and logs a warning.
                                ' So a message gets at most four attempts, with about 30 s of
                                ' back-off plus the 1 s gap after each pass.
                                If send_count >= 4 Then
                                    jobs.TryDequeue(jb)
                                    send_count = 0
                                    WriteMon("Warning", "Sending email To: " & jb.addr_to & " aborted after 4 tries", "", 0, "HomeSeer", 0, True)
                                Else
                                    Thread.Sleep(10000)
                                End If
                            Else
                                ' Bad_No_Retry drops the message after one attempt, with no
                                ' back-off.
                                jobs.TryDequeue(jb)
                                send_count = 0
                                WriteMon("Warning", "Sending email failed with an irrecoverable error - mail not sent.", "", 0, "HomeSeer", 0, True)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An exception during an attempt drops the head job instead of retrying it.
                    ' That keeps one faulty message from blocking the queue forever.
                    WriteMon("Error", "Exception sending E-Mail: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Try
                        jobs.TryDequeue(jb)
                        send_count = 0
                    Catch ex2 As Exception

                    End Try
                End Try
                ' Runs after every attempt, whether it succeeded or failed.
                Thread.Sleep(1000) 'Delay to give some time between emails.
            Else
                Try
                    ' Reset comes before the wait so a Set left over from an earlier aq call does
                    ' not end the wait at once. The one-second timeout still re-checks the queue
                    ' and gInShutDown if a Set lands between the Count check and the Reset.
                    MREV_Send.Reset()
                    MREV_Send.WaitOne(1000)
                Catch ex As Exception

                End Try
            End If
        End While
    End Sub
    ''' <summary>
    ''' Constructing the class starts its worker immediately. Each instance gets its own thread, but
    ''' all instances share MREV_Send.
    ''' </summary>
    Public Sub New()
        gSendMailThread = New Thread(New ThreadStart(AddressOf SendMailThread))
        ' The name includes the current timestamp so this thread can be told apart in thread
        ' listings.
        gSendMailThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_E-Mail Sender"
        gSendMailThread.Start()
    End Sub

    ''' <summary>
    ''' A loose check: any non-blank string containing "@" passes. A semicolon-joined list passes as
    ''' a whole.
    ''' </summary>
    Friend Function ValidAddress(ByVal sIN As String) As Boolean
        If sIN Is Nothing Then sIN = ""
        If String.IsNullOrEmpty(sIN.Trim) = True Then Return False
        If sIN.Contains("@") = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Accepts the server certificate only when SslPolicyErrors reports no error. Any chain, name
    ''' or missing-certificate error rejects it, and the SSL connection then fails.
    ''' </summary>
    Private Sub ValidateCertificate(ByVal sender As Object, ByVal e As Limilabs.Client.ServerCertificateValidateEventArgs)
        Dim subject As String = e.Certificate.Subject

        If e.SslPolicyErrors = Net.Security.SslPolicyErrors.None Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If

    End Sub
    ''' <summary>
    ''' Builds and sends one message synchronously. It returns Bad for send failures or exceptions
    ''' while connecting or sending, which the worker retries. It returns Bad_No_Retry when no
    ''' recipient looks usable or the message cannot be built.
    ''' </summary>
    Friend Function SendMailReal(ByVal smtp_to As String, ByVal smtp_from As String, ByVal smtp_subj As String, ByVal smtp_body As String,
                                 ByVal mcc As String, ByVal mbcc As String, ByVal attach_path As String) As SendMailReal_Result

        If attach_path Is Nothing Then attach_path = ""
        attach_path = attach_path.Trim
        Dim fn As String = "attachment.txt"
        Dim atttach_good As Boolean = False
        Dim body_is_html As Boolean = False
        ' The attachment path is tried as given, then relative to gExePath. If neither exists, the
        ' message goes out without it and no error is raised. fn, the name shown to recipients,
        ' falls back to "attachment.txt".
        If String.IsNullOrEmpty(attach_path.Trim) = False Then
            If File.Exists(attach_path) Then
                atttach_good = True
                Try
                    fn = Path.GetFileName(attach_path)
                Catch ex As Exception
                    fn = "attachment.txt"
                End Try
            ElseIf File.Exists(gExePath & "\" & attach_path) Then
                attach_path = gExePath & "\" & attach_path
                atttach_good = True
                Try
                    fn = Path.GetFileName(attach_path)
                Catch ex As Exception
                    fn = "attachment.txt"
                End Try
            End If
        End If

        Dim sDefFromAdd2 As String = ""
        If gEmailUseGmail = True Then
            sDefFromAdd2 = gGmailUser
            If (sDefFromAdd2.Contains("@") = False) Then
                sDefFromAdd2 = sDefFromAdd2 & "@gmail.com"
            End If
        Else
            sDefFromAdd2 = gSMTPUserName.Trim
        End If
        If gSMTPDomain Is Nothing Then gSMTPDomain = ""
        If sDefFromAdd2 Is Nothing Then sDefFromAdd2 = ""

        'Check From address to see if no @ and Domain use if blank

        If smtp_from = "" Then
            smtp_from = gSMTPFrom
        End If

        If smtp_from <> "" Then
            sDefFromAdd2 = smtp_from
        End If

        If sDefFromAdd2.Contains("@") = False Then
            sDefFromAdd2 = sDefFromAdd2 & "@" & gSMTPDomain.Trim
        End If
        If sDefFromAdd2.Contains("@") = False Then WriteMon("Warning", "'eMail From' address does not appear to be valid (" & sDefFromAdd2 & ") - check your eMail setup in HomeSeer and add a domain name if needed.", "", 0, "HomeSeer", 0, True)

        If smtp_to Is Nothing Then smtp_to = ""
        If mcc Is Nothing Then mcc = ""
        If mbcc Is Nothing Then mbcc = ""

        ' Gives up only when To, Cc and Bcc are all blank or lack "@". One plausible field is
        ' enough to continue.
        If (String.IsNullOrEmpty(smtp_to.Trim) = True Or smtp_to.Contains("@") = False) AndAlso (String.IsNullOrEmpty(mcc.Trim) = True Or mcc.Contains("@") = False) AndAlso (String.IsNullOrEmpty(mbcc.Trim) = True Or mbcc.Contains("@") = False) Then
            WriteMon("Warning", "None of the email addresses appear to be valid for message '" & smtp_subj & "' - check your eMail message settings in HomeSeer.", "", 0, "HomeSeer", 0, True)
            Return SendMailReal_Result.Bad_No_Retry
        End If

        Dim mail As Limilabs.Mail.IMail = Nothing

        Try
            Dim builder = New Limilabs.Mail.MailBuilder

            ' From is added only when it passes ValidAddress; otherwise the builder gets no From
            ' mailbox.
            If ValidAddress(sDefFromAdd2) Then builder.From.Add(New Limilabs.Mail.Headers.MailBox(sDefFromAdd2))
            If ValidAddress(smtp_to) Then
                ' Semicolon lists, such as the ones aq produces, become one mailbox per entry,
                ' passed untrimmed. Any exception from an entry is caught below and returns
                ' Bad_No_Retry.
                If smtp_to.Contains(";") Then
                    Dim split1() As String = smtp_to.Split(";"c)
                    If split1.Count > 0 Then
                        For i = 0 To split1.Count - 1
                            builder.To.Add(New Limilabs.Mail.Headers.MailBox(split1(i)))
                        Next
                    End If
                Else
                    builder.To.Add(New Limilabs.Mail.Headers.MailBox(smtp_to))
                End If
            End If

            If ValidAddress(mcc) Then
                If mcc.Contains(";") Then
                    Dim split1() As String = mcc.Split(";"c)
                    If split1.Count > 0 Then
                        For i = 0 To split1.Count - 1
                            builder.Cc.Add(New Limilabs.Mail.Headers.MailBox(split1(i)))
                        Next
                    End If
                Else
                    builder.Cc.Add(New Limilabs.Mail.Headers.MailBox(mcc))
                End If
            End If

            If ValidAddress(mbcc) Then
                If mbcc.Contains(";") Then
                    Dim split1() As String = mbcc.Split(";"c)
                    If split1.Count > 0 Then
                        For i = 0 To split1.Count - 1
                            builder.Bcc.Add(New Limilabs.Mail.Headers.MailBox(split1(i)))
                        Next
                    End If
                Else
                    builder.Bcc.Add(New Limilabs.Mail.Headers.MailBox(mbcc))
                End If
            End If

            ' An empty or Nothing subject is replaced so the message always has one.
            If String.IsNullOrEmpty(smtp_subj) = False Then
                builder.Subject = smtp_subj
            Else
                builder.Subject = "(No Subject)"
            End If

            If String.IsNullOrEmpty(smtp_body) = False Then
                Dim sMail1 As String = CStr(IIf(String.IsNullOrEmpty(smtp_body.Trim) = True, gSMTPDefMess, smtp_body))
                If sMail1 Is Nothing Then sMail1 = ""
                If String.IsNullOrEmpty(sMail1.Trim) = True Then
                    builder.Text = ""
                Else
                    'Detect HTML tags and set message body is HTML accordingly!

                    Try
                        ' Any tag-like token, such as "<br>", "<b>" or "<a href='x'>", marks the
                        ' body as HTML. Text without such a tag is sent as plain text. If the
                        ' regex throws, the fallback below counts the body as HTML only when it
                        ' has "<br>" followed by a newline.
                        Dim obj_reg_ex As Regex = New Regex("</?\w+((\s+\w+(\s*=\s*(?:"".*?""|'.*?'|[^'"">\s]+))?)+\s*|\s*)/?>")
                        If obj_reg_ex.IsMatch(sMail1) Then
                            body_is_html = True
                        End If
                    Catch ex As Exception
                        If sMail1.Contains("<br>" & vbNewLine) Then
                            body_is_html = True
                        Else
                            body_is_html = False
                        End If
                    End Try
                    If body_is_html Then
                        builder.Html = sMail1
                    Else
                        builder.Text = sMail1
                    End If

                    If body_is_html Then
                    End If

                End If
            Else
                builder.Text = " "
            End If

            If atttach_good = True Then
                ' Attaches the resolved file under the name fn chosen above.
                builder.AddAttachment(attach_path).FileName = fn
            End If
            mail = builder.Create()
        Catch ex As Exception
            ' Build failures, such as a mailbox the library rejects or an attachment it cannot
            ' add, are treated as permanent, so the worker drops the message.
            fDEBUG_EVENTS("Exception creating email for sending (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
            WriteMon("Error", "Exception creating email for sending (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return SendMailReal_Result.Bad_No_Retry
        End Try

        ' The Gmail branch uses a fixed host with implicit SSL on port 465. It logs in as the
        ' Gmail user, with "@gmail.com" appended when missing, using gGmailPass.
        If gEmailUseGmail Then
            'This is Google's mail server 
            Try

                Using gmailClient = New Limilabs.Client.SMTP.Smtp()
                    AddHandler gmailClient.ServerCertificateValidate, AddressOf ValidateCertificate
                    gmailClient.ConnectSSL("smtp.gmail.com", 465) '25 or 587

                    gmailClient.Login(CStr(IIf(gGmailUser.Contains("@") = True, gGmailUser, gGmailUser & "@gmail.com")), gGmailPass)
                    Dim res As Limilabs.Client.SMTP.SendMessageResult = gmailClient.SendMessage(mail)
                    gmailClient.Close()

                    ' Failure returns Bad so the worker retries. PartialSuccess only logs a
                    ' warning and falls through to the success path, so the job is removed.
                    If res.Status = Limilabs.Client.SMTP.SendMessageStatus.Failure Then
                        WriteMon("Error", "Failure sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & res.Status.Description, "", 0, "HomeSeer", 0, True)
                        Return SendMailReal_Result.Bad
                    ElseIf res.Status = Limilabs.Client.SMTP.SendMessageStatus.PartialSuccess Then
                        WriteMon("Warning", "Email was only sent to some recipients. To: " & smtp_to, "", 0, "HomeSeer", 0, True)
                    End If
                End Using
            Catch ex As Exception
                ' "<" is stripped from the exception text before it is written to both logs.
                Dim s As String = ex.Message.Replace("<", "")
                fDEBUG_EVENTS("Exception sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & s)
                WriteMon("Error", "Exception sending email via GMail (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & s, "", 0, "HomeSeer", 0, True)
                ' When the server message contains this code, two extra log lines point the user
                ' to the Gmail account's security settings.
                If s.Contains("5.7.14") Then
                    WriteMon("Error", "Enable less secure apps using this URL from a browser logged into your gmail account: https://www.google.com/settings/security/lesssecureapps", "", 0, "HomeSeer", 0, True)
                    WriteMon("Error", "Please note that 'less secure' simply means that the app saves your user/pass locally", "", 0, "HomeSeer", 0, True)
                End If
                Return SendMailReal_Result.Bad
            End Try
        Else
            Using mSmtpClient As Limilabs.Client.SMTP.Smtp = New Limilabs.Client.SMTP.Smtp
                Try
                    ' The setup page takes a port with the server as "server:port"; without one
                    ' gSMTPPortNumber is used.
                    Dim sServer As String = gSMTPServer.Trim
                    Dim iPort As Integer = gSMTPPortNumber
                    ' Worked example: "mail.example.org:2525" gives host "mail.example.org" and
                    ' port 2525. The split happens only with exactly one colon, not in the first
                    ' position, followed by a numeric port. Otherwise the whole string is the host
                    ' and gSMTPPortNumber is the port.
                    If sServer.IndexOf(":") > 0 AndAlso sServer.IndexOf(":") = sServer.LastIndexOf(":") AndAlso IsNumeric(Mid(sServer, InStr(sServer, ":") + 1)) Then
                        iPort = CInt(Mid(sServer, InStr(sServer, ":") + 1))
                        sServer = Left(sServer, InStr(sServer, ":") - 1)
                    End If
                    ' gSMTPUseSSL selects an implicit-SSL connection; otherwise a plain connection
                    ' is opened on the same port.
                    If gSMTPUseSSL Then
                        mSmtpClient.ConnectSSL(sServer, iPort)
                    Else
                        mSmtpClient.Connect(sServer, iPort)
                    End If
                    ' With no user name, login is skipped and the message is sent unauthenticated.
                    ' Otherwise the library chooses the login method.
                    If Not gSMTPUserName = "" Then
                        mSmtpClient.UseBestLogin(gSMTPUserName, gSMTPPassword)
                    End If
                    Dim res As Limilabs.Client.SMTP.SendMessageResult = mSmtpClient.SendMessage(mail)
                    mSmtpClient.Close()
                    ' Same handling as the Gmail branch: Failure is retried, and PartialSuccess is
                    ' logged but counted as sent.
                    If res.Status = Limilabs.Client.SMTP.SendMessageStatus.Failure Then
                        WriteMon("Error", "Failure sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = Send reported a failure: " & res.Status.Description, "", 0, "HomeSeer", 0, True)
                        Return SendMailReal_Result.Bad
                    ElseIf res.Status = Limilabs.Client.SMTP.SendMessageStatus.PartialSuccess Then
                        WriteMon("Warning", "Email was only sent to some recipients. To: " & smtp_to, "", 0, "HomeSeer", 0, True)
                    End If
                Catch ex As Exception
                    fDEBUG_EVENTS("Exception sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message)
                    WriteMon("Error", "Exception sending email via " & gSMTPServer & " (To:" & smtp_to & ", cc:" & mcc & ", bcc:" & mbcc & ", Sub:" & smtp_subj & ", Attach:" & attach_path & ") = " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return SendMailReal_Result.Bad
                End Try
            End Using
        End If

        ' The success log names the To list, else Cc, else Bcc, whichever is the first non-blank.
        If String.IsNullOrEmpty(smtp_to.Trim) = False Then
            WriteMon("email", "Email successfully sent to " & smtp_to, "", 0, "HomeSeer", 0, True)
        ElseIf String.IsNullOrEmpty(mcc.Trim) = False Then
            WriteMon("email", "Email successfully sent to " & mcc, "", 0, "HomeSeer", 0, True)
        ElseIf String.IsNullOrEmpty(mbcc.Trim) = False Then
            WriteMon("email", "Email successfully sent to " & mbcc, "", 0, "HomeSeer", 0, True)
        Else
            WriteMon("email", "Email successfully sent.", "", 0, "HomeSeer", 0, True)
        End If

        ' Reached only when neither branch returned early, including after partial success.
        Return SendMailReal_Result.Good
    End Function
End Class
