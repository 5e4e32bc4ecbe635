Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels

''' <summary>
''' The program folder beside the tests: its settings, logs and the programs run from it.
''' </summary>
Public NotInheritable Class ProgramFolder

    Public Shared ReadOnly Dir As String = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory)

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Writes Config/settings.ini: the web server on a free loopback port, no splash, no browser at
    ''' start, the Sentry on (checking 127.0.0.1 every 2 s). Returns the web server's port.
    ''' </summary>
    Public Shared Function WriteSettings() As Integer
        Dim port As Integer = FreePort()
        Directory.CreateDirectory(Path.Combine(Dir, "Config"))
        File.WriteAllText(Path.Combine(Dir, "Config", "settings.ini"),
                          "[Settings]" & vbCrLf &
                          "gWebSvrPort=" & port.ToString & vbCrLf &
                          "gServerAddressBind=127.0.0.1" & vbCrLf &
                          "DisableSplash=True" & vbCrLf &
                          "gLaunchWebStartup=False" & vbCrLf &
                          "gSWWatchdogEnabled=True" & vbCrLf &
                          "SentryIP=127.0.0.1" & vbCrLf &
                          "SentryCheckInterval=2" & vbCrLf)
        For Each f As String In {Path.Combine(Dir, "Logs", "BravoBex.log"), Path.Combine(Dir, "hs_sentry.log")}
            If File.Exists(f) Then File.Delete(f)
        Next
        Return port
    End Function

    ''' <summary>
    ''' The program's log file (Logs/BravoBex.log), "" while there is none.
    ''' </summary>
    Public Shared Function ProgramLog() As String
        Return ReadShared(Path.Combine(Dir, "Logs", "BravoBex.log"))
    End Function

    Public Shared Function ReadShared(ByVal file As String) As String
        Try
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sr As New StreamReader(fs)
                    Return sr.ReadToEnd
                End Using
            End Using
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Starts a program of the folder with mono (paths as the program writes them need MONO_IOMAP).
    ''' </summary>
    Public Shared Function Run(ByVal exe As String, Optional ByVal launcher As String = "mono", Optional ByVal extraArgs As String = "") As Process
        Dim psi As New ProcessStartInfo(launcher, (extraArgs & " " & exe).Trim) With {
            .WorkingDirectory = Dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Waits until the condition holds or the time is up; True when it held.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return condition()
    End Function

    ''' <summary>
    ''' True when the web server at the port answers an HTTP request (any status).
    ''' </summary>
    Public Shared Function WebServerAnswers(ByVal port As Integer) As Boolean
        Try
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create("http://127.0.0.1:" & port.ToString & "/"), HttpWebRequest)
            req.Timeout = 5000
            Using resp As WebResponse = req.GetResponse()
                Return True
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The processes of a program (by process name) started since the given time.
    ''' </summary>
    Public Shared Function StartedSince(ByVal name As String, ByVal since As Date) As List(Of Process)
        Dim l As New List(Of Process)
        For Each p As Process In Process.GetProcessesByName(name)
            Try
                If p.StartTime >= since.AddSeconds(-1) Then l.Add(p)
            Catch ex As Exception
            End Try
        Next
        Return l
    End Function

    Private Shared _channel As IChannel

    ''' <summary>
    ''' The core's application interface over its client link (gtcp://127.0.0.1:8737/hs_server.rem).
    ''' </summary>
    Public Shared Function CoreInterface() As HomeSeerAPI.IHSApplication
        If _channel Is Nothing Then
            _channel = New Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel(New Hashtable From {{"name", "tests"}}, Nothing, Nothing)
            ChannelServices.RegisterChannel(_channel, False)
        End If
        Return DirectCast(Activator.GetObject(GetType(HomeSeerAPI.IHSApplication), "gtcp://127.0.0.1:8737/hs_server.rem"), HomeSeerAPI.IHSApplication)
    End Function

End Class
