Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The device status page (/stat) as the web server's GET switch answers it on a loopback socket,
''' with the devices of the Z-Wave controller stand-in (ZWaveFixture): each device's status and
''' controls shown under the one header of the answer, and the switch's own control form, posted
''' to /stif, switching its node.
''' </summary>
<Collection("Z-Wave")>
Public Class StatusPageTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
        EngineHarness.StartEngine()
        EngineHarness.StartExecutive()
    End Sub

    <Fact>
    Public Sub TheStatusPageShowsTheSwitchAndItsControlFormSwitchesTheNode()
        Dim ref As String = ZWaveFixture.DeviceOfNode(2).HSRef.ToString
        If Global_Vars.gWebServer Is Nothing Then Global_Vars.gWebServer = New Web_Server
        Web_Server.CreatePages()
        Dim keepRunning As Boolean = Global_Vars2.gHTTPServerRunning
        Global_Vars2.gHTTPServerRunning = True
        Dim answer As String
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Try
            Using c As New TcpClient("127.0.0.1", CType(l.LocalEndpoint, IPEndPoint).Port)
                Dim args As Object() = {New StateObject With {.workSocket = l.AcceptSocket()}, False, "", "/stat", "127.0.0.1"}
                GetType(Web_Server).GetMethod("ServerRead_BigCaseStatement", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Global_Vars.gWebServer, args)
                c.ReceiveTimeout = 30000
                Using rd As New StreamReader(c.GetStream)
                    answer = rd.ReadToEnd
                End Using
            End Using
        Finally
            l.Stop()
            Global_Vars2.gHTTPServerRunning = keepRunning
        End Try
        Assert.StartsWith("HTTP/1.0 200", answer)
        Assert.Equal(1, Regex.Matches(answer, "HTTP/1\.0 |Content-Length:").Count)
        ' the switch's status shown, and its control form with the On and Off buttons
        Assert.Matches("<span id='dv_Status" & ref & "'>[^<]*<img [^>]*>&nbsp;(On|Off)</span>", answer)
        Dim form As Match = Regex.Match(answer, "(?s)<form method=""post"" name=""ctrlform""[^>]*>\s*<td nowrap id=""dx" & ref & """[^>]*>\s*<span id='dv_Control" & ref & "'>(.*?)</span>")
        Assert.True(form.Success, answer)
        Dim fields As New List(Of String)
        For Each m As Match In Regex.Matches(form.Groups(1).Value, "<input type='hidden' name='(\w+)' value='(\w+)'>")
            fields.Add(m.Groups(1).Value & "=" & m.Groups(2).Value)
        Next
        Assert.Contains("name='action_off' value='Off'", form.Groups(1).Value)
        ' the button that changes the switch, posted with the form as the browser posts it
        Dim turnOn As Boolean = F.Controller.Nodes(2).Level = 0
        Assert.Contains(If(turnOn, "name='action_on' value='On'", "name='action_off' value='Off'"), form.Groups(1).Value)
        fields.Add(If(turnOn, "action_on=On", "action_off=Off"))
        Dim post As MethodInfo = GetType(Web_Server).GetMethod("ServerPost", BindingFlags.Instance Or BindingFlags.NonPublic)
        post.Invoke(New Web_Server, New Object() {New StateObject, String.Join("&", fields), "POST /stif HTTP/1.1", True})
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = If(turnOn, 255, 0), 30), "the switch was not switched: " & String.Join(" | ", F.Controller.SentToNodes))
    End Sub

End Class
