' Part of the phone device stand-in: the WAV audio that the devices play to and record from the
' telephone line. Playing reads the file's header for its length; recording writes a PCM WAV file
' (8 kHz, 16 bit, mono) from the caller audio the test supplies, or silence.
Imports System.IO

Public NotInheritable Class WaveFile

    Public Const SampleRate As Integer = 8000

    Private Sub New()
    End Sub

    ''' <summary>The play time of a PCM/compressed WAV file in milliseconds (throws on a file that is not WAV).</summary>
    Public Shared Function DurationMs(ByVal path As String) As Integer
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim br As New BinaryReader(fs)
            If New String(br.ReadChars(4)) <> "RIFF" Then Throw New InvalidDataException("not a RIFF file: " & path)
            br.ReadInt32()
            If New String(br.ReadChars(4)) <> "WAVE" Then Throw New InvalidDataException("not a WAVE file: " & path)
            Dim byteRate As Integer = 0
            Do While fs.Position + 8 <= fs.Length
                Dim id As String = New String(br.ReadChars(4))
                Dim size As Integer = br.ReadInt32()
                If id = "fmt " Then
                    Dim fmt As Byte() = br.ReadBytes(size)
                    byteRate = BitConverter.ToInt32(fmt, 8)
                ElseIf id = "data" Then
                    If byteRate <= 0 Then Return 0
                    Dim dataLen As Long = Math.Min(CLng(size) And &HFFFFFFFFL, fs.Length - fs.Position)
                    Return CInt(dataLen * 1000L \ byteRate)
                Else
                    fs.Seek(size + (size And 1), SeekOrigin.Current)
                End If
            Loop
            Return 0
        End Using
    End Function

    ''' <summary>The 16-bit mono samples of a WAV file (other PCM layouts are reduced to their first channel).</summary>
    Public Shared Function ReadSamples(ByVal path As String) As Short()
        Dim bytes As Byte() = File.ReadAllBytes(path)
        Dim pos As Integer = 12
        Dim channels As Integer = 1, bits As Integer = 16
        Do While pos + 8 <= bytes.Length
            Dim id As String = System.Text.Encoding.ASCII.GetString(bytes, pos, 4)
            Dim size As Integer = BitConverter.ToInt32(bytes, pos + 4)
            If id = "fmt " Then
                channels = BitConverter.ToInt16(bytes, pos + 10)
                bits = BitConverter.ToInt16(bytes, pos + 22)
            ElseIf id = "data" Then
                Dim len As Integer = Math.Min(size, bytes.Length - pos - 8)
                Dim frame As Integer = Math.Max(1, channels * bits \ 8)
                Dim n As Integer = len \ frame
                Dim s(n - 1) As Short
                For i As Integer = 0 To n - 1
                    Dim p As Integer = pos + 8 + i * frame
                    If bits = 8 Then
                        s(i) = CShort((CInt(bytes(p)) - 128) * 256)
                    Else
                        s(i) = BitConverter.ToInt16(bytes, p)
                    End If
                Next
                Return s
            End If
            pos += 8 + size + (size And 1)
        Loop
        Return New Short() {}
    End Function

    ''' <summary>Writes a PCM WAV file (8 kHz, 16 bit, mono).</summary>
    Public Shared Sub Write(ByVal path As String, ByVal samples As Short())
        Dim dir As String = System.IO.Path.GetDirectoryName(path)
        If dir <> "" AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
            Dim bw As New BinaryWriter(fs)
            Dim dataLen As Integer = samples.Length * 2
            bw.Write(System.Text.Encoding.ASCII.GetBytes("RIFF"))
            bw.Write(36 + dataLen)
            bw.Write(System.Text.Encoding.ASCII.GetBytes("WAVEfmt "))
            bw.Write(16)
            bw.Write(CShort(1))
            bw.Write(CShort(1))
            bw.Write(SampleRate)
            bw.Write(SampleRate * 2)
            bw.Write(CShort(2))
            bw.Write(CShort(16))
            bw.Write(System.Text.Encoding.ASCII.GetBytes("data"))
            bw.Write(dataLen)
            For Each v As Short In samples
                bw.Write(v)
            Next
        End Using
    End Sub

End Class

''' <summary>
''' A recording in progress: the caller's audio (a WAV file given over the control port, else
''' silence) for as long as the recording runs, written when it ends.
''' </summary>
Public Class WaveRecording

    Private ReadOnly mPath As String
    Private ReadOnly mStarted As DateTime
    Private ReadOnly mSource As Short()
    Private ReadOnly mMaxMs As Integer

    Public Sub New(ByVal path As String, ByVal maxSeconds As Integer, ByVal sourceWave As String)
        mPath = path
        mStarted = DateTime.UtcNow
        mMaxMs = If(maxSeconds > 0, maxSeconds * 1000, 0)
        If sourceWave <> "" AndAlso File.Exists(sourceWave) Then
            mSource = WaveFile.ReadSamples(sourceWave)
        End If
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return mPath
        End Get
    End Property

    Public ReadOnly Property ElapsedMs As Integer
        Get
            Return CInt((DateTime.UtcNow - mStarted).TotalMilliseconds)
        End Get
    End Property

    Public ReadOnly Property MaxReached As Boolean
        Get
            Return mMaxMs > 0 AndAlso ElapsedMs >= mMaxMs
        End Get
    End Property

    ''' <summary>Writes the file: the supplied caller audio (whole), else silence for the time recorded.</summary>
    Public Sub Finish()
        Dim samples As Short()
        If mSource IsNot Nothing Then
            samples = mSource
        Else
            Dim ms As Integer = ElapsedMs
            If mMaxMs > 0 Then ms = Math.Min(ms, mMaxMs)
            ReDim samples(CInt(CLng(ms) * WaveFile.SampleRate \ 1000) - 1)
        End If
        WaveFile.Write(mPath, samples)
    End Sub

End Class
