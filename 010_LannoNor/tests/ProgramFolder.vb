Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The program folder beside the tests (LannoNor's output is copied here: LannoNor.exe,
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
    ''' The processes running a program of this folder (by the program's path on their command line),
    ''' i.e. the ones this folder's programs started, such as the Sentry the core starts.
    ''' </summary>
    Public Shared Function ProcessesOf(ByVal exe As String) As List(Of Integer)
        Dim full As String = Path.Combine(Dir, exe)
        Dim l As New List(Of Integer)
        For Each d As String In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(d), pid) Then Continue For
            Try
                If File.ReadAllText(Path.Combine(d, "cmdline")).Split(ChrW(0)).Contains(full) Then l.Add(pid)
            Catch ex As Exception
            End Try
        Next
        Return l
    End Function

    Public Shared Function IsRunning(ByVal pid As Integer) As Boolean
        Try
            Return Not Process.GetProcessById(pid).HasExited
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>Ends the given process and the programs of this folder that are still running (the tests' own).</summary>
    Public Shared Sub EndOwn(ByVal p As Process)
        Try
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill()
        Catch ex As Exception
        End Try
        For Each exe As String In {"LannoNor.exe", "HS2Sentry.exe", "TalteLix.exe"}
            For Each pid As Integer In ProcessesOf(exe)
                Try
                    Process.GetProcessById(pid).Kill()
                Catch ex As Exception
                End Try
            Next
        Next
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

    ''' <summary>File, Exit of the main window (the menu's last item).</summary>
    Public Shared Function ChooseFileExit() As Boolean
        Return X11.ChooseMenuItem("BravoBex - ", New Point(25, 13), 1)
    End Function

End Class
