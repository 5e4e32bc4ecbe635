' Plays audio through one of two Windows Media Player controls on the main form, and can first
' route output to a named wave device. Init finds that device by matching product names reported
' through winmm and saves the current Playback registry value. It then picks the control, plays a
' start sound, waits for it to end, and restores the saved value on every exit. The other members
' act on the control that Init assigns, so they belong after it. Most ignore errors, but
' FilenameSet and mute throw when no control has been assigned.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class clsMP
    Public Declare Function waveOutGetNumDevs Lib "winmm.dll" () As Integer
    Declare Function waveOutMessage Lib "winmm.dll" (ByVal hWaveOut As Integer, ByVal msg As Integer, ByVal dw1 As Integer, ByVal dw2 As Integer) As Integer
    Public Declare Auto Function waveOutGetDevCaps Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpCaps As WAVEOUTCAPS, ByVal uSize As Integer) As Integer
    Private Const MAXPNAMELEN As Integer = 32

    ''' <summary>
    ''' Set only when a device with the requested name was found and the switch call returned
    ''' without an exception.
    ''' </summary>
    Public SoundCardName As String
    ''' <summary>
    ''' Holds the Playback value read just before switching. It stays empty when no device matched,
    ''' so RestoreSoundCard then writes nothing.
    ''' </summary>
    Public DefaultSoundCard As String

    ''' <summary>
    ''' Sequential layout with an automatic character set matches the native capabilities structure,
    ''' and the product name is a fixed 32-character buffer.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure WAVEOUTCAPS
        Public wMid As Short
        Public wPid As Short
        Public vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public szPname As String
        Public dwFormats As Integer
        Public wChannels As Short
        Public wReserved1 As Short
        Public dwSupport As Integer
    End Structure

    ''' <summary>
    ''' Holds whichever form control Init picked, and stays Nothing until Init assigns one.
    ''' </summary>
    Private WithEvents mp1 As AxWMPLib.AxWindowsMediaPlayer

    ''' <summary>
    ''' The number of wave output devices; where the system has no winmm library, the call counts as
    ''' failing and there are none, so the player keeps the default output.
    ''' </summary>
    Public Shared Function WaveOutDevs() As Integer
        Try
            Return waveOutGetNumDevs()
        Catch ex As DllNotFoundException
            Return 0
        Catch ex As EntryPointNotFoundException
            Return 0
        End Try
    End Function

    Private Sub SetSoundCard(ByVal SoundCard As String)
        ' With zero devices, which includes a missing winmm library, the loop never runs and
        ' output is left unchanged.
        Dim numdevs As Integer = WaveOutDevs()
        Dim x As Integer
        For x = 0 To numdevs - 1
            Dim wc As WAVEOUTCAPS
            wc = New WAVEOUTCAPS()
            wc.vDriverVersion = 0
            wc.wChannels = 0
            wc.wMid = 0
            wc.wPid = 0
            wc.wReserved1 = 0
            Dim ret As Integer
            Dim strsize As Integer = Len(wc)
            ' If the capabilities call fails, the search stops and neither the device nor
            ' DefaultSoundCard is changed.
            Try
                ret = waveOutGetDevCaps(x, wc, strsize + (16 * 3))
            Catch ex As Exception
                gMainForm.WriteLog("Error get information about wave devices: " & ex.Message)
                Exit For
            End Try
            ' Uses an exact, case-sensitive match on the driver-reported name, and the first
            ' matching device wins.
            If SoundCard = wc.szPname Then

                'found the sound card that the user wants for output

                Try
                    ' Saved before the switch so that the Finally block in Init can write it back.
                    DefaultSoundCard = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Multimedia\Sound Mapper", "Playback", Nothing)
                    ret = waveOutMessage(-1, 8214, x, 0) 'set soundcard for ALL processes - not just speaker, this is a drawback of the windows API
                Catch ex As Exception
                    gMainForm.WriteLog("Error setting the soundcard to " & SoundCard & " :" & ex.Message)
                    Exit For
                End Try
                SoundCardName = SoundCard
                Exit For
            End If

        Next
    End Sub

    Private Sub RestoreSoundCard()
        Try
            ' In VB, Nothing compares equal to an empty string, so this skips the write when no
            ' device was matched.
            If DefaultSoundCard <> "" Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Multimedia\Sound Mapper", "Playback", DefaultSoundCard)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Sub Init(ByVal SoundCard As String, ByVal player As PlayerToUser)
        Try
            ' The device is switched first so that the start sound plays on the chosen card.
            SetSoundCard(SoundCard)
            If player = PlayerToUser.MEDIA_PLAYER Then
                mp1 = gMainForm.AxWindowsMediaPlayer3
            ElseIf player = PlayerToUser.WAVE_PLAYER Then
                mp1 = gMainForm.AxWindowsMediaPlayer4
            Else
                gMainForm.WriteLog("Error, unsupported player passed to init")
                Exit Sub
            End If
            ' When the file is missing, the method shows a message and plays nothing, and the
            ' Finally block still runs.
            If System.IO.File.Exists(gWorkingDir & "\speaker_start.wav") = False Then
                MsgBox("File speaker_start.wav was not found in the speaker directory, audio was not initialized properly. Try re-installing the Speaker application.", MsgBoxStyle.Critical, "Error initializing audio")
            Else
                mp1.URL = gWorkingDir & "\speaker_start.wav"
                mp1.Ctlcontrols.play()
                Dim count As Integer
                ' Each pass pumps messages so the control can update playState, then sleeps 10 ms.
                ' The count ends the wait after 500 passes, or 5000 counted milliseconds, even if
                ' the sound is still playing.
                Do
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(10)
                    count += 10
                Loop While (mp1.playState = WMPLib.WMPPlayState.wmppsPlaying Or mp1.playState = WMPLib.WMPPlayState.wmppsTransitioning Or mp1.playState = WMPLib.WMPPlayState.wmppsBuffering Or mp1.playState = WMPLib.WMPPlayState.wmppsWaiting) And count < 5000

            End If
        Catch ex As Exception
            gMainForm.WriteLog("Error initializing Windows Media Player: " & ex.Message)
        Finally
            ' Runs on every exit path, including the Exit Sub for an unsupported player and any
            ' caught exception.
            RestoreSoundCard()
        End Try
    End Sub

    Sub FilenameSet(ByVal file As String)
        mp1.URL = file
    End Sub

    Function FilenameGet() As String
        ' If no control is assigned, the error is ignored and the result is Nothing.
        On Error Resume Next
        FilenameGet = mp1.URL
    End Function

    Sub Play()
        Try
            mp1.Ctlcontrols.play()
        Catch ex As Exception
            gMainForm.WriteLog("Error playing media with Media Player: " & ex.Message)
            ' The guard is needed because the exception may have come from mp1 being Nothing.
            If mp1 IsNot Nothing Then gMainForm.WriteLog("File was set to " & mp1.URL)
        End Try
    End Sub

    Sub PlayStop()
        On Error Resume Next
        mp1.Ctlcontrols.stop()
    End Sub

    Sub PlayPause()
        On Error Resume Next
        mp1.Ctlcontrols.pause()
    End Sub

    ''' <summary>
    ''' Resumes with the same call Play uses, but ignores errors without logging them.
    ''' </summary>
    Sub PlayUnPause()
        On Error Resume Next
        mp1.Ctlcontrols.play()
    End Sub

    Sub VolumeSet(ByVal volume As Integer)
        On Error Resume Next
        ' The volume is passed on unchanged with no range check here, and any error is ignored.
        mp1.settings.volume = volume
    End Sub

    Function VolumeGet() As Integer
        On Error Resume Next
        VolumeGet = mp1.settings.volume
    End Function

    ''' <summary>
    ''' Has no error handling, so it throws if Init has not assigned a control.
    ''' </summary>
    Property mute() As Boolean
        Get
            Return mp1.settings.mute
        End Get
        Set(ByVal value As Boolean)
            mp1.settings.mute = value
        End Set
    End Property

    ''' <summary>
    ''' Only the Playing state returns True. Paused, buffering, transitioning and any error all
    ''' return False.
    ''' </summary>
    Function IsPlaying() As Boolean
        On Error Resume Next
        Select Case mp1.playState
            Case WMPLib.WMPPlayState.wmppsPlaying
                IsPlaying = True
            Case WMPLib.WMPPlayState.wmppsStopped
                IsPlaying = False
            Case Else
                IsPlaying = False
        End Select

    End Function

    ''' <summary>
    ''' Init accepts only these two values. Any other value is logged, and mp1 is left unchanged.
    ''' </summary>
    Enum PlayerToUser
        MEDIA_PLAYER = 1
        WAVE_PLAYER = 2
    End Enum

End Class
