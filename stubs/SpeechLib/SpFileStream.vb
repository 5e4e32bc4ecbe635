' Stand-in for the SAPI 5 speech COM type library (SpeechLib): a .wav file stream that a voice
' speaks into. The voice hands it the WAV that espeak-ng wrote; the samples are appended and the
' RIFF header is written when the stream is closed.
Imports System.IO
Imports System.Text

Public Class SpFileStream

    Private ReadOnly _lock As New Object
    Private _file As FileStream
    Private _format As Byte()
    Private _dataLength As Long

    Public Sub Open(FileName As String, Optional FileMode As SpeechStreamFileMode = SpeechStreamFileMode.SSFMCreateForWrite, Optional DoEvents As Boolean = False)
        SyncLock _lock
            If _file IsNot Nothing Then Close()
            _file = New FileStream(FileName, IO.FileMode.Create, FileAccess.Write)
            _file.Write(New Byte(43) {}, 0, 44) ' room for the header
            _format = Nothing
            _dataLength = 0
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock _lock
            If _file Is Nothing Then Exit Sub
            ' espeak-ng writes 16-bit mono PCM at 22050 Hz; that is the format of a stream
            ' closed before anything was spoken into it.
            Dim fmt As Byte() = If(_format, MakeFormat(22050, 1, 16))
            _file.Seek(0, SeekOrigin.Begin)
            Dim w As New BinaryWriter(_file)
            w.Write(Encoding.ASCII.GetBytes("RIFF"))
            w.Write(CInt(4 + 8 + fmt.Length + 8 + _dataLength))
            w.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            w.Write(fmt.Length)
            w.Write(fmt)
            w.Write(Encoding.ASCII.GetBytes("data"))
            w.Write(CInt(_dataLength))
            w.Flush()
            _file.Close()
            _file = Nothing
        End SyncLock
    End Sub

    ''' <summary>Appends the samples of a whole WAV file; the first one sets the format.</summary>
    Friend Sub AppendWave(wav As Byte())
        SyncLock _lock
            If _file Is Nothing Then Throw New InvalidOperationException("The file stream is not open")
            Dim pos As Integer = 12 ' past "RIFF", size, "WAVE"
            Do While pos + 8 <= wav.Length
                Dim id As String = Encoding.ASCII.GetString(wav, pos, 4)
                Dim size As Integer = BitConverter.ToInt32(wav, pos + 4)
                If id = "fmt " AndAlso _format Is Nothing Then
                    _format = New Byte(size - 1) {}
                    Array.Copy(wav, pos + 8, _format, 0, size)
                ElseIf id = "data" Then
                    ' A header written while streaming may carry no true size: take what is there.
                    Dim count As Integer = Math.Min(size, wav.Length - pos - 8)
                    If count < 0 Then count = wav.Length - pos - 8
                    _file.Seek(0, SeekOrigin.End)
                    _file.Write(wav, pos + 8, count)
                    _dataLength += count
                    Exit Sub
                End If
                pos += 8 + size + (size And 1)
            Loop
            Throw New InvalidDataException("espeak-ng wrote no WAV data")
        End SyncLock
    End Sub

    Private Shared Function MakeFormat(rate As Integer, channels As Short, bits As Short) As Byte()
        Using m As New MemoryStream, w As New BinaryWriter(m)
            w.Write(CShort(1)) ' PCM
            w.Write(channels)
            w.Write(rate)
            w.Write(CInt(rate * channels * bits \ 8))
            w.Write(CShort(channels * bits \ 8))
            w.Write(bits)
            w.Flush()
            Return m.ToArray()
        End Using
    End Function
End Class
