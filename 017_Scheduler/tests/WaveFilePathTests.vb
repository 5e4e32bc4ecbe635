Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' The path that hs.PlayWavFile and the speech service look up a wave file by (GetWaveFilePath).
''' </summary>
Public Class WaveFilePathTests

    <Fact>
    Public Sub FullLinuxPathIsTakenAsItIs()
        EngineHarness.StartEngine()
        Dim wav As String = Path.Combine(Path.GetTempPath(), "h31_chime_" & Guid.NewGuid.ToString("N") & ".wav")
        File.WriteAllBytes(wav, New Byte() {82, 73, 70, 70})
        Try
            Dim found As String = Global_Utils.GetWaveFilePath(wav)
            Assert.NotEqual("", found)
            Assert.True(File.Exists(found), found)
            Assert.Equal(File.ReadAllBytes(wav), File.ReadAllBytes(found))
        Finally
            File.Delete(wav)
        End Try
    End Sub

End Class
