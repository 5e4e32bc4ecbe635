' Checks that the energy-monitor plug-in runs inside a core fixture: it is among the found and
' running plug-ins, it creates 74 devices, and packets from the sender change those devices'
' values. The "ecm core" collection gives every test the same fixture, so device values left by
' one test are still there in the next. Packets arrive asynchronously, so the assertions poll with
' WaitFor instead of reading a value once.
Imports Xunit

''' <summary>
''' The energy-monitor plug-in in the core: found in the program folder and started (it is enabled
''' in settings.ini), its devices created, and the energy-monitor stand-in's packets moving them.
''' </summary>
<Collection("ecm core")>
Public Class PluginTests

    Private ReadOnly F As EcmCoreFixture

    Public Sub New(ByVal fixture As EcmCoreFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub TheCoreListsItsPlugins()
        Assert.Contains("tenHsEcm12xx", F.Host.PluginsFound)
        Assert.Contains("tenHsEcm12xx:", F.Host.PluginsRunning)
    End Sub

    <Fact>
    Public Sub ThePluginIsStartedAndCreatesItsDevices()
        Dim devices() As String = F.Host.DevicesOf("tenHsEcm12xx")
        Assert.Equal(74, devices.Length)
        Assert.Contains("tenHsEcm12xx Ch1 Watts", devices)
        Assert.Contains("tenHsEcm12xx AC Volts ECM 1", devices)
        Assert.Contains("tenHsEcm12xx Dropped Packets", devices)
    End Sub

    <Fact>
    Public Sub TheMonitorsPacketsMoveTheWattsAndVoltsDevices()
        Dim m As EnergyMonitor.EcmSender.Monitor = F.Sender.Ecm(1)
        m.Watts1 = 1234
        m.Watts2 = 567
        m.Volts = 121.5
        F.Sender.Send(1)
        ' Ch1 gets 30 seconds because it waits for the packet to arrive; Ch2 and the volts come
        ' from the same Send, so 10 seconds is enough.
        Assert.True(WaitFor(Function() F.Host.DeviceValue("tenHsEcm12xx Ch1 Watts") = 1234, 30), "Ch1: " & F.Host.DeviceString("tenHsEcm12xx Ch1 Watts"))
        Assert.True(WaitFor(Function() F.Host.DeviceValue("tenHsEcm12xx Ch2 Watts") = 567, 10), "Ch2: " & F.Host.DeviceString("tenHsEcm12xx Ch2 Watts"))
        Assert.True(WaitFor(Function() F.Host.DeviceString("tenHsEcm12xx AC Volts ECM 1") = "121.5 Volts", 10), "Volts: " & F.Host.DeviceString("tenHsEcm12xx AC Volts ECM 1"))
        m.Watts1 = 2500
        m.Volts = 118
        F.Sender.Send(1)
        Assert.True(WaitFor(Function() F.Host.DeviceValue("tenHsEcm12xx Ch1 Watts") = 2500, 30), "Ch1: " & F.Host.DeviceString("tenHsEcm12xx Ch1 Watts"))
        ' A whole value is shown with one decimal place, so 118 is read as "118.0 Volts".
        Assert.True(WaitFor(Function() F.Host.DeviceString("tenHsEcm12xx AC Volts ECM 1") = "118.0 Volts", 10))
    End Sub

    ''' <summary>
    ''' Polls every 100 ms until the deadline passes, then tests once more, so a condition that
    ''' turns true right at the deadline still counts. With seconds = 0 it still tests twice.
    ''' </summary>
    Friend Shared Function WaitFor(ByVal test As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            If test() Then Return True
            Threading.Thread.Sleep(100)
        Loop While Now < until
        Return test()
    End Function

End Class
