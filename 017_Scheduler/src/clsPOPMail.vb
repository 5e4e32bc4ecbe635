Imports System.Threading
Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit

''' <summary>
''' The e-mail receiver: created at start-up (SC_main) and started by InitPOPClient when checking
''' for mail is enabled. Its thread logs in to the POP server of the settings (gPOPServer, gPOPPort,
''' gPOPUseSSL, gPOPUsername, gPOPPassword) every gPOPCheckTime minutes, hands each message to the
''' event engine (Trigger.HandlePOP) and removes it from the server, so a message fires its
''' triggers once. The POP client is MailKit's.
''' </summary>
Friend Class clsPOPMail

    Public PopThread As Thread
    ''' <summary>
    ''' The Outlook (MAPI) helper form. MAPI mail cannot be read here, so it is never opened and stays
    ''' Nothing; shutdown only ends the helper process when it is set.
    ''' </summary>
    Public mapi_form As Object = Nothing

    Private MREV_Check As New ManualResetEvent(False)
    Private mStop As Boolean = False

    ''' <summary>
    ''' (Re)starts the checker with the current settings: a running checker is stopped first, and a
    ''' new one is started only when checking for mail is enabled and a POP server is set.
    ''' </summary>
    Public Sub InitPOPClient()
        Try
            ShutdownPOPClient()

            If gUseOutlook = 1 Then
                WriteMon("Warning", "Reading e-mail through MAPI is not available, the POP settings are used.", "", 0, "BravoBex", 0, True)
            End If
            If Not gPOPCheckForMail Then Exit Sub
            If gPOPServer Is Nothing OrElse gPOPServer.Trim = "" Then
                WriteMon("Warning", "E-mail checking is enabled but no POP server is set.", "", 0, "BravoBex", 0, True)
                Exit Sub
            End If

            mStop = False
            MREV_Check.Reset()
            PopThread = New Thread(New ThreadStart(AddressOf PopThreadProc))
            PopThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_E-Mail Receiver"
            PopThread.IsBackground = True
            PopThread.Start()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the e-mail receiver: " & ex.Message, "", 0, "BravoBex", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the checker and waits up to 10 seconds for a check in progress to end.
    ''' </summary>
    Public Sub ShutdownPOPClient()
        Try
            mStop = True
            MREV_Check.Set()
            If PopThread IsNot Nothing Then
                If PopThread.IsAlive Then PopThread.Join(10000)
            End If
            PopThread = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PopThreadProc()
        Dim minutes As Integer
        While True
            If gInShutDown Or mStop Then Exit While
            CheckMail()
            minutes = gPOPCheckTime
            If minutes < 1 Then minutes = 1
            Try
                ' Set by ShutdownPOPClient, so a stop does not wait for the interval to pass.
                MREV_Check.WaitOne(minutes * 60000)
            Catch ex As Exception
            End Try
        End While
    End Sub

    ''' <summary>
    ''' One visit to the POP server: every message waiting there is handed to the event engine and
    ''' then deleted. Returns the number of messages handed on, or -1 when the server could not be
    ''' read (the error is logged).
    ''' </summary>
    Public Function CheckMail() As Integer
        Dim n As Integer = 0
        Try
            Using client As New Pop3Client
                Dim sso As SecureSocketOptions = SecureSocketOptions.None
                If gPOPUseSSL Then
                    If gPOPPort = 995 Then sso = SecureSocketOptions.SslOnConnect Else sso = SecureSocketOptions.StartTls
                End If
                client.Connect(gPOPServer.Trim, gPOPPort, sso)
                client.Authenticate(gPOPUsername, gPOPPassword)
                For i As Integer = 0 To client.Count - 1
                    Dim msg As MimeMessage = client.GetMessage(i)
                    Dim m1 As eMailEntry = MakeEntry(msg)
                    WriteMon("email", "Received email from " & m1.FromAddress & " Subject: " & m1.Subject, "", 0, "BravoBex", 0, True)
                    Trigger.HandlePOP(m1)
                    client.DeleteMessage(i)
                    n += 1
                Next
                ' Deletions take effect when the session ends with QUIT.
                client.Disconnect(True)
            End Using
        Catch ex As Exception
            WriteMon("Error", "Exception checking email on " & gPOPServer & ":" & gPOPPort.ToString & " = " & ex.Message, "", 0, "BravoBex", 0, True)
            Return -1
        End Try
        Return n
    End Function

    ''' <summary>
    ''' The received message as the event engine takes it. The body is the plain-text part, or the
    ''' HTML part when the message has no text part, its lines ended by CR LF as the e-mail command splits them.
    ''' </summary>
    Private Function MakeEntry(ByVal msg As MimeMessage) As eMailEntry
        Dim m1 As New eMailEntry
        Dim addrs As New List(Of String)

        For Each mb As MailboxAddress In msg.From.Mailboxes
            addrs.Add(mb.Address)
        Next
        m1.FromAddress = String.Join(";", addrs)
        addrs.Clear()
        For Each mb As MailboxAddress In msg.To.Mailboxes
            addrs.Add(mb.Address)
        Next
        m1.ToAddress = String.Join(";", addrs)
        If msg.Subject IsNot Nothing Then m1.Subject = msg.Subject
        If msg.TextBody IsNot Nothing Then
            m1.Body = msg.TextBody
        ElseIf msg.HtmlBody IsNot Nothing Then
            m1.Body = msg.HtmlBody
        End If
        m1.Body = m1.Body.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        If msg.Date = DateTimeOffset.MinValue Then
            m1.Received = Now
        Else
            m1.Received = msg.Date.LocalDateTime
        End If
        Return m1
    End Function

End Class
