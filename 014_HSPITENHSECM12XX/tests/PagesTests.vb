' These tests drive the plug-in's pages two ways: F.Request goes over HTTP through the web server
' and its licence gate, while F.Host.AspPage hands a request straight to the ASP.NET host. FormOf
' and Attributes scrape a page's form fields as a browser would post them, and Click posts them
' back with one button pressed. All tests share one fixture, sender and plug-in, so counts and
' chart points are compared with values read before each test acts.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

''' <summary>
''' The plug-in's pages (001) in the core's ASP.NET host. Without a licence the web server sends a
''' browser's request for them to the registration page; behind that gate the pages are run by the
''' web server's ASP.NET host as it runs every page request: the options page opens and saves a
''' setting that is read back, and the chart page draws the received readings into a PNG that the
''' web server serves.
''' </summary>
<Collection("ecm core")>
Public Class PagesTests

    Private ReadOnly F As EcmCoreFixture

    Public Sub New(ByVal fixture As EcmCoreFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub TheOptionsPageOpensAndASavedSettingIsReadBack()
        ' Over HTTP without a licence the answer is the redirect to the registration page; the
        ' same page is then run through the host, behind that gate.
        Dim gate = F.Request("GET", "/tenHsEcm12xx/Options.aspx")
        Assert.Contains("URL=/register.html", Encoding.UTF8.GetString(gate.Body))

        Dim page As String = F.Host.AspPage("GET", "tenHsEcm12xx/Options.aspx", "", Nothing)
        Assert.Contains("tenHsEcm12xx Options", page)
        ' The field assertions read the page answered to the btnGeneral post, not the first GET.
        page = Click(page, "tenHsEcm12xx/Options.aspx", "btnGeneral")
        Dim form As Dictionary(Of String, String) = FormOf(page)
        Assert.Equal(F.UdpPort.ToString, form("txtGeneralUdpPort"))
        Assert.Equal("10", form("txtChartRefreshRate"))

        form("txtChartRefreshRate") = "25"
        ' The whole scraped form is posted again with only the refresh rate changed, so the save
        ' receives every other field as shown.
        Click(form, "tenHsEcm12xx/Options.aspx", "btnGeneralSave")
        ' Read from the plug-in's ini file, so the saved value is known to have reached the stored
        ' settings.
        Assert.Equal("25", F.Host.PluginSetting("General", "ChartRefreshRate"))

        ' A fresh GET and click, so the 25 comes from the stored setting and not from the posted
        ' form echoed back.
        page = F.Host.AspPage("GET", "tenHsEcm12xx/Options.aspx", "", Nothing)
        page = Click(page, "tenHsEcm12xx/Options.aspx", "btnGeneral")
        Assert.Equal("25", FormOf(page)("txtChartRefreshRate"))
    End Sub

    <Fact>
    Public Sub TheChartPageDrawsTheReceivedReadingsIntoAPng()
        Dim m As EnergyMonitor.EcmSender.Monitor = F.Sender.Ecm(1)
        ' ChartPoints is -1 when the plug-in is not found; Math.Max turns that into 0, so the
        ' target becomes 3 points.
        Dim before As Integer = F.Host.ChartPoints
        For Each w As Double In {800, 3200, 1800}
            m.Watts1 = w
            F.Sender.Send(1)
            Threading.Thread.Sleep(700)
        Next
        Assert.True(PluginTests.WaitFor(Function() F.Host.ChartPoints >= Math.Max(before, 0) + 3, 30), "chart points: " & F.Host.ChartPoints.ToString)

        ' Line 1 shows Ch1 (list entry 4), drawn in blue on a 400 x 300 chart.
        Dim page As String = F.Host.AspPage("GET", "tenHsEcm12xx/Chart01.aspx", "cw=400&ch=300&sc=4&rr=0", Nothing)
        ' The chart page answers with an img tag naming a generated PNG; its path is captured and
        ' fetched from the web server.
        Dim img As Match = Regex.Match(page, "src=""(/tenHsEcm12xx/chart\d+\.png)""")
        Assert.True(img.Success, page)
        Dim png = F.Request("GET", img.Groups(1).Value)
        Assert.Equal(200, png.Status)
        Assert.StartsWith("image/png", png.Headers("Content-Type"))
        Using bmp As New Bitmap(New MemoryStream(png.Body))
            Assert.Equal(400, bmp.Width)
            Assert.Equal(300, bmp.Height)
            Dim blue As Integer = 0
            For x As Integer = 0 To bmp.Width - 1
                For y As Integer = 0 To bmp.Height - 1
                    Dim c As Color = bmp.GetPixel(x, y)
                    ' Counts strongly blue pixels: (0, 0, 255) counts, white (255, 255, 255) and
                    ' grey (128, 128, 128) do not.
                    If c.B > 200 AndAlso c.R < 80 AndAlso c.G < 80 Then blue += 1
                Next
            Next
            Assert.True(blue > 20, "no curve drawn (" & blue.ToString & " blue pixels)")
        End Using
    End Sub

    <Fact>
    Public Sub ThePacketsPageCountsTheReceivedPackets()
        F.Sender.Send(1)
        Assert.True(PluginTests.WaitFor(Function() F.Host.ChartPoints > 0, 30))
        Dim page As String = F.Host.AspPage("GET", "tenHsEcm12xx/tenEcmPackets.aspx", "", Nothing)
        ' stat0 is the cell with the total number of received packets.
        Dim total As Match = Regex.Match(page, "<td id=""stat0"">(\d+)</td>")
        Assert.True(total.Success, page)
        Assert.True(CInt(total.Groups(1).Value) > 0, page)
    End Sub

    <Fact>
    Public Sub ThePacketsPageCountsTheDroppedPacketsOfEachGap()
        ' Measured from the current total, since earlier tests have already sent packets on the
        ' shared sender.
        Dim total As Long = PacketStat(0)
        F.Sender.Send(1)
        Assert.True(PluginTests.WaitFor(Function() PacketStat(0) > total, 30))
        ' stat4 is the cell with the dropped-packet count.
        Dim dropped As Long = PacketStat(4)
        ' two gaps of one packet each: readings that never arrive
        For i As Integer = 1 To 2
            ' Each NextPacket before a Send leaves one packet unsent, a gap of one.
            F.Sender.NextPacket(1)
            F.Sender.Send(1)
        Next
        Assert.True(PluginTests.WaitFor(Function() PacketStat(0) >= total + 3, 30))
        Assert.True(PluginTests.WaitFor(Function() PacketStat(4) >= dropped + 2, 30))
        ' The exact check proves each gap counts once: from 5 dropped, the count must settle at
        ' exactly 7.
        Assert.Equal(dropped + 2, PacketStat(4))
    End Sub

    Private Function PacketStat(ByVal i As Integer) As Long
        Dim page As String = F.Host.AspPage("GET", "tenHsEcm12xx/tenEcmPackets.aspx", "", Nothing)
        ' When the cell is missing the group value is empty and CLng throws.
        Return CLng(Regex.Match(page, "<td id=""stat" & i.ToString & """>(\d+)</td>").Groups(1).Value)
    End Function

    ''' <summary>The fields a browser would post from the page's form (no buttons).</summary>
    Friend Shared Function FormOf(ByVal page As String) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each t As Match In Regex.Matches(page, "<input\b[^>]*>")
            Dim a As Dictionary(Of String, String) = Attributes(t.Value)
            If Not a.ContainsKey("name") Then Continue For
            ' An input without a type is taken as text, as a browser does.
            Select Case If(a.ContainsKey("type"), a("type").ToLower, "text")
                ' Buttons are left out so that Click adds only the one pressed.
                Case "submit", "button", "image"
                Case "checkbox", "radio"
                    ' Unchecked boxes post nothing; a checked one without a value posts "on".
                    If a.ContainsKey("checked") Then f(a("name")) = If(a.ContainsKey("value"), a("value"), "on")
                Case Else
                    f(a("name")) = If(a.ContainsKey("value"), a("value"), "")
            End Select
        Next
        ' Singleline lets the options span lines; the lazy match ends each select at its first
        ' closing tag.
        For Each s As Match In Regex.Matches(page, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim a As Dictionary(Of String, String) = Attributes(s.Groups(1).Value)
            Dim opts As MatchCollection = Regex.Matches(s.Groups(2).Value, "<option\b([^>]*)>(.*?)</option>", RegexOptions.Singleline)
            If opts.Count = 0 Then Continue For
            ' The first option is posted unless one is selected; with several selected, the last
            ' wins.
            Dim chosen As Match = opts(0)
            For Each o As Match In opts
                If Attributes(o.Groups(1).Value).ContainsKey("selected") Then chosen = o
            Next
            Dim oa As Dictionary(Of String, String) = Attributes(chosen.Groups(1).Value)
            f(a("name")) = If(oa.ContainsKey("value"), oa("value"), HttpUtility.HtmlDecode(chosen.Groups(2).Value))
        Next
        Return f
    End Function

    Private Shared Function Attributes(ByVal tag As String) As Dictionary(Of String, String)
        Dim a As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Bare attributes such as checked or selected map to an empty value; keys are matched
        ' case-insensitively.
        For Each m As Match In Regex.Matches(tag, "([\w:-]+)(?:=""([^""]*)"")?")
            a(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return a
    End Function

    ''' <summary>Posts the page's form back with a button pressed; returns the answer.</summary>
    Private Function Click(ByVal page As String, ByVal url As String, ByVal button As String) As String
        Return Click(FormOf(page), url, button)
    End Function

    Private Function Click(ByVal form As Dictionary(Of String, String), ByVal url As String, ByVal button As String) As String
        Dim body As New StringBuilder
        For Each kv As KeyValuePair(Of String, String) In form
            body.Append(HttpUtility.UrlEncode(kv.Key)).Append("=").Append(HttpUtility.UrlEncode(kv.Value)).Append("&")
        Next
        ' The pressed button's name is appended unencoded with the value x, telling the page which
        ' button posted.
        body.Append(button).Append("=x")
        Return F.Host.AspPage("POST", url, "", body.ToString)
    End Function

End Class
