' Runs the program's mail paths end to end against servers in this process. PointSmtpAt aims the
' SMTP settings at a LoopbackSmtp, and either an event's e-mail action or a direct aq call queues
' a message. The test then polls the server's Messages list or the program log, since delivery
' happens on the sender's worker. For incoming mail, a MimeKit message is put into a LoopbackPop3
' mailbox and the POP settings are aimed at it, so the mail checker fetches it, fires an e-mail
' trigger and runs the command lines in its text. The sender and checker are made once per class,
' while the engine starts before every test.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MimeKit
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' E-mail as the program joins it, against mail servers on 127.0.0.1 (LoopbackSmtp and
''' LoopbackPop3 below, small servers of the two protocols run in the test process): the mail
''' settings point at them, the event's Send-Email action goes through the core's sender
''' (SendMail, its queue and worker), and the core's mail checker (clsPOPMail) reads the POP
''' mailbox and hands each message to the event engine.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' Logins the loopback servers accept; the SMTP user is also the From address, so the checks
    ''' compare it with both the login and the header.
    ''' </summary>
    Private Const SMTP_USER As String = "core@home.test"
    Private Const SMTP_PASSWORD As String = "smtp-pw"
    Private Const POP_USER As String = "commands@home.test"
    Private Const POP_PASSWORD As String = "pop-pw"

    ''' <summary>
    ''' Shared across instances, because xUnit makes a new instance for each test; it keeps SendMail
    ''' and clsPOPMail from being made more than once.
    ''' </summary>
    Private Shared senderStarted As Boolean

    Public Sub New()
        EngineHarness.StartEngine()
        ' Logging is switched on so that assertions can read the log text through Log.
        Global_Vars.gLogEnabled = True
        If Not senderStarted Then
            ' As SC_main's start-up makes them.
            Global_Vars2.gSendEmail = New SendMail
            Global_Vars2.gPOPMail = New clsPOPMail
            senderStarted = True
        End If
    End Sub

    Private Shared Function Log() As String
        ' The log buffer may be Nothing before anything is logged; an empty string lets callers
        ' use Length, Substring and Contains without a null check.
        Return If(Global_Vars2.gLogTempData, "")
    End Function

    ''' <summary>
    ''' The mail settings (as RestoreSettings reads them) pointed at the loopback SMTP server, its
    ''' port given with the server as the setup page takes it ("server:port"; the port setting
    ''' keeps its default).
    ''' </summary>
    Private Shared Sub PointSmtpAt(ByVal server As LoopbackSmtp, ByVal password As String)
        Global_Vars.gEmailUseGmail = False
        Global_Vars.gSMTPServer = "127.0.0.1:" & server.Port
        ' The port setting keeps 25, while the loopback port is carried only in the server string.
        ' A message reaching the server shows the port written after the colon is the one used.
        Global_Vars.gSMTPPortNumber = 25
        Global_Vars.gSMTPUseSSL = False
        Global_Vars.gSMTPUserName = SMTP_USER
        Global_Vars.gSMTPPassword = password
        ' From carries the display name Home around the address; the tests compare only the
        ' address part.
        Global_Vars.gSMTPFrom = "Home <" & SMTP_USER & ">"
    End Sub

    <Fact>
    Public Sub SendEmailActionDeliversToAndSubjectAndBodyAndAttachment()
        Using server As New LoopbackSmtp(SMTP_USER, SMTP_PASSWORD)
            PointSmtpAt(server, SMTP_PASSWORD)
            Dim attachment As String = Path.Combine(Global_Vars2.gExePath, "Data", "garage.txt")
            ' The file ends with CRLF, and the decoded attachment must match it exactly, line end
            ' included.
            File.WriteAllText(attachment, "garage door log" & vbCrLf)

            Dim send As New EvACT_SEND_EMAIL
            send.email_to = "owner@home.test"
            send.email_cc = "family@home.test"
            send.email_subject = "Garage door"
            send.email_body = "The garage door was left open."
            send.email_attachment = attachment
            Dim ev = EngineHarness.AddEvent("Mail the garage door", {New EvTrig_MANUAL}, {send})
            Assert.True(Trigger.TriggerEvent_local(ev.evRef))

            ' Sending runs on the sender's worker, so the test polls; the log is added to the
            ' failure message.
            Assert.True(EngineHarness.WaitFor(Function() server.Messages.Count > 0, 30), "no message reached the SMTP server: " & Log())
            Dim m As LoopbackSmtp.Received = server.Messages(0)
            Assert.Equal(SMTP_USER, m.AuthenticatedAs)
            Assert.Contains("owner@home.test", m.Recipients)
            Assert.Contains("family@home.test", m.Recipients)
            ' Parses the raw DATA text with MimeKit; the server read the stream as ASCII, so
            ' encoding it back as ASCII gives the same bytes.
            Dim msg As MimeMessage = MimeMessage.Load(New MemoryStream(Encoding.ASCII.GetBytes(m.Data)))
            ' The cc address was checked among the RCPT recipients above; To must hold the single
            ' owner address.
            Assert.Equal("owner@home.test", msg.To.Mailboxes.Single.Address)
            Assert.Equal(SMTP_USER, msg.From.Mailboxes.Single.Address)
            Assert.Equal("Garage door", msg.Subject)
            Assert.Equal("The garage door was left open.", msg.TextBody.Trim)
            Dim att As MimePart = msg.Attachments.OfType(Of MimePart).Single
            Assert.Equal("garage.txt", att.FileName)
            Using ms As New MemoryStream
                ' Decodes the part from its transfer encoding before the content is compared.
                att.Content.DecodeTo(ms)
                Assert.Equal("garage door log" & vbCrLf, Encoding.UTF8.GetString(ms.ToArray))
            End Using
            ' The success line may be logged after the server already has the message, so this
            ' also waits.
            Assert.True(EngineHarness.WaitFor(Function() Log.Contains("Email successfully sent to owner@home.test"), 10), Log())
        End Using
    End Sub

    <Fact>
    Public Sub WrongSmtpPasswordIsLoggedAndTheMessageIsRetried()
        Using server As New LoopbackSmtp(SMTP_USER, SMTP_PASSWORD)
            PointSmtpAt(server, "not-the-password")
            ' The log length before the send; later checks read only the text logged after this
            ' mark.
            Dim mark As Integer = Log.Length
            ' Queues a mail straight on the sender: address, empty cc, subject and body.
            Global_Vars2.gSendEmail.aq("owner@home.test", "", "Refused at first", "Sent on a retry.")
            ' RefusedLogins rises when the server rejects the wrong password.
            Assert.True(EngineHarness.WaitFor(Function() server.RefusedLogins > 0, 30), "the SMTP server saw no login")
            ' The exception line names the server string as set and the To address.
            Assert.True(EngineHarness.WaitFor(Function() Log.Substring(mark).Contains("Exception sending email via 127.0.0.1:" & server.Port & " (To:owner@home.test"), 10), Log.Substring(mark))
            Dim line As String = Log.Substring(mark)
            Assert.Contains("Sub:Refused at first", line)
            ' 535 is what the loopback server answers a failed AUTH with, and it must reach the
            ' log.
            Assert.Contains("535", line)
            Assert.Empty(server.Messages)
            ' The worker keeps the message and tries again (4 tries, about 11 s apart): with the
            ' password put right, the next try delivers it.
            Global_Vars.gSMTPPassword = SMTP_PASSWORD
            ' Exactly one message arrives, since the refused tries delivered nothing.
            Assert.True(EngineHarness.WaitFor(Function() server.Messages.Count = 1, 30), "the message was not sent on a retry: " & Log.Substring(mark))
        End Using
    End Sub

    <Fact>
    Public Sub ReceivedMailFiresTheEmailTriggerAndItsCommandRuns()
        Dim dv As DeviceClass = EngineHarness.AddDevice("Boiler")
        Dim pump As DeviceClass = EngineHarness.AddDevice("Heating pump")
        ' The pump is switched by a second event that the mailed triggerevent line names, so both
        ' kinds of command line are checked.
        EngineHarness.AddEvent("Heating on", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(pump, "On")})
        Dim mail As New MimeMessage
        mail.From.Add(MailboxAddress.Parse("owner@home.test"))
        mail.To.Add(MailboxAddress.Parse(POP_USER))
        mail.Subject = "house command"
        ' Two command lines; plain text with an HTML alternative, as mail programs send it: the mail checker hands on the plain text.
        Dim lines As String = "controldevicebyref:" & dv.HSRef & ":100" & vbCrLf & "triggerevent:Tests:Heating on" & vbCrLf
        ' BodyBuilder makes a body with both a text and an HTML part; the HTML part repeats the
        ' lines with <br> breaks.
        mail.Body = New BodyBuilder With {.TextBody = lines, .HtmlBody = "<html><body>" & vbCrLf & lines.Replace(vbCrLf, "<br>" & vbCrLf) & "</body></html>" & vbCrLf}.ToMessageBody

        Using server As New LoopbackPop3(POP_USER, POP_PASSWORD)
            ' The message is put into the mailbox before the checker starts, so it is there at the
            ' first login.
            server.Put(mail)
            Dim trig As New EvTrig_EMAIL
            trig.EmailFrom = "owner@home.test"
            trig.EmailSubject = "house command"
            Dim cmd As New EvACT_eMail_COMMAND
            ' The trigger matches on sender and subject, and the mail-command action must be
            ' enabled for the lines in the body to run.
            cmd.Enabled = True
            EngineHarness.AddEvent("Commands by mail", {trig}, {cmd})

            Global_Vars.gPOPServer = "127.0.0.1"
            Global_Vars.gPOPPort = server.Port
            Global_Vars.gPOPUseSSL = False
            Global_Vars.gPOPUsername = POP_USER
            Global_Vars.gPOPPassword = POP_PASSWORD
            ' The checker's interval is set to 10 in whatever unit it uses.
            Global_Vars.gPOPCheckTime = 10
            Global_Vars.gPOPCheckForMail = True
            Try
                Global_Vars2.gPOPMail.InitPOPClient()
                Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100 AndAlso pump.HSdevValue = 100, 30), "the mailed commands did not run: " & Log())
                ' The loopback server applies DELE only at QUIT, so a count of zero shows that the
                ' checker deleted the message and ended its session with QUIT.
                Assert.True(EngineHarness.WaitFor(Function() server.Count = 0, 10), "the message was not removed from the mailbox")
                Assert.Contains("Received email from owner@home.test Subject: house command", Log)
            Finally
                ' Checking stops even when an assertion fails, so the checker is not left polling
                ' a server that has closed.
                Global_Vars.gPOPCheckForMail = False
                Global_Vars2.gPOPMail.ShutdownPOPClient()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DefaultMailboxMadeAtFirstStartIsStillTheDefaultAfterARestart()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mailboxes" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "config"))
        ' PhoneApp.MailBoxes is shared program state, so it is copied aside and cleared; Finally
        ' puts each mailbox back under its user name.
        Dim keep As New List(Of clsMailbox)
        For Each mb As clsMailbox In PhoneApp.MailBoxes
            keep.Add(mb)
        Next
        PhoneApp.MailBoxes.Clear()
        Try
            Dim db As New ClsDataBases With {.gExePath = folder}
            db.Init(New PhoneApp)
            ' First load over an empty config folder; the next lines rely on it having made a
            ' mailbox named Default.
            db.LoadMailboxes()
            Dim msg As New clsMessageFile With {.FileName = "m1.wav", .MailboxName = "Default", .mdate = Now, .CIDName = "Bob", .CIDNumber = "555"}
            CType(PhoneApp.MailBoxes("Default"), clsMailbox).messages.Add(msg)
            ' Saves the Default mailbox holding one message, then loads again as a restart would.
            db.SaveMailboxes()
            Dim mark As Integer = Log().Length
            db.LoadMailboxes()
            Assert.Equal(1, CType(PhoneApp.MailBoxes("Default"), clsMailbox).messages.Count)
            ' Only text logged by the second load is searched for the warning.
            Assert.DoesNotContain("No default mailbox is set", Log().Substring(mark))
        Finally
            PhoneApp.MailBoxes.Clear()
            For Each mb As clsMailbox In keep
                PhoneApp.MailBoxes.Add(mb, mb.username)
            Next
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class

''' <summary>
''' A small SMTP server on 127.0.0.1 (a free port) for the tests: EHLO with AUTH PLAIN and LOGIN,
''' one user and password, MAIL/RCPT/DATA/RSET/NOOP/QUIT. Keeps each message it takes.
''' </summary>
Public Class LoopbackSmtp
    Implements IDisposable

    ''' <summary>
    ''' One message taken: the MAIL FROM argument, each RCPT address, the DATA text with
    ''' dot-stuffing undone and CRLF line ends, and the user logged in on that connection.
    ''' </summary>
    Public Class Received
        Public From As String = ""
        Public Recipients As New List(Of String)
        Public Data As String = ""
        Public AuthenticatedAs As String = ""
    End Class

    ''' <summary>
    ''' Filled by connection threads under a lock on the list, while tests read it as they poll.
    ''' </summary>
    Public ReadOnly Messages As New List(Of Received)
    ''' <summary>
    ''' Incremented with Interlocked because several connection threads may refuse logins at once.
    ''' </summary>
    Public RefusedLogins As Integer
    ''' <summary>
    ''' Port 0 lets the system pick a free port; Port reads it back once the listener has started.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly user, password As String

    Public Sub New(ByVal user As String, ByVal password As String)
        Me.user = user
        Me.password = password
        listener.Start()
        ' A background thread, so an open listener does not keep the test process alive.
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' AcceptTcpClient throws once Dispose stops the listener, and the empty Catch ends the loop
    ''' quietly.
    ''' </summary>
    Private Sub Accept()
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Function Credentials(ByVal u As String, ByVal p As String) As Boolean
        If u = user AndAlso p = password Then Return True
        Interlocked.Increment(RefusedLogins)
        Return False
    End Function

    ''' <summary>
    ''' AUTH arguments are base64 of UTF-8 text; surrounding spaces are trimmed first.
    ''' </summary>
    Private Shared Function B64(ByVal s As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(s.Trim))
    End Function

    Private Sub Serve(ByVal c As TcpClient)
        Try
            Using c
                Dim s As NetworkStream = c.GetStream
                Dim r As New StreamReader(s, Encoding.ASCII)
                Dim w As New StreamWriter(s, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim m As New Received
                Dim authed As String = ""
                w.WriteLine("220 127.0.0.1 ESMTP loopback")
                Do
                    Dim line As String = r.ReadLine
                    If line Is Nothing Then Exit Do
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant
                    Select Case verb
                        Case "EHLO"
                            w.WriteLine("250-127.0.0.1")
                            ' Advertises the two mechanisms that the AUTH case handles.
                            w.WriteLine("250 AUTH PLAIN LOGIN")
                        Case "HELO"
                            w.WriteLine("250 127.0.0.1")
                        Case "AUTH"
                            Dim parts() As String = line.Split(" "c)
                            Dim ok As Boolean
                            Dim u As String = ""
                            ' PLAIN sends authzid, user and password joined by NUL characters in
                            ' one base64 string, either on the AUTH line or after an empty 334;
                            ' fields 1 and 2 are the user and password.
                            If parts(1).ToUpperInvariant = "PLAIN" Then
                                Dim resp As String
                                If parts.Length > 2 Then
                                    resp = parts(2)
                                Else
                                    w.WriteLine("334 ")
                                    resp = r.ReadLine
                                End If
                                Dim f() As String = B64(resp).Split(ChrW(0))
                                u = f(1)
                                ok = Credentials(f(1), f(2))
                            Else
                                ' LOGIN takes the user name from the AUTH line if given, otherwise
                                ' after a 334 prompt, and then the password after a second prompt,
                                ' each in base64.
                                If parts.Length > 2 Then
                                    u = B64(parts(2))
                                Else
                                    w.WriteLine("334 VXNlcm5hbWU6")
                                    u = B64(r.ReadLine)
                                End If
                                w.WriteLine("334 UGFzc3dvcmQ6")
                                ok = Credentials(u, B64(r.ReadLine))
                            End If
                            If ok Then
                                authed = u
                                w.WriteLine("235 2.7.0 Authentication successful")
                            Else
                                w.WriteLine("535 5.7.8 Authentication credentials invalid")
                            End If
                        Case "MAIL"
                            ' MAIL before a successful AUTH is answered with 530 and starts no
                            ' message.
                            If authed = "" Then
                                w.WriteLine("530 5.7.0 Authentication required")
                            Else
                                ' A new Received for each MAIL, carrying the login, so several
                                ' messages on one connection stay apart.
                                m = New Received With {.From = line.Substring(line.IndexOf(":"c) + 1).Trim, .AuthenticatedAs = authed}
                                w.WriteLine("250 OK")
                            End If
                        Case "RCPT"
                            m.Recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim.Trim("<"c, ">"c))
                            w.WriteLine("250 OK")
                        Case "DATA"
                            w.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim sb As New StringBuilder
                            Do
                                Dim d As String = r.ReadLine
                                ' A lone dot ends the data, and a leading doubled dot is
                                ' unstuffed, so ..x becomes .x.
                                If d Is Nothing OrElse d = "." Then Exit Do
                                If d.StartsWith("..") Then d = d.Substring(1)
                                sb.Append(d).Append(vbCrLf)
                            Loop
                            m.Data = sb.ToString
                            SyncLock Messages
                                Messages.Add(m)
                            End SyncLock
                            w.WriteLine("250 OK queued")
                        Case "RSET", "NOOP"
                            w.WriteLine("250 OK")
                        Case "QUIT"
                            w.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            w.WriteLine("502 5.5.2 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener ends Accept; connections already open run until their clients leave.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class

''' <summary>
''' A small POP3 server on 127.0.0.1 (a free port) with one mailbox: USER/PASS, CAPA, STAT, LIST,
''' UIDL, RETR, DELE (applied at QUIT), RSET, NOOP, QUIT.
''' </summary>
Public Class LoopbackPop3
    Implements IDisposable

    ''' <summary>
    ''' Raw messages as ASCII text, shared by all sessions: each session copies it at PASS and
    ''' removes its deleted messages at QUIT.
    ''' </summary>
    Private ReadOnly box As New List(Of String)
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly user, password As String

    Public Sub New(ByVal user As String, ByVal password As String)
        Me.user = user
        Me.password = password
        listener.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Puts a message into the mailbox.</summary>
    Public Sub Put(ByVal message As MimeMessage)
        Using ms As New MemoryStream
            ' Writes the whole MIME message, headers and body, as it would travel.
            message.WriteTo(FormatOptions.Default, ms)
            SyncLock box
                box.Add(Encoding.ASCII.GetString(ms.ToArray))
            End SyncLock
        End Using
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            SyncLock box
                Return box.Count
            End SyncLock
        End Get
    End Property

    Private Sub Accept()
        Try
            Do
                Dim c As TcpClient = listener.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Serve(ByVal c As TcpClient)
        Try
            Using c
                Dim s As NetworkStream = c.GetStream
                Dim r As New StreamReader(s, Encoding.ASCII)
                Dim w As New StreamWriter(s, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim given As String = ""
                Dim authed As Boolean
                ' msgs is the session's copy of the mailbox, numbered from 1 by the POP commands;
                ' deleted holds those numbers until QUIT or RSET.
                Dim msgs As List(Of String) = Nothing
                Dim deleted As New HashSet(Of Integer)
                w.WriteLine("+OK POP3 loopback ready")
                Do
                    Dim line As String = r.ReadLine
                    If line Is Nothing Then Exit Do
                    Dim parts() As String = line.Split(" "c)
                    Dim verb As String = parts(0).ToUpperInvariant
                    Dim n As Integer = 0
                    ' n stays 0 when the argument is missing or not a number, and 0 is never a
                    ' live number.
                    If parts.Length > 1 Then Integer.TryParse(parts(1), n)
                    Select Case verb
                        Case "CAPA"
                            w.WriteLine("+OK")
                            w.WriteLine("USER")
                            w.WriteLine("UIDL")
                            w.WriteLine(".")
                        Case "USER"
                            ' Substring(5) skips the verb and its space; PASS compares the rest
                            ' without trimming, so the password must match exactly.
                            given = line.Substring(5).Trim
                            w.WriteLine("+OK")
                        Case "PASS"
                            If given = user AndAlso line.Substring(5) = password Then
                                authed = True
                                SyncLock box
                                    ' The copy is taken at login, so messages put in later are not
                                    ' seen by this session.
                                    msgs = New List(Of String)(box)
                                End SyncLock
                                w.WriteLine("+OK logged in")
                            Else
                                w.WriteLine("-ERR invalid login")
                            End If
                        Case "QUIT"
                            If authed Then
                                SyncLock box
                                    For Each i As Integer In deleted
                                        ' Removes by message text from the shared box, so mail put
                                        ' in during the session stays.
                                        box.Remove(msgs(i - 1))
                                    Next
                                End SyncLock
                            End If
                            w.WriteLine("+OK bye")
                            Exit Do
                        Case "NOOP"
                            w.WriteLine("+OK")
                        Case Else
                            ' Every command below needs a login; before one, the session answers
                            ' -ERR and keeps reading.
                            If Not authed Then
                                w.WriteLine("-ERR not logged in")
                                Continue Do
                            End If
                            ' Live numbers are worked out again for each command, from the
                            ' session's copy minus the marked deletions.
                            Dim live As New List(Of Integer)
                            For i As Integer = 1 To msgs.Count
                                If Not deleted.Contains(i) Then live.Add(i)
                            Next
                            Select Case verb
                                Case "STAT"
                                    ' Sizes are text lengths, which equal octets because the text
                                    ' is ASCII.
                                    w.WriteLine("+OK " & live.Count & " " & live.Sum(Function(i) msgs(i - 1).Length))
                                Case "LIST", "UIDL"
                                    If parts.Length > 1 Then
                                        ' UIDL ids are m followed by the number, so message 1 is
                                        ' m1.
                                        If live.Contains(n) Then w.WriteLine("+OK " & n & " " & If(verb = "LIST", msgs(n - 1).Length.ToString, "m" & n)) Else w.WriteLine("-ERR no such message")
                                    Else
                                        w.WriteLine("+OK")
                                        For Each i As Integer In live
                                            w.WriteLine(i & " " & If(verb = "LIST", msgs(i - 1).Length.ToString, "m" & i))
                                        Next
                                        w.WriteLine(".")
                                    End If
                                Case "RETR"
                                    If live.Contains(n) Then
                                        w.WriteLine("+OK " & msgs(n - 1).Length & " octets")
                                        ' Trailing empty lines are dropped (reverse, skip the
                                        ' blanks, reverse back) so the closing dot follows the
                                        ' last line of text; lines starting with a dot are
                                        ' stuffed.
                                        For Each l As String In msgs(n - 1).Split({vbCrLf}, StringSplitOptions.None).Reverse.SkipWhile(Function(x) x = "").Reverse
                                            w.WriteLine(If(l.StartsWith("."), "." & l, l))
                                        Next
                                        w.WriteLine(".")
                                    Else
                                        w.WriteLine("-ERR no such message")
                                    End If
                                Case "DELE"
                                    If live.Contains(n) Then
                                        ' Only marked here; the box changes at QUIT, and RSET
                                        ' clears the marks.
                                        deleted.Add(n)
                                        w.WriteLine("+OK deleted")
                                    Else
                                        w.WriteLine("-ERR no such message")
                                    End If
                                Case "RSET"
                                    deleted.Clear()
                                    w.WriteLine("+OK")
                                Case Else
                                    w.WriteLine("-ERR unknown command")
                            End Select
                    End Select
                Loop
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener ends Accept; open sessions last until their clients quit.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
