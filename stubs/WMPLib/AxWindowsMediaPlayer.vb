' Stand-in for the media player ActiveX control (AxWMPLib.AxWindowsMediaPlayer) as a form hosts it:
' URL, Ctlcontrols.play/stop/pause, settings.volume/mute and playState. A file is played by sox's
' `play` (volume 0-100 given as its -v factor, pause and resume by stopping and continuing the
' process); where sox is missing, a .wav file is played by the framework's SoundPlayer.
Option Strict On

Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Namespace AxWMPLib

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly _lock As New Object
        Private _url As String = ""
        Private _state As WMPLib.WMPPlayState = WMPLib.WMPPlayState.wmppsUndefined
        Private _process As Process
        Private _soundPlayer As Media.SoundPlayer

        ''' <summary>The saved state of the ActiveX control; kept, not used.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property OcxState As AxHost.State

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property Ctlcontrols As PlayerControls

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property settings As PlayerSettings

        Public Sub New()
            Ctlcontrols = New PlayerControls(Me)
            settings = New PlayerSettings(Me)
            Me.BackColor = Color.Black
        End Sub

        ''' <summary>The file to play; setting it stops what is playing.</summary>
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property URL As String
            Get
                Return _url
            End Get
            Set(value As String)
                ' Setting URL only stops playback here, and play() must be called afterwards; the
                ' real control, with settings.autoStart at its default of true, starts playing a
                ' newly set URL at once.
                StopPlaying()
                _url = If(value, "")
            End Set
        End Property

        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property playState As WMPLib.WMPPlayState
            Get
                SyncLock _lock
                    Return _state
                End SyncLock
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub StartPlaying()
            SyncLock _lock
                If _state = WMPLib.WMPPlayState.wmppsPaused AndAlso _process IsNot Nothing Then
                    Signal(_process, "CONT")
                    _state = WMPLib.WMPPlayState.wmppsPlaying
                    Exit Sub
                End If
            End SyncLock
            StopPlaying()
            If _url = "" Then Exit Sub
            Dim file As String = _url.Replace("\"c, Path.DirectorySeparatorChar)
            Dim factor As Double = If(settings.mute, 0, settings.volume / 100.0)
            Dim psi As New ProcessStartInfo("play", "-q -V1 -v " & factor.ToString(Globalization.CultureInfo.InvariantCulture) & " """ & file & """") With {
                .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
            Dim p As Process = Nothing
            Try
                p = New Process With {.StartInfo = psi, .EnableRaisingEvents = True}
                AddHandler p.Exited, AddressOf Player_Exited
                p.Start()
                p.BeginErrorReadLine()
            Catch ex As System.ComponentModel.Win32Exception
                ' No sox here: the framework's player, for wave files only.
                p = Nothing
                If Not file.ToLower().EndsWith(".wav") Then Throw New IOException("No player for " & file & ": " & ex.Message)
                PlayWithSoundPlayer(file)
                Exit Sub
            End Try
            SyncLock _lock
                _process = p
                _state = WMPLib.WMPPlayState.wmppsPlaying
                If p.HasExited Then
                    _process = Nothing
                    _state = WMPLib.WMPPlayState.wmppsStopped
                End If
            End SyncLock
        End Sub

        Private Sub PlayWithSoundPlayer(file As String)
            Dim sp As New Media.SoundPlayer(file)
            SyncLock _lock
                _soundPlayer = sp
                _state = WMPLib.WMPPlayState.wmppsPlaying
            End SyncLock
            Dim t As New Threading.Thread(
                Sub()
                    Try
                        If Not settings.mute Then sp.PlaySync()
                    Catch ex As Exception
                        Trace.TraceWarning("AxWindowsMediaPlayer: " & ex.Message)
                    End Try
                    SyncLock _lock
                        If _soundPlayer Is sp Then
                            _soundPlayer = Nothing
                            _state = WMPLib.WMPPlayState.wmppsStopped
                        End If
                    End SyncLock
                End Sub) With {.IsBackground = True, .Name = "AxWindowsMediaPlayer"}
            t.Start()
        End Sub

        Private Sub Player_Exited(sender As Object, e As EventArgs)
            SyncLock _lock
                If _process Is sender Then
                    _process = Nothing
                    ' A file that plays to its end goes straight to stopped here; the real control
                    ' passes through wmppsMediaEnded first, a state this stub's enum does not
                    ' have.
                    _state = WMPLib.WMPPlayState.wmppsStopped
                End If
            End SyncLock
        End Sub

        Friend Sub StopPlaying()
            Dim p As Process
            Dim sp As Media.SoundPlayer
            SyncLock _lock
                p = _process
                sp = _soundPlayer
                _process = Nothing
                _soundPlayer = Nothing
                If _state <> WMPLib.WMPPlayState.wmppsUndefined Then _state = WMPLib.WMPPlayState.wmppsStopped
            End SyncLock
            If p IsNot Nothing Then
                Try
                    Signal(p, "CONT")
                    p.Kill()
                Catch ex As Exception
                End Try
            End If
            If sp IsNot Nothing Then
                Try
                    sp.Stop()
                Catch ex As Exception
                End Try
            End If
        End Sub

        Friend Sub PausePlaying()
            SyncLock _lock
                ' Pause works only on the sox process; while the SoundPlayer fallback plays, pause
                ' is ignored and the state stays playing, unlike the real control, which pauses
                ' any media.
                If _state = WMPLib.WMPPlayState.wmppsPlaying AndAlso _process IsNot Nothing Then
                    Signal(_process, "STOP")
                    _state = WMPLib.WMPPlayState.wmppsPaused
                End If
            End SyncLock
        End Sub

        ''' <summary>Muting while playing stops the sound.</summary>
        Friend Sub MuteChanged(mute As Boolean)
            ' Muting ends playback here, and unmuting later does not restart it; the real control
            ' keeps playing silently, and unmuting makes it heard again.
            If mute AndAlso playState <> WMPLib.WMPPlayState.wmppsStopped Then StopPlaying()
        End Sub

        Private Shared Sub Signal(p As Process, name As String)
            Try
                Using k As Process = Process.Start(New ProcessStartInfo("kill", "-" & name & " " & p.Id) With {.UseShellExecute = False, .CreateNoWindow = True})
                    k.WaitForExit()
                End Using
            Catch ex As Exception
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then StopPlaying()
            MyBase.Dispose(disposing)
        End Sub

        Public Class PlayerControls
            Private ReadOnly _owner As AxWindowsMediaPlayer

            Friend Sub New(owner As AxWindowsMediaPlayer)
                _owner = owner
            End Sub

            ''' <summary>Plays URL from the start, or goes on where a pause left it.</summary>
            Public Sub play()
                _owner.StartPlaying()
            End Sub

            Public Sub [stop]()
                _owner.StopPlaying()
            End Sub

            Public Sub pause()
                _owner.PausePlaying()
            End Sub
        End Class

        Public Class PlayerSettings
            Private ReadOnly _owner As AxWindowsMediaPlayer
            Private _volume As Integer = 50
            Private _mute As Boolean

            Friend Sub New(owner As AxWindowsMediaPlayer)
                _owner = owner
            End Sub

            ''' <summary>0 to 100; it applies from the next play.</summary>
            Public Property volume As Integer
                Get
                    Return _volume
                End Get
                Set(value As Integer)
                    _volume = Math.Max(0, Math.Min(100, value))
                End Set
            End Property

            Public Property mute As Boolean
                Get
                    Return _mute
                End Get
                Set(value As Boolean)
                    _mute = value
                    _owner.MuteChanged(value)
                End Set
            End Property
        End Class

    End Class

End Namespace
