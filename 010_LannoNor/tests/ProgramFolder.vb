Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

''' <summary>
''' The program folder beside the tests (LannoNor's output is copied here: BravoBex.exe,
''' Scheduler.dll, HS2Sentry.exe, TalteLix.exe, html/, scripts/ ...): its settings, its logs, and the
''' programs run from it. Every program is started with a stand-in "reboot" first on its PATH, so
''' the Sentry can never restart the machine; the tests end only the processes they started.
''' </summary>
Public NotInheritable Class ProgramFolder

    ''' <summary>The folder itself (the application base, without its trailing separator).</summary>
    Public Shared ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

    ''' <summary>A folder holding only the stand-in "reboot", which records its calls in RebootMarker.</summary>
    Public Shared ReadOnly StandInDir As String = Path.Combine(Dir, "standin")
    Public Shared ReadOnly RebootMarker As String = Path.Combine(StandInDir, "reboot_was_called")

    Shared Sub New()
        Directory.CreateDirectory(StandInDir)
        Dim fake As String = Path.Combine(StandInDir, "reboot")
        File.WriteAllText(fake, "#!/bin/sh" & vbLf & "echo ""$@"" >> '" & RebootMarker & "'" & vbLf)
        Process.Start("chmod", "+x '" & fake & "'").WaitForExit()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Writes Config/settings.ini: the web server on a free port of 127.0.0.1, no splash, no browser
    ''' at start; with sentry, the Sentry on, checking 127.0.0.1 every 2 s. Clears the logs of an
    ''' earlier run. Returns the web server's port.
    ''' </summary>
    Public Shared Function WriteSettings(Optional ByVal sentry As Boolean = False) As Integer
        Dim port As Integer = FreePort()
        Directory.CreateDirectory(Path.Combine(Dir, "Config"))
        File.WriteAllText(Path.Combine(Dir, "Config", "settings.ini"),
                          "[Settings]" & vbCrLf &
                          "gWebSvrPort=" & port.ToString & vbCrLf &
                          "gServerAddressBind=127.0.0.1" & vbCrLf &
                          "DisableSplash=True" & vbCrLf &
                          "gLaunchWebStartup=False" & vbCrLf &
                          "gSWWatchdogEnabled=" & sentry.ToString & vbCrLf &
                          "SentryIP=127.0.0.1" & vbCrLf &
                          "SentryCheckInterval=2" & vbCrLf)
        For Each f As String In {Path.Combine(Dir, "Logs", "BravoBex.log"), Path.Combine(Dir, "hs_sentry.log"), RebootMarker}
            If File.Exists(f) Then File.Delete(f)
        Next
        Return port
    End Function

    ''' <summary>The program's log file (Logs/BravoBex.log), "" while there is none.</summary>
    Public Shared Function ProgramLog() As String
        Return ReadShared(Path.Combine(Dir, "Logs", "BravoBex.log"))
    End Function

    ''' <summary>The Sentry's log (hs_sentry.log), "" while there is none.</summary>
    Public Shared Function SentryLog() As String
        Return ReadShared(Path.Combine(Dir, "hs_sentry.log"))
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
    ''' Starts a program of the folder with mono (or another launcher such as mono-service), in the
    ''' folder, with the stand-in reboot first on its PATH.
    ''' </summary>
    Public Shared Function Run(ByVal exe As String, Optional ByVal launcher As String = "mono", Optional ByVal extraArgs As String = "") As Process
        Dim psi As New ProcessStartInfo(launcher, (extraArgs & " " & Path.Combine(Dir, exe)).Trim) With {
            .WorkingDirectory = Dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("PATH") = StandInDir & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        Return Process.Start(psi)
    End Function

    ''' <summary>Waits until the condition holds or the time is up; True when it held.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(250)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return condition()
    End Function

    ''' <summary>True when the web server at the port of 127.0.0.1 answers an HTTP request (any status).</summary>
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
    ''' The processes that the process root started (and theirs in turn) running a program of this
    ''' folder (by the program's path on their command line), such as the Sentry the core starts.
    ''' </summary>
    Public Shared Function ProcessesOf(ByVal exe As String, ByVal root As Integer) As List(Of Integer)
        Dim full As String = Path.Combine(Dir, exe)
        Dim l As New List(Of Integer)
        For Each pid As Integer In WithDescendants(root)
            Try
                If File.ReadAllText("/proc/" & pid.ToString & "/cmdline").Split(ChrW(0)).Contains(full) Then l.Add(pid)
            Catch ex As Exception
            End Try
        Next
        Return l
    End Function

    ''' <summary>The process and the processes it started, and theirs in turn (the parent in /proc/pid/stat).</summary>
    Public Shared Function WithDescendants(ByVal root As Integer) As List(Of Integer)
        Dim parentOf As New Dictionary(Of Integer, Integer)
        For Each d As String In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(d), pid) Then Continue For
            Try
                Dim stat As String = File.ReadAllText(Path.Combine(d, "stat"))
                parentOf(pid) = Integer.Parse(stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1))
            Catch ex As Exception
            End Try
        Next
        Dim l As New List(Of Integer) From {root}
        Dim i As Integer = 0
        Do While i < l.Count
            l.AddRange(parentOf.Where(Function(kv) kv.Value = l(i) AndAlso Not l.Contains(kv.Key)).Select(Function(kv) kv.Key).ToList)
            i += 1
        Loop
        Return l
    End Function

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function readlink(ByVal path As String, ByVal buf() As Byte, ByVal size As Integer) As Integer
    End Function

    ''' <summary>The TCP ports the processes listen on: their sockets (/proc/pid/fd) among the listening ones of /proc/net/tcp and tcp6.</summary>
    Public Shared Function ListeningPorts(ByVal pids As IEnumerable(Of Integer)) As List(Of Integer)
        Dim sockets As New HashSet(Of String)
        Dim buf(255) As Byte
        For Each pid As Integer In pids
            Try
                For Each fd As String In Directory.GetFiles("/proc/" & pid.ToString & "/fd")
                    Dim n As Integer = readlink(fd, buf, buf.Length)
                    Dim link As String = If(n > 0, System.Text.Encoding.ASCII.GetString(buf, 0, n), "")
                    If link.StartsWith("socket:[") Then sockets.Add(link.Substring(8).TrimEnd("]"c))
                Next
            Catch ex As Exception
            End Try
        Next
        Dim ports As New List(Of Integer)
        For Each table As String In {"/proc/net/tcp", "/proc/net/tcp6"}
            If Not File.Exists(table) Then Continue For
            For Each line As String In File.ReadAllLines(table).Skip(1)
                ' sl, local address:port (hex), remote address, state (0A: listening), ..., inode (10th field)
                Dim f() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length > 9 AndAlso f(3) = "0A" AndAlso sockets.Contains(f(9)) Then ports.Add(Convert.ToInt32(f(1).Split(":"c)(1), 16))
            Next
        Next
        Return ports
    End Function

    Public Shared Function PortIsFree(ByVal port As Integer) As Boolean
        Try
            Dim l As New TcpListener(IPAddress.Any, port)
            l.Start()
            l.Stop()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Shared Function IsRunning(ByVal pid As Integer) As Boolean
        Try
            Return Not Process.GetProcessById(pid).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ends the processes the test started (by PID; 0 for none) with the programs they started in
    ''' turn (such as the Sentry), and waits until they are gone and the ports they listened on are
    ''' free again, so that the next test starts on a clean machine.
    ''' </summary>
    Public Shared Sub EndStarted(ParamArray roots() As Integer)
        Dim pids As New List(Of Integer)
        For Each root As Integer In roots
            If root > 0 Then pids.AddRange(WithDescendants(root))
        Next
        Dim ports As List(Of Integer) = ListeningPorts(pids)
        For Each pid As Integer In pids
            Try
                Process.GetProcessById(pid).Kill()
            Catch ex As Exception
            End Try
        Next
        WaitFor(Function() Not pids.Any(AddressOf IsRunning), 30)
        WaitFor(Function() ports.All(AddressOf PortIsFree), 30)
    End Sub

    ''' <summary>A picture of the whole screen, saved in the folder under the given name; returns its path.</summary>
    Public Shared Function Screenshot(ByVal name As String) As String
        Dim file As String = Path.Combine(Dir, name)
        Dim size As Size = Windows.Forms.Screen.PrimaryScreen.Bounds.Size
        Using bmp As New Bitmap(size.Width, size.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(0, 0, 0, 0, size)
            End Using
            bmp.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    ''' <summary>
    ''' File, Exit of the main window (the menu's last item), chosen again (three times at most)
    ''' until done holds within 20 s: the window enables its menus only once it has handled the end
    ''' of start-up, and takes a click only when it is not busy.
    ''' </summary>
    Public Shared Function ChooseFileExit(ByVal done As Func(Of Boolean)) As Boolean
        For attempt As Integer = 1 To 3
            If X11.ChooseMenuItem("BravoBex - ", New Point(25, 13), 1) AndAlso WaitFor(done, 20) Then Return True
            If done() Then Return True
        Next
        Return False
    End Function

End Class
