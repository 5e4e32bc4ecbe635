' Stand-in for the SAPI 5 speech COM type library (SpeechLib): the text-to-speech voice.
' Speaking hands on to espeak-ng (Debian package espeak-ng), to the sound device or, through
' an SpFileStream, to a .wav file. Rate, volume and voice map onto espeak-ng's -s, -a and -v.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class SpVoice

    ''' <summary>One Speak call, with the settings of the moment it was made.</summary>
    Private Class SpeakJob
        Public Text As String
        Public IsXml As Boolean
        Public Voice As String
        Public Device As String
        Public WordsPerMinute As Integer
        Public Amplitude As Integer
        Public Stream As SpFileStream
        Public Purged As Boolean
        Public Failure As Exception
    End Class

    Private ReadOnly _lock As New Object
    Private ReadOnly _queue As New Queue(Of SpeakJob)
    Private ReadOnly _idle As New ManualResetEvent(True)
    Private ReadOnly _running As New ManualResetEvent(True)
    Private _worker As Thread
    Private _current As Process
    Private _currentJob As SpeakJob
    Private _paused As Boolean
    Private _streamNumber As Integer
    Private _rate As Integer
    Private _volume As Integer = 100
    Private _voice As ISpeechObjectToken
    Private _output As ISpeechObjectToken

    Public Property AudioOutputStream As SpFileStream

    ''' <summary>Kept for the callers; espeak-ng's output format is fixed and the file stream takes it.</summary>
    Public Property AllowAudioOutputFormatChangesOnNextSet As Boolean = True

    Public Property Voice As ISpeechObjectToken
        Get
            If _voice Is Nothing Then _voice = GetVoices("", "").Item(0)
            Return _voice
        End Get
        Set(value As ISpeechObjectToken)
            _voice = value
        End Set
    End Property

    Public Property AudioOutput As ISpeechObjectToken
        Get
            If _output Is Nothing Then _output = GetAudioOutputs("", "").Item(0)
            Return _output
        End Get
        Set(value As ISpeechObjectToken)
            _output = value
        End Set
    End Property

    ''' <summary>-10 (a third of normal speed) to 10 (three times), 0 is normal.</summary>
    Public Property Rate As Integer
        Get
            Return _rate
        End Get
        Set(value As Integer)
            If value < -10 OrElse value > 10 Then Throw New ArgumentOutOfRangeException(NameOf(Rate), value, "The rate is -10 to 10")
            _rate = value
        End Set
    End Property

    ''' <summary>0 to 100, 100 is full volume.</summary>
    Public Property Volume As Integer
        Get
            Return _volume
        End Get
        Set(value As Integer)
            If value < 0 OrElse value > 100 Then Throw New ArgumentOutOfRangeException(NameOf(Volume), value, "The volume is 0 to 100")
            _volume = value
        End Set
    End Property

    ''' <summary>Only an empty RequiredAttributes is supported: all voices are returned.</summary>
    Public Function GetVoices(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As ISpeechObjectTokens
        ' Unlike SAPI, which uses RequiredAttributes to pick voices such as Gender=Female and
        ' OptionalAttributes to order them, this stub throws on any required attribute and ignores
        ' the optional ones, so callers always get the full espeak-ng list.
        If RequiredAttributes <> "" Then Throw New NotSupportedException("Voice attribute filters are not supported")
        Return New SpObjectTokens(SpObjectTokenCategory.TokensOf("Voices"))
    End Function

    Public Function GetAudioOutputs(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As ISpeechObjectTokens
        ' This works as GetVoices does: any required attribute throws, unlike SAPI, which filters
        ' the audio outputs by it, and the optional attributes have no effect on the order.
        If RequiredAttributes <> "" Then Throw New NotSupportedException("Audio output attribute filters are not supported")
        Return New SpObjectTokens(SpObjectTokenCategory.TokensOf("AudioOutput"))
    End Function

    ''' <summary>
    ''' Queues the text for espeak-ng and returns its stream number. Without SVSFlagsAsync this
    ''' waits until it has been spoken and raises what went wrong.
    ''' </summary>
    Public Function Speak(Text As String, Optional Flags As SpeechVoiceSpeakFlags = SpeechVoiceSpeakFlags.SVSFDefault) As Integer
        ' Only the SVSFIsXML flag turns on markup here. SAPI's default flags instead detect XML
        ' from the text itself, so text that starts with a tag but is passed without that flag is
        ' read aloud literally by espeak-ng.
        Dim job As New SpeakJob With {
            .Text = If(Text, ""),
            .IsXml = (Flags And SpeechVoiceSpeakFlags.SVSFIsXML) <> 0,
            .Voice = CType(Voice, SpObjectToken).Key,
            .Stream = AudioOutputStream,
            .WordsPerMinute = CInt(Math.Min(450, Math.Max(80, 175 * Math.Pow(3, _rate / 10)))),
            .Amplitude = _volume}
        Dim device As String = CType(AudioOutput, SpObjectToken).Key
        job.Device = If(device = "default", "", device)

        SyncLock _lock
            If (Flags And SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak) <> 0 Then
                _queue.Clear()
                If _current IsNot Nothing Then
                    _currentJob.Purged = True
                    Try
                        _current.Kill()
                    Catch ex As Exception
                    End Try
                End If
            End If
            _queue.Enqueue(job)
            _streamNumber += 1
            _idle.Reset()
            If _worker Is Nothing Then
                _worker = New Thread(AddressOf Work) With {.IsBackground = True, .Name = "SpVoice"}
                _worker.Start()
            End If
        End SyncLock

        If (Flags And SpeechVoiceSpeakFlags.SVSFlagsAsync) = 0 Then
            WaitUntilDone(Timeout.Infinite)
            If job.Failure IsNot Nothing Then Throw job.Failure
        End If
        Return _streamNumber
    End Function

    ''' <summary>True once everything queued has been spoken, False if msTimeout ran out first.</summary>
    Public Function WaitUntilDone(msTimeout As Integer) As Boolean
        Return _idle.WaitOne(msTimeout)
    End Function

    Public Sub Pause()
        SyncLock _lock
            If _paused Then Exit Sub
            _paused = True
            _running.Reset()
            If _current IsNot Nothing Then Signal(_current, "STOP")
        End SyncLock
    End Sub

    Public Sub [Resume]()
        SyncLock _lock
            If Not _paused Then Exit Sub
            _paused = False
            If _current IsNot Nothing Then Signal(_current, "CONT")
            _running.Set()
        End SyncLock
    End Sub

    Private Shared Sub Signal(p As Process, name As String)
        Try
            Using k As Process = Process.Start(New ProcessStartInfo("kill", "-" & name & " " & p.Id) With {.UseShellExecute = False, .CreateNoWindow = True})
                k.WaitForExit()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Work()
        Do
            _running.WaitOne()
            Dim job As SpeakJob
            SyncLock _lock
                If _queue.Count = 0 Then
                    _worker = Nothing
                    _idle.Set()
                    Exit Sub
                End If
                job = _queue.Dequeue()
            End SyncLock
            Try
                Render(job)
            Catch ex As Exception
                job.Failure = ex
                Trace.TraceWarning("SpVoice: " & ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Render(job As SpeakJob)
        Dim text As String = job.Text
        Dim args As New StringBuilder("--stdin -b 1")
        args.Append(" -v ").Append(job.Voice)
        args.Append(" -s ").Append(job.WordsPerMinute)
        args.Append(" -a ").Append(job.Amplitude)
        If job.IsXml Then
            ' espeak-ng reads SSML; the one SAPI tag the callers send, Silence, becomes a break.
            args.Append(" -m")
            text = Regex.Replace(text, "<silence\s+msec\s*=\s*[""']?(\d+)[""']?\s*/>", "<break time=""$1ms""/>", RegexOptions.IgnoreCase)
        End If
        Dim wav As String = Nothing
        If job.Stream IsNot Nothing Then
            wav = Path.GetTempFileName()
            args.Append(" -w """).Append(wav).Append("""")
        ElseIf job.Device <> "" Then
            args.Append(" -d """).Append(job.Device).Append("""")
        End If

        Try
            Dim psi As New ProcessStartInfo("espeak-ng", args.ToString()) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True, .CreateNoWindow = True}
            Dim p As Process = Process.Start(psi)
            SyncLock _lock
                _current = p
                _currentJob = job
                If _paused Then Signal(p, "STOP")
            End SyncLock
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            p.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
            p.StandardInput.Close()
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            SyncLock _lock
                _current = Nothing
                _currentJob = Nothing
            End SyncLock
            If job.Purged Then Exit Sub
            If p.ExitCode <> 0 Then Throw New IOException("espeak-ng failed: " & errors.Trim())
            p.Dispose()
            If wav IsNot Nothing Then job.Stream.AppendWave(File.ReadAllBytes(wav))
        Finally
            If wav IsNot Nothing Then File.Delete(wav)
        End Try
    End Sub
End Class
