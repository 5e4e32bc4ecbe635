Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' Speech as the program joins it: the core serves its speech API (clsSpeech.InitSpeechSystem,
''' on 127.0.0.1 and a free port) and the speaker client (011_Speaker, Speaker.exe) runs as its
''' own program against it. The speaker's sound device is an ALSA device that writes what is
''' played to a file (its HOME holds the .asoundrc), and the espeak-ng it runs is a wrapper that
''' notes the text it is given and then runs the real espeak-ng.
''' </summary>
Public Class SpeechTests
    Implements IClassFixture(Of SpeechTests.SpeakerFixture)

    Friend Const USER As String = "speakertest"
    Friend Const PASSWORD As String = "speaker-pw"

    Private ReadOnly fx As SpeakerFixture

    Public Sub New(ByVal fixture As SpeakerFixture)
        fx = fixture
    End Sub

    ''' <summary>The core's speech service and one speaker logged in with the right password.</summary>
    Public Class SpeakerFixture
        Implements IDisposable

        Public ReadOnly Speaker As SpeakerProgram

        Public Sub New()
            StartCore()
            Speaker = New SpeakerProgram("speechtest", PASSWORD)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Speaker.Dispose()
            Global_Vars2.gSpeech.ShutdownSpeechRemoting()
            coreStarted = False
        End Sub
    End Class

    Private Shared coreStarted As Boolean
    Friend Shared SpeechPort As Integer

    ''' <summary>
    ''' The parts of the core that speech needs, started as SC_main starts them: the event engine,
    ''' a user of the core's own user list, the host address (the configured 127.0.0.1), and the
    ''' speech class with its remote speech service.
    ''' </summary>
    Friend Shared Sub StartCore()
        EngineHarness.StartEngine()
        If coreStarted Then Exit Sub
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        SyncLock Global_Lists.UserList.SyncRoot
            If Not Global_Lists.UserList.ContainsKey(USER) Then
                Global_Lists.UserList.Add(USER, New Users With {.username = USER, .password = PASSWORD, .Rights = Users.UserRights.vAdmin})
            End If
        End SyncLock
        Global_Vars.gNoPW192 = False
        Global_Vars.gServerAddressBind = "127.0.0.1"
        Global_Vars2.gHostIP = ""
        SpeechPort = FreePort()
        Global_Vars.gSpeechPort = SpeechPort
        Global_Vars2.gSpeech = New clsSpeech
        If Global_Vars2.gLegacyVR Is Nothing Then Global_Vars2.gLegacyVR = New clsVR("Local")
        Global_Vars2.gSpeech.InitSpeechSystem()
        Assert.Equal("127.0.0.1", Global_Vars2.gHostIP)
        coreStarted = True
    End Sub

    Friend Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub SpeakerLogsInAndSpeaksAnEventsSpeakAction()
        Dim sp As SpeakerProgram = fx.Speaker
        Assert.True(sp.WaitConnected(60), "the speaker did not log in: " & sp.Output)
        Assert.True(EngineHarness.WaitFor(Function() sp.ConnectionLight() = "green", 20), "the speaker's window does not show it connected")

        Dim say As New EvACT_SPEAK
        say.speak_string = "The front door is open"
        say.AddDestination(sp.HostInstance)
        Dim ev = EngineHarness.AddEvent("Say the door is open", {New EvTrig_MANUAL}, {say})
        Dim before As Double = sp.AudioSeconds()
        Assert.True(Trigger.TriggerEvent_local(ev.evRef))
        Assert.True(EngineHarness.WaitFor(Function() sp.SpokenText.Contains("The front door is open"), 30), "espeak-ng was not given the event's text: " & sp.SpokenText)
        Assert.True(EngineHarness.WaitFor(Function() sp.AudioSeconds() > before + 0.5, 30), "no audio was played")

        Global_Vars.hsiface.Speak("Good morning", False, sp.HostInstance)
        Assert.True(EngineHarness.WaitFor(Function() sp.SpokenText.Contains("Good morning"), 30), "espeak-ng was not given the text of hs.Speak: " & sp.SpokenText)
        Dim wav As String = sp.SaveAudio()
        Assert.True(New FileInfo(wav).Length > 22050, "the WAV holds less than half a second")
        sp.ConnectionLight() ' the window with its log of what was spoken, kept as window.png
    End Sub

    <Fact>
    Public Sub PlayWavFileIsFetchedByTheSpeakerAndPlayed()
        Dim sp As SpeakerProgram = fx.Speaker
        Assert.True(sp.WaitConnected(60), "the speaker did not log in: " & sp.Output)
        ' A wave file of the program's wave folder, named as scripts name it (found in wave\); a
        ' second of a tone in espeak-ng's format.
        Dim wave As String = Path.Combine(Global_Vars2.gExePath, "wave")
        Directory.CreateDirectory(wave)
        Dim doorbell As String = Path.Combine(wave, "doorbell.wav")
        Process.Start(New ProcessStartInfo("sox", "-n -r 22050 -b 16 -c 1 """ & doorbell & """ synth 1 sine 660") With {.UseShellExecute = False}).WaitForExit()
        Dim before As Double = sp.AudioSeconds()
        Global_Vars.hsiface.PlayWavFile("doorbell.wav", sp.HostInstance)
        ' The speaker fetches the file from the core into its cache (wave_files) and plays it.
        Dim cached As String = Path.Combine(sp.Folder, "program", "wave_files", "doorbell.wav")
        Assert.True(EngineHarness.WaitFor(Function() File.Exists(cached), 30), "the speaker did not fetch the wave file: " & sp.Output)
        Assert.Equal(File.ReadAllBytes(doorbell), File.ReadAllBytes(cached))
        Assert.True(EngineHarness.WaitFor(Function() sp.AudioSeconds() > before + 0.9, 30), "the wave file was not played")
    End Sub

    <Fact>
    Public Sub RecognisedTurnOnPhraseTurnsTheDeviceOn()
        Dim sp As SpeakerProgram = fx.Speaker
        Assert.True(sp.WaitConnected(60), "the speaker did not log in: " & sp.Output)
        Dim dv As DeviceClass = EngineHarness.AddDevice("Porch Light")
        dv.dvMISC_Set(Enums.dvMISC.AUTO_VOICE_COMMAND)
        Global_Vars.gDeviceVREx = "OK, I will {phrase}" ' the setting's default (RestoreSettings)
        ' The core asks the speaker to pass on a phrase heard there; the speaker hands it to the
        ' core's recogniser as text (RecognizeRaw), as its recognition would.
        sp.Client.Recognize("turn on porch light", sp.Instance)
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 20), "the phrase did not turn the device on")
        Assert.True(EngineHarness.WaitFor(Function() sp.SpokenText.Contains("I will turn on porch light"), 30), "the speaker did not speak the reply: " & sp.SpokenText)
    End Sub

    <Fact>
    Public Sub SpeakerWithAWrongPasswordIsRefused()
        Using sp As New SpeakerProgram("wrongpw", "not-the-password")
            Assert.True(EngineHarness.WaitFor(Function() sp.SawRefusal, 60), "the core did not refuse the speaker")
            Thread.Sleep(2000)
            Assert.False(Global_Vars2.gSpeech.REMSpeech.IsHostConnected(sp.HostName, sp.Instance))
            Assert.True(sp.ConnectionLight() = "red", "the speaker's window does not show it not connected")
        End Using
    End Sub

    ''' <summary>The JSON interface's voice request (/json?request=voicecommand) for two events and an unknown phrase.</summary>
    <Fact>
    Public Sub JsonVoiceCommandRunsOnlyItsEventAndReturnsTheAnswer()
        Dim door As DeviceClass = EngineHarness.AddDevice("Garage door")
        Dim gate As DeviceClass = EngineHarness.AddDevice("Garden gate")
        Dim evDoor = EngineHarness.AddEvent("Open the door", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(door, "On")})
        Dim evGate = EngineHarness.AddEvent("Open the gate", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(gate, "On")})
        Assert.True(Global_Vars.hsiface.EventSetVRTrigger(evDoor.evRef, "open the garage door", Enums.enumVCMDType.Equals))
        Assert.True(Global_Vars.hsiface.EventSetVRTrigger(evGate.evRef, "open the garden gate", Enums.enumVCMDType.Equals))
        Global_Vars.gEventVREx = "OK, running the event {event}" ' the setting's default (RestoreSettings)

        Dim mark As Integer = If(Global_Vars2.gLogTempData, "").Length
        Assert.Contains("running the event Open the door", WebUIJSONPage.RunVoiceCommand("open the garage door", USER))
        Assert.True(EngineHarness.WaitFor(Function() door.HSdevValue = 100, 20), "the phrase did not run its event")
        Assert.Contains("running the event Open the gate", WebUIJSONPage.RunVoiceCommand("open the garden gate", USER))
        Assert.True(EngineHarness.WaitFor(Function() gate.HSdevValue = 100, 20), "the phrase did not run its event")
        WebUIJSONPage.RunVoiceCommand("what is the weather", USER)
        Thread.Sleep(2000)
        ' each event ran once: the first phrase ran only its own, the unknown one none
        Dim ran = RegularExpressions.Regex.Matches(Global_Vars2.gLogTempData.Substring(mark), "Event Trigger ""Tests Open the (door|gate)""")
        Assert.Equal({"door", "gate"}, ran.Cast(Of RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray)
    End Sub

    ''' <summary>A voice command that begins with a month and a two-word day schedules its event on that date.</summary>
    <Fact>
    Public Sub MonthAndDayVoiceCommandSchedulesTheEventOnThatDate()
        EngineHarness.AddEvent("Water roses", {New EvTrig_MANUAL}, New EvAct_BASE() {})
        Dim target As Date = If(Now.Day <= 21, Now, Now.AddMonths(1)) ' this month or the next, so not a year ahead
        Dim verify As Boolean = Global_Vars.gVerifyDateTimeCommands
        Global_Vars.gVerifyDateTimeCommands = False
        Try
            WebUIJSONPage.RunVoiceCommand(CType(target.Month, eMonth).ToString & " twenty first run event water roses", USER)
        Finally
            Global_Vars.gVerifyDateTimeCommands = verify
        End Try
        Dim delayed = Global_Vars2.EventManager.GetEvents("All Groups", "All Types").FirstOrDefault(Function(e) e.Name.StartsWith("Water roses (Delayed Voice Action)"))
        Assert.NotNull(delayed)
        Assert.Equal(New Date(target.Year, target.Month, 21), DirectCast(delayed.Triggers.GetAll(0), EvTrig_TIME).ev_time.Date)
    End Sub

End Class

''' <summary>
''' The speaker client run as its own program (mono Speaker.exe instance) from a program folder of
''' its own: links to its build output and a Speaker.ini that points it at the core's speech port
''' with the user and password given, stored in the form the speaker stores them
''' (hex of UTF-8 with its preamble, of the "CLIENT"-marked password).
''' </summary>
Public Class SpeakerProgram
    Implements IDisposable

    Public ReadOnly Instance As String
    Public ReadOnly HostName As String = Dns.GetHostName()
    Public ReadOnly Folder As String
    Public ReadOnly Window As Rectangle
    Private ReadOnly proc As Process
    Private ReadOnly out As New StringBuilder
    Private ReadOnly logMark As Integer
    Private Shared nextLeft As Integer = 0

    Public Sub New(ByVal instance As String, ByVal password As String)
        Me.Instance = instance
        Folder = Path.Combine(Path.GetTempPath(), "h28_speaker_" & Guid.NewGuid.ToString("N"))
        Dim program As String = Path.Combine(Folder, "program")
        Dim home As String = Path.Combine(Folder, "home")
        Dim bin As String = Path.Combine(Folder, "bin")
        Directory.CreateDirectory(program)
        Directory.CreateDirectory(home)
        Directory.CreateDirectory(bin)
        For Each f As String In Directory.GetFiles(SpeakerBuild())
            File.Copy(f, Path.Combine(program, Path.GetFileName(f)))
        Next

        ' The default sound device writes what is played to audio.raw (espeak-ng: 16-bit mono, 22050 Hz).
        File.WriteAllText(Path.Combine(home, ".asoundrc"),
            "pcm.!default {" & vbLf &
            "  type file" & vbLf &
            "  slave.pcm ""null""" & vbLf &
            "  file ""|cat >> " & Path.Combine(Folder, "audio.raw") & """" & vbLf &
            "  format ""raw""" & vbLf &
            "}" & vbLf)
        ' espeak-ng: note the text given on its standard input, then speak it with the real one.
        Dim espeak As String = Path.Combine(bin, "espeak-ng")
        File.WriteAllText(espeak,
            "#!/bin/sh" & vbLf &
            "case "" $* "" in" & vbLf &
            "  *"" --stdin ""*) t=$(cat); printf '%s\n' ""$t"" >> '" & Path.Combine(Folder, "spoken.txt") & "'; printf '%s' ""$t"" | '" & RealEspeak() & "' ""$@"" ;;" & vbLf &
            "  *) exec '" & RealEspeak() & "' ""$@"" ;;" & vbLf &
            "esac" & vbLf)
        Process.Start("chmod", "+x " & espeak).WaitForExit()

        Window = New Rectangle(nextLeft, 0, 600, 407)
        nextLeft = (nextLeft + 640) Mod 1280
        Dim s As String = "[" & instance & "-Settings]" & vbLf &
            "gFirstTime=False" & vbLf &
            "gAutoConnect=True" & vbLf &
            "gAutoConnectTimeout=2" & vbLf &
            "gConnectLocal=True" & vbLf &
            "gPortNumber=" & SpeechTests.SpeechPort & vbLf &
            "gVREnabled=False" & vbLf &
            "gSpeakBalloon=False" & vbLf &
            "gStartMinimized=False" & vbLf &
            "lMainLeft=" & Window.Left & vbLf &
            "lMainTop=" & Window.Top & vbLf &
            "lMainWidth=" & Window.Width & vbLf &
            "lMainHeight=" & Window.Height & vbLf &
            "gConnectionUser=" & SpeechTests.USER & vbLf &
            "gConnectionPassword=" & StoredPassword(password) & vbLf
        File.WriteAllText(Path.Combine(program, "Speaker.ini"), s)

        logMark = If(Global_Vars2.gLogTempData, "").Length
        Global_Vars.gLogEnabled = True
        Dim psi As New ProcessStartInfo("mono", "Speaker.exe " & instance) With {
            .WorkingDirectory = program, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("PATH") = bin & ":" & Environment.GetEnvironmentVariable("PATH")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        proc = New Process With {.StartInfo = psi}
        AddHandler proc.OutputDataReceived, Sub(o, e) Add(e.Data)
        AddHandler proc.ErrorDataReceived, Sub(o, e) Add(e.Data)
        proc.Start()
        proc.BeginOutputReadLine()
        proc.BeginErrorReadLine()
        proc.StandardInput.Close()
    End Sub

    Private Sub Add(ByVal line As String)
        If line Is Nothing Then Exit Sub
        SyncLock out
            out.AppendLine(line)
        End SyncLock
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock out
                Return out.ToString
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HostInstance As String
        Get
            Return HostName & ":" & Instance
        End Get
    End Property

    ''' <summary>The stored form of a password in Speaker.ini: hex of the UTF-8 preamble and bytes of "CLIENT" &amp; password.</summary>
    Private Shared Function StoredPassword(ByVal pw As String) As String
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetPreamble.Concat(Encoding.UTF8.GetBytes("CLIENT" & pw))
            sb.Append(b.ToString("X2"))
        Next
        Return sb.ToString
    End Function

    Private Shared Function SpeakerBuild() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do While d IsNot Nothing
            Dim p As String = Path.Combine(d.FullName, "011_Speaker", "src", "bin", "Debug")
            If File.Exists(Path.Combine(p, "Speaker.exe")) Then Return p
            d = d.Parent
        Loop
        Throw New FileNotFoundException("Speaker.exe (011_Speaker's build output) was not found")
    End Function

    Private Shared Function RealEspeak() As String
        For Each p As String In Environment.GetEnvironmentVariable("PATH").Split(":"c)
            If p <> "" AndAlso File.Exists(Path.Combine(p, "espeak-ng")) Then Return Path.Combine(p, "espeak-ng")
        Next
        Throw New FileNotFoundException("espeak-ng is not installed (Debian package espeak-ng)")
    End Function

    ''' <summary>The core's side of this speaker: its entry in the host list once it has logged in.</summary>
    Public ReadOnly Property Host As RemoteHost
        Get
            For Each rh As RemoteHost In clsREMSpeech.RemoteHostsList
                If rh IsNot Nothing AndAlso rh.valid AndAlso rh.hostname = HostName.ToUpper AndAlso rh.instance = Instance.ToUpper Then Return rh
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Client As IFromSpeaker
        Get
            Return Host.client
        End Get
    End Property

    Public Function WaitConnected(ByVal seconds As Integer) As Boolean
        Return EngineHarness.WaitFor(Function() Global_Vars2.gSpeech.REMSpeech.IsHostConnected(HostName, Instance), seconds)
    End Function

    ''' <summary>The core refused this speaker's login (its log since the speaker started).</summary>
    Public ReadOnly Property SawRefusal As Boolean
        Get
            Dim s As String = If(Global_Vars2.gLogTempData, "")
            s = If(s.Length > logMark, s.Substring(logMark), "")
            Return s.Contains("Speaker host connection refused from 127.0.0.1 User: " & SpeechTests.USER)
        End Get
    End Property

    Public ReadOnly Property SpokenText As String
        Get
            Dim f As String = Path.Combine(Folder, "spoken.txt")
            Return If(File.Exists(f), File.ReadAllText(f), "")
        End Get
    End Property

    ''' <summary>Seconds of sound written to the sound device so far.</summary>
    Public Function AudioSeconds() As Double
        Dim f As String = Path.Combine(Folder, "audio.raw")
        Return If(File.Exists(f), New FileInfo(f).Length / (22050.0 * 2), 0)
    End Function

    ''' <summary>The sound played so far as a WAV file (sox), with at least one sample that is not silence.</summary>
    Public Function SaveAudio() As String
        Dim wav As String = Path.Combine(Folder, "spoken.wav")
        Dim p As Process = Process.Start(New ProcessStartInfo("sox", "-t raw -r 22050 -e signed -b 16 -c 1 """ & Path.Combine(Folder, "audio.raw") & """ """ & wav & """ stat") With {
            .UseShellExecute = False, .RedirectStandardError = True})
        Dim stat As String = p.StandardError.ReadToEnd
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Dim max As String = stat.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Maximum amplitude:"))
        Assert.True(Double.Parse(max.Split(":"c)(1).Trim, Globalization.CultureInfo.InvariantCulture) > 0.1, "the sound is silence: " & stat)
        Return wav
    End Function

    ''' <summary>
    ''' The colour of the window's connection light, the uppermost of its status lights (red.gif
    ''' and green.gif, 16x16 pictures mostly of 248,0,0 and 48,200,48): "green", "red" or "" when
    ''' none is shown. The window as captured is kept as window.png.
    ''' </summary>
    Public Function ConnectionLight() As String
        ' Other programs' windows (tests run side by side) may lie over it: raise it first.
        Dim at As System.Drawing.Point
        If Not X11Window.Raise(" - Host: " & HostInstance, at) Then Return ""
        Using bmp As New Bitmap(Window.Width, Window.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.CopyFromScreen(at, New System.Drawing.Point(0, 0), Window.Size)
            End Using
            bmp.Save(Path.Combine(Folder, "window.png"), Imaging.ImageFormat.Png)
            For y As Integer = 0 To bmp.Height - 1
                Dim red, green As Integer
                For x As Integer = 0 To bmp.Width - 1
                    Dim p As Color = bmp.GetPixel(x, y)
                    If p.R = 248 AndAlso p.G = 0 AndAlso p.B = 0 Then red += 1
                    If p.R = 48 AndAlso p.G = 200 AndAlso p.B = 48 Then green += 1
                Next
                If green >= 4 Then Return "green"
                If red >= 4 Then Return "red"
            Next
        End Using
        Return ""
    End Function

    ''' <summary>Ends the program and removes its program folder (the rest stays to be looked at).</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not proc.HasExited Then proc.Kill()
            proc.WaitForExit(10000)
            Directory.Delete(Path.Combine(Folder, "program"), True)
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>
''' The top-level windows of the X server the tests run under (DISPLAY of xvfb-run), through
''' libX11, which Mono's window toolkit needs anyway.
''' </summary>
Friend NotInheritable Class X11Window

    Private Const LibX11 As String = "libX11.so.6"

    <DllImport(LibX11)> Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XDefaultRootWindow(ByVal display As IntPtr) As IntPtr
    End Function
    <DllImport(LibX11)> Private Shared Function XQueryTree(ByVal display As IntPtr, ByVal w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As UInteger) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XFetchName(ByVal display As IntPtr, ByVal w As IntPtr, ByRef name As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XFree(ByVal data As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XRaiseWindow(ByVal display As IntPtr, ByVal w As IntPtr) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XSync(ByVal display As IntPtr, ByVal discard As Integer) As Integer
    End Function
    <DllImport(LibX11)> Private Shared Function XTranslateCoordinates(ByVal display As IntPtr, ByVal src As IntPtr, ByVal dest As IntPtr, ByVal x As Integer, ByVal y As Integer, ByRef destX As Integer, ByRef destY As Integer, ByRef child As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Raises the top-level window whose title ends with titleEnd above the others and gives its
    ''' position on the screen; False when there is no such window.
    ''' </summary>
    Public Shared Function Raise(ByVal titleEnd As String, ByRef at As System.Drawing.Point) As Boolean
        Dim d As IntPtr = XOpenDisplay(IntPtr.Zero)
        If d = IntPtr.Zero Then Return False
        Try
            Dim root As IntPtr = XDefaultRootWindow(d)
            Dim r, parent, children As IntPtr
            Dim count As UInteger
            If XQueryTree(d, root, r, parent, children, count) = 0 Then Return False
            Dim found As IntPtr = IntPtr.Zero
            Try
                For i As Integer = 0 To CInt(count) - 1
                    Dim w As IntPtr = Marshal.ReadIntPtr(children, i * IntPtr.Size)
                    Dim p As IntPtr = IntPtr.Zero
                    If XFetchName(d, w, p) <> 0 AndAlso p <> IntPtr.Zero Then
                        Dim name As String = Marshal.PtrToStringAnsi(p)
                        XFree(p)
                        If name.EndsWith(titleEnd, StringComparison.OrdinalIgnoreCase) Then found = w
                    End If
                Next
            Finally
                If children <> IntPtr.Zero Then XFree(children)
            End Try
            If found = IntPtr.Zero Then Return False
            XRaiseWindow(d, found)
            XSync(d, 0)
            Dim x, y As Integer
            Dim child As IntPtr
            XTranslateCoordinates(d, found, root, 0, 0, x, y, child)
            at = New System.Drawing.Point(x, y)
        Finally
            XCloseDisplay(d)
        End Try
        Thread.Sleep(300) ' time to draw what was covered
        Return True
    End Function

End Class
