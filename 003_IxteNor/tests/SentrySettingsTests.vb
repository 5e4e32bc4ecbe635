' Tests CiniFile reading and writing against temporary INI files, and how Sentry takes its check
' interval from Config/settings.ini beside the test binaries. ConfigDir is shared by every part of
' this class that writes that settings file.
Imports System.IO
Imports Xunit

Public Class SentrySettingsTests

    ''' <summary>
    ''' BaseDirectory ends in a separator, so GetDirectoryName returns the base folder itself and
    ''' Config sits directly inside it.
    ''' </summary>
    Private Shared ReadOnly ConfigDir As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "Config")

    <Fact>
    Public Sub SettingWrittenIsReadBackThroughAnotherInstance()
        Dim iniPath As String = Path.Combine(Path.GetTempPath(), "cini_" & Guid.NewGuid.ToString("N") & ".ini")
        Dim writer As New CiniFile With {.INIFile = iniPath}
        writer.WriteFile("Settings", "gWebSvrPort", "8123")
        Dim reader As New CiniFile With {.INIFile = iniPath}
        ' The reader asks with a different case for both section and key, so lookups must ignore
        ' case; a missing key reads as an empty string.
        Assert.Equal("8123", reader.GetFile("settings", "GWEBSVRPORT"))
        Assert.Equal("", reader.GetFile("Settings", "NoSuchKey"))
        File.Delete(iniPath)
    End Sub

    <Fact>
    Public Sub ARepeatedSectionHeaderKeepsTheSectionsAfterIt()
        Dim iniPath As String = Path.Combine(Path.GetTempPath(), "cini_" & Guid.NewGuid.ToString("N") & ".ini")
        ' The file has "[Settings]" twice, with b=2 under the second header and [Other] after it;
        ' adding d must keep all of these.
        File.WriteAllText(iniPath, "[Settings]" & vbCrLf & "a=1" & vbCrLf & "[Settings]" & vbCrLf & "b=2" & vbCrLf & "[Other]" & vbCrLf & "c=3" & vbCrLf)
        Dim ini As New CiniFile With {.INIFile = iniPath}
        ini.WriteFile("Settings", "d", "4")
        Dim text As String = File.ReadAllText(iniPath)
        Assert.Contains("b=2", text)
        Assert.Contains("[Other]" & vbCrLf & "c=3", text)
        File.Delete(iniPath)
    End Sub

    <Fact>
    Public Sub SentryReadsItsIntervalOrTheDefault()
        Directory.CreateDirectory(ConfigDir)
        Dim settingsPath As String = Path.Combine(ConfigDir, "settings.ini")
        ' Only the section header is written, so no SentryCheckInterval key exists and Init must
        ' fall back to 20.
        File.WriteAllText(settingsPath, "[Settings]" & vbCrLf)
        Dim sn As New Sentry()
        sn.Init()
        Assert.Equal(20, sn.CheckInterval)
        Dim ini As New CiniFile With {.INIFile = settingsPath}
        ini.WriteFile("Settings", "SentryCheckInterval", "45")
        ' Init is not called again, so the test expects CheckInterval to reflect the value written
        ' to the file after Init.
        Assert.Equal(45, sn.CheckInterval)
    End Sub

End Class
