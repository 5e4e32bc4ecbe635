' Stand-in for the USB phone-line box's audio helper (COM hsrecord2): plays WAV files to the box and
' records from it. Playing is busy for the file's length; recording writes silence (8 kHz PCM) for
' the time it ran.
Namespace hsrecord2

    Public Interface hsrecordplay
        Property InID As Short
        Property OutID As Short
        Function Init() As String
        Sub Play(ByVal fileName As String, ByVal flags As Integer)
        Sub StopPlaying()
        ReadOnly Property IsPlayingWave As Boolean
        Sub Record(ByVal fileName As String, ByVal flags As Integer, ByVal maxSeconds As Integer)
        Sub StopRecording()
        Sub Shutdown()
    End Interface

    Public Class hsrecordplayClass
        Implements hsrecordplay

        Private mPlayUntil As DateTime = DateTime.MinValue
        Private mRecording As WaveRecording

        Public Property InID As Short Implements hsrecordplay.InID
        Public Property OutID As Short Implements hsrecordplay.OutID

        ''' <summary>Returns "" (ready).</summary>
        Public Function Init() As String Implements hsrecordplay.Init
            Return ""
        End Function

        Public Sub Play(ByVal fileName As String, ByVal flags As Integer) Implements hsrecordplay.Play
            mPlayUntil = DateTime.UtcNow.AddMilliseconds(WaveFile.DurationMs(fileName))
        End Sub

        Public Sub StopPlaying() Implements hsrecordplay.StopPlaying
            mPlayUntil = DateTime.MinValue
        End Sub

        Public ReadOnly Property IsPlayingWave As Boolean Implements hsrecordplay.IsPlayingWave
            Get
                Return DateTime.UtcNow < mPlayUntil
            End Get
        End Property

        Public Sub Record(ByVal fileName As String, ByVal flags As Integer, ByVal maxSeconds As Integer) Implements hsrecordplay.Record
            StopRecording()
            mRecording = New WaveRecording(fileName, maxSeconds, "")
        End Sub

        Public Sub StopRecording() Implements hsrecordplay.StopRecording
            Dim rec As WaveRecording = mRecording
            mRecording = Nothing
            If rec IsNot Nothing Then rec.Finish()
        End Sub

        Public Sub Shutdown() Implements hsrecordplay.Shutdown
            StopPlaying()
            StopRecording()
        End Sub
    End Class

End Namespace
