' Builds an ASP.NET page that draws a ZedGraph line chart of recent readings held by the plugin
' and shows it as a PNG image. Page_Load reads query-string overrides, fills eight line dropdowns
' and a time-span dropdown on the first request, then walks thePlugin.HourlyData. For each
' selected dropdown it builds a series from the value column that h1 maps it to, over the time
' window that h2 gives. Selections persist through the plugin's "Charts" settings: the
' SelectedIndexChanged handlers write them, and a later first request reads them back unless the
' query string supplies them. ASP.NET raises those change events after Load, so a postback draws
' with the new selection before it is saved.
Imports System.Web.UI
Imports Scheduler
Imports ZedGraph
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports HSPI_TENHSECM12XX
Partial Public Class Chart01
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set from Context.Items("Content") at the start of every Page_Load. Inside Page_Load the bare
    ''' name hs means the local String holding the "hs" query parameter, so this field is reached
    ''' there only as Me.hs.
    ''' </summary>
    Friend hs As Scheduler.hsapplication
    ''' <summary>
    ''' Resolved through Me.hs on every Load. The change handlers below rely on it, which works
    ''' because ASP.NET raises control change events only after Load has run.
    ''' </summary>
    Friend thePlugin As HSPI_TENHSECM12XX.HSPI

    ''' <summary>
    ''' Runs on every request, first load and postback alike. It applies URL options, restores
    ''' dropdown selections only on the first request, collects points for each selected line,
    ''' renders the pane to a PNG on disk and points Image1 at it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim lineItem1 As LineItem
        Dim lineItem2 As LineItem
        Dim lineItem3 As LineItem
        Dim lineItem4 As LineItem
        Dim lineItem5 As LineItem
        Dim lineItem6 As LineItem
        Dim lineItem7 As LineItem
        Dim lineItem8 As LineItem

        Dim list1 As New PointPairList
        Dim list2 As New PointPairList
        Dim list3 As New PointPairList
        Dim list4 As New PointPairList
        Dim list5 As New PointPairList
        Dim list6 As New PointPairList
        Dim list7 As New PointPairList
        Dim list8 As New PointPairList

        ' Starts with one element, so its Length is never below 1. It is read only when the "sc"
        ' parameter has refilled it.
        Dim HiddenLines(0) As Integer
        Dim tempLines() As Integer
        Dim tempLine As String
        Dim tempCnt As Integer
        Dim arrAux() As String
        Dim dta As Double
        Dim tme As Double
        Dim B As Chart01
        Dim DontSaveDefaults As Boolean = False
        Dim rr As String
        Dim rs As String
        Dim rw As String
        Dim rh As String
        Dim sl As String
        Dim hs As String
        Dim HL As String
        Dim strData As String
        Dim rand As New Random()
        Dim tempLoop As Integer
        Dim ImageIndex As Integer

        ' For the page's own Load event the sender is the page itself, so B is this same instance.
        B = CType(sender, Chart01)
        Me.hs = CType(B.Context.Items.Item("Content"), hsapplication)
        Me.thePlugin = CType(Me.hs.Plugin("tenHsEcm12xx"), HSPI_TENHSECM12XX.HSPI)
        ' Each missing parameter becomes "", so the later Length checks and string comparisons
        ' need no null tests. The parameters are rr (refresh), hh (header), cw and ch (size), sl
        ' (time span), hl (legend), hs (selectors) and sc (line selections).
        rr = Request.QueryString("rr")
        If rr Is Nothing Then rr = ""
        rs = Request.QueryString("hh")
        If rs Is Nothing Then rs = ""
        rw = Request.QueryString("cw")
        If rw Is Nothing Then rw = ""
        rh = Request.QueryString("ch")
        If rh Is Nothing Then rh = ""
        sl = Request.QueryString("sl")
        If sl Is Nothing Then sl = ""
        HL = Request.QueryString("hl")
        If HL Is Nothing Then HL = ""
        hs = Request.QueryString("hs")
        If hs Is Nothing Then hs = ""

        strData = Request.QueryString("sc")
        If strData Is Nothing Then strData = ""
        ' The header is hidden only by "Y" in any letter case. Any other value leaves the panel as
        ' the markup sets it, because there is no Else branch.
        If rs.ToUpper = "Y" Then
            pnlHeader.Visible = False
        End If
        ' Unlike the header, the selector panel is set explicitly both ways, so any value other
        ' than "Y" shows it.
        If hs.ToUpper = "Y" Then
            pnlSelectors.Visible = False
        Else
            pnlSelectors.Visible = True
        End If
        Dim rfsh As Integer
        Dim ChartHeight As Integer
        Dim ChartWidth As Integer

        ' A non-numeric rr, or a non-numeric ChartRefreshRate setting, makes CInt throw. An
        ' explicit rr=0 turns auto-reload off even when the setting is positive.
        If rr.Length > 0 Then
            rfsh = CInt(rr)
        Else
            rfsh = CInt(Me.thePlugin.GetSetting("General", "ChartRefreshRate"))
        End If
        If rfsh > 0 Then
            ' The HTTP Refresh header value is read by browsers as seconds, so rr=60 reloads the
            ' page, and redraws the chart, once a minute.
            Response.AddHeader("Refresh", rfsh.ToString)
        End If
        ' Asks the browser not to cache the page, so each refresh fetches a page that points at
        ' the newly named image.
        Response.AddHeader("CACHE-CONTROL", "NO-CACHE")

        'Grab the width/height for the graph
        If rw.Length > 0 Then
            ' These sizes in pixels set the RectangleF of the GraphPane below. Without cw or ch
            ' the chart is 800 by 400.
            ChartWidth = CInt(rw)
        Else
            ChartWidth = 800
        End If
        If rh.Length > 0 Then
            ChartHeight = CInt(rh)
        Else
            ChartHeight = 400
        End If

        'Grab the hidden lines we are asked to ignore
        If strData.Length > 0 Then
            ' The value is a dot-separated list of dropdown indexes, one per line in order. For
            ' example, "1.0.5" gives HiddenLines {1, 0, 5}. An empty segment, such as a trailing
            ' dot, makes CInt("") throw.
            arrAux = strData.Split("."c)
            tempCnt = 0
            For Each tempLine In arrAux
                ReDim Preserve HiddenLines(tempCnt)
                HiddenLines(tempCnt) = CInt(tempLine)
                tempCnt = tempCnt + 1
                ' A true value means the selections came from the URL, so the first-request branch
                ' below uses them instead of the stored "Charts" settings.
                DontSaveDefaults = True
            Next
        End If

        ' Items are added only on the first request. On a postback, view state restores both the
        ' items and the user's selection, and adding them again would duplicate every entry.
        If Not Page.IsPostBack Then
            ' The position of each item is its index. This order must stay in step with the table
            ' in h1: index 0 is "None", 1 to 3 are the totals, and from index 4 come the device
            ' names read from settings.
            ddlLine1.Items.Add("None")
            ddlLine1.Items.Add("Net Energy")
            ddlLine1.Items.Add("Generated Energy")
            ddlLine1.Items.Add("Total Energy")
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine1.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))
            ddlLine2.Items.Add("None")
            ddlLine2.Items.Add("Net Energy")
            ddlLine2.Items.Add("Generated Energy")
            ddlLine2.Items.Add("Total Energy")
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine2.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine3.Items.Add("None")
            ddlLine3.Items.Add("Net Energy")
            ddlLine3.Items.Add("Generated Energy")
            ddlLine3.Items.Add("Total Energy")
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine3.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine4.Items.Add("None")
            ddlLine4.Items.Add("Net Energy")
            ddlLine4.Items.Add("Generated Energy")
            ddlLine4.Items.Add("Total Energy")
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine4.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine5.Items.Add("None")
            ddlLine5.Items.Add("Net Energy")
            ddlLine5.Items.Add("Generated Energy")
            ddlLine5.Items.Add("Total Energy")
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine5.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine6.Items.Add("None")
            ddlLine6.Items.Add("Net Energy")
            ddlLine6.Items.Add("Generated Energy")
            ddlLine6.Items.Add("Total Energy")
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine6.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine7.Items.Add("None")
            ddlLine7.Items.Add("Net Energy")
            ddlLine7.Items.Add("Generated Energy")
            ddlLine7.Items.Add("Total Energy")
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine7.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))

            ddlLine8.Items.Add("None")
            ddlLine8.Items.Add("Net Energy")
            ddlLine8.Items.Add("Generated Energy")
            ddlLine8.Items.Add("Total Energy")
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch1"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch2"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux1"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux2"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux3"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux4"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux5"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch3"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Ch4"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux6"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux7"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux8"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux9"))
            ddlLine8.Items.Add(thePlugin.GetSetting("DeviceNames", "Aux10"))


            'Check for a re-posting of hidden lines to us.. If we get none (mostly of linked charts) then we pick up the defaults
            If Not DontSaveDefaults Then
                ' These are the indexes the SelectedIndexChanged handlers saved as strings. A
                ' non-numeric setting makes CInt throw, and an index outside 0 to 17 is rejected
                ' by the dropdown.
                ddlLine1.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line1"))
                ddlLine2.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line2"))
                ddlLine3.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line3"))
                ddlLine4.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line4"))
                ddlLine5.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line5"))
                ddlLine6.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line6"))
                ddlLine7.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line7"))
                ddlLine8.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Line8"))
            Else
                If HiddenLines.Length > 0 Then
                    ddlLine1.SelectedIndex = HiddenLines(0)
                Else : ddlLine1.SelectedIndex = 0
                End If
                If HiddenLines.Length > 1 Then
                    ddlLine2.SelectedIndex = HiddenLines(1)
                Else : ddlLine2.SelectedIndex = 0
                End If
                If HiddenLines.Length > 2 Then
                    ddlLine3.SelectedIndex = HiddenLines(2)
                Else : ddlLine3.SelectedIndex = 0
                End If
                If HiddenLines.Length > 3 Then
                    ddlLine4.SelectedIndex = HiddenLines(3)
                Else : ddlLine4.SelectedIndex = 0
                End If
                If HiddenLines.Length > 4 Then
                    ddlLine5.SelectedIndex = HiddenLines(4)
                Else : ddlLine5.SelectedIndex = 0
                End If
                If HiddenLines.Length > 5 Then
                    ddlLine6.SelectedIndex = HiddenLines(5)
                Else : ddlLine6.SelectedIndex = 0
                End If
                If HiddenLines.Length > 6 Then
                    ddlLine7.SelectedIndex = HiddenLines(6)
                Else : ddlLine7.SelectedIndex = 0
                End If
                If HiddenLines.Length > 7 Then
                    ddlLine8.SelectedIndex = HiddenLines(7)
                Else : ddlLine8.SelectedIndex = 0
                End If

            End If
            ' Index order must match the minute table in h2. For example, index 3, "1 Hour", maps
            ' to 60 minutes.
            ddlRefresh.Items.Add("5 Mins")
            ddlRefresh.Items.Add("15 Mins")
            ddlRefresh.Items.Add("30 Mins")
            ddlRefresh.Items.Add("1 Hour")
            ddlRefresh.Items.Add("5 Hours")
            ddlRefresh.Items.Add("12 Hours")
            ddlRefresh.Items.Add("24 Hours")

            ' Comparing with "" works because a missing sl was already turned into "".
            If sl = "" Then
                'No override for sl on the url - pick up from settings
                ddlRefresh.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Refresh"))
            Else
                'Scrolling on the url we use what we are given up to a point
                tempLoop = CInt(sl)
                ' Values 1 to 7 are accepted and shifted to a zero-based index. For example, sl=4
                ' selects index 3, a one-hour window. Any other number falls back to the stored
                ' setting, and a non-numeric sl makes CInt throw.
                If tempLoop < 1 Or tempLoop > 7 Then
                    ddlRefresh.SelectedIndex = CInt(thePlugin.GetSetting("Charts", "Refresh"))
                Else
                    ddlRefresh.SelectedIndex = tempLoop - 1
                End If
            End If


        End If
        ' create the main panel
        Dim rect As New System.Drawing.RectangleF(0, 0, ChartWidth, ChartHeight)
        ' The pane fills the requested pixel size. Its title and Y-axis label are fixed, and the
        ' X-axis label is cleared again below.
        Dim Pane As New GraphPane(rect, "Energy Consumption", "", "Watts")
        ' The comparison is case-sensitive and defaults to hidden. The legend appears only for
        ' exactly "n", so "N", "y" or a missing hl all hide it.
        If HL = "n" Then
            Pane.Legend.IsVisible = True
        Else
            Pane.Legend.IsVisible = False
        End If

        Pane.Border.Width = 0
        Pane.Border.IsVisible = False
        Pane.XAxis.Title.Text = ""
        Pane.YAxis.Title.Text = "Watts"
        Pane.YAxis.Title.FontSpec.Size = 20
        ' A Date axis interprets the X values as OLE Automation dates, which is why each timestamp
        ' is added with ToOADate. "hh" is the 12-hour clock, with no AM/PM marker.
        Pane.XAxis.Type = AxisType.Date
        Pane.XAxis.Scale.Format = "hh:mm:ss"
        ' A grace of 0.01 pads the X range by 1% of the data span on each side, so the first and
        ' last points do not sit on the axis edges.
        Pane.XAxis.Scale.MinGrace = 0.01
        Pane.XAxis.Scale.MaxGrace = 0.01
        ' Groups thousands and shows no decimals, so 12345.6 appears as "12,346".
        Pane.YAxis.Scale.Format = "#,0."

        Pane.Title.FontSpec.FontColor = Color.Black

        Pane.XAxis.MajorGrid.IsVisible = True
        Pane.YAxis.MajorGrid.IsVisible = True
        Pane.XAxis.MajorGrid.Color = Color.Gray
        Pane.YAxis.MajorGrid.Color = Color.Gray
        Pane.YAxis.Scale.FontSpec.Size = 15
        Pane.XAxis.Scale.FontSpec.Size = 15
        Pane.Legend.Position = LegendPos.Bottom
        ' The window start is now minus the minutes that h2 gives for the selected span. For
        ' example, with index 3 it is 60 minutes ago. On a postback, ddlRefresh already holds the
        ' posted selection here.
        Dim StartTM As Date = Now.AddMinutes(-h2(ddlRefresh.SelectedIndex))

        'this code gets the data , depending on line selected, and returns suitable data

        For Each element As KeyValuePair(Of DateTime, Double()) In thePlugin.HourlyData
            ' A point is kept only when DateDiff's whole-minute count from StartTM to its key is
            ' positive, so points at or before StartTM are never plotted. Points are added in the
            ' order the dictionary enumerates them.
            If DateDiff(DateInterval.Minute, StartTM, element.Key) > 0 Then

                ' A slot at index 0 ("None") is skipped. Its list stays empty, and no curve is
                ' added for it further down.
                If ddlLine1.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    ' h1 turns the dropdown index into a position in the reading array. For
                    ' example, index 5, the Ch2 entry, reads element.Value(4). An array too short
                    ' for that position throws.
                    tme = element.Value(h1(ddlLine1.SelectedIndex))
                    list1.Add(dta, tme)
                End If
                If ddlLine2.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine2.SelectedIndex))
                    list2.Add(dta, tme)
                End If
                If ddlLine3.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine3.SelectedIndex))
                    list3.Add(dta, tme)
                End If
                If ddlLine4.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine4.SelectedIndex))
                    list4.Add(dta, tme)
                End If
                If ddlLine5.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine5.SelectedIndex))
                    list5.Add(dta, tme)
                End If
                If ddlLine6.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine6.SelectedIndex))
                    list6.Add(dta, tme)
                End If
                If ddlLine7.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine7.SelectedIndex))
                    list7.Add(dta, tme)
                End If
                If ddlLine8.SelectedIndex > 0 Then
                    dta = element.Key.ToOADate
                    tme = element.Value(h1(ddlLine8.SelectedIndex))
                    list8.Add(dta, tme)
                End If

            End If
        Next


        ' Each slot has a fixed color whatever device it shows. The legend label is the dropdown's
        ' display text, and a selected line with no points in the window still gets a legend
        ' entry.
        If ddlLine1.SelectedIndex > 0 Then
            lineItem1 = Pane.AddCurve(ddlLine1.SelectedItem.ToString, list1, Color.Blue, SymbolType.None)
            lineItem1.Line.Width = 2
        End If
        If ddlLine2.SelectedIndex > 0 Then
            lineItem2 = Pane.AddCurve(ddlLine2.SelectedItem.ToString, list2, Color.Green, SymbolType.None)
            lineItem2.Line.Width = 2
        End If
        If ddlLine3.SelectedIndex > 0 Then
            lineItem3 = Pane.AddCurve(ddlLine3.SelectedItem.ToString, list3, Color.Lime, SymbolType.None)
            lineItem3.Line.Width = 2
        End If
        If ddlLine4.SelectedIndex > 0 Then
            lineItem4 = Pane.AddCurve(ddlLine4.SelectedItem.ToString, list4, Color.Yellow, SymbolType.None)
            lineItem4.Line.Width = 2
        End If
        If ddlLine5.SelectedIndex > 0 Then
            lineItem5 = Pane.AddCurve(ddlLine5.SelectedItem.ToString, list5, Color.Orange, SymbolType.None)
            lineItem5.Line.Width = 2
        End If
        If ddlLine6.SelectedIndex > 0 Then
            lineItem6 = Pane.AddCurve(ddlLine6.SelectedItem.ToString, list6, Color.Brown, SymbolType.None)
            lineItem6.Line.Width = 2
        End If
        If ddlLine7.SelectedIndex > 0 Then
            lineItem7 = Pane.AddCurve(ddlLine7.SelectedItem.ToString, list7, Color.Violet, SymbolType.None)
            lineItem7.Line.Width = 2
        End If
        If ddlLine8.SelectedIndex > 0 Then
            lineItem8 = Pane.AddCurve(ddlLine8.SelectedItem.ToString, list8, Color.Black, SymbolType.None)
            lineItem8.Line.Width = 2
        End If

        'Draw the chart
        Dim temp_bm As New Bitmap(1, 1)
        ' AxisChange needs a Graphics object to measure text while it computes axis ranges from
        ' the data. A 1×1 bitmap supplies one without drawing anything visible.
        Dim g As Graphics = Graphics.FromImage(temp_bm)
        Pane.AxisChange(g)

        'Delete any older charts that are in the cache
        Dim Cs As String()
        Dim C As String
        ' Every chart*.png in the folder is removed before the new one is written, so the folder
        ' holds only the image from the latest request.
        Cs = System.IO.Directory.GetFiles(Server.MapPath("~/tenHsEcm12xx/"), "chart*.png")
        For Each C In Cs
            System.IO.File.Delete(C)
        Next

        'Draw the chart and save it with a random filename
        ImageIndex = rand.Next
        ' GetImage renders the pane at the rectangle's size. Server.MapPath turns the app-relative
        ' folder into a disk path, and the folder must already exist for Save to succeed.
        Pane.GetImage.Save(Server.MapPath("~/tenHsEcm12xx/chart" & ImageIndex.ToString & ".png"), System.Drawing.Imaging.ImageFormat.Png)
        Image1.ImageUrl = "/tenHsEcm12xx/chart" & ImageIndex.ToString & ".png"

        ' The warning label is hidden only when the SavePoints setting equals 1. A non-numeric
        ' setting makes CDbl throw.
        If CDbl(thePlugin.GetSetting("General", "SavePoints")) = 1 Then
            lblWarning.Visible = False
        Else
            lblWarning.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Maps a line dropdown index (0 to 17) to a position in the HourlyData value arrays, following
    ''' the item order added in Page_Load. For example, 1 gives 26 and 4 gives 1. Entry 0 is never
    ''' read, because "None" slots are skipped. An index above 17 throws IndexOutOfRangeException.
    ''' </summary>
    Private Function h1(ByVal i As Integer) As Integer
        Dim arrDevices() As Integer

        ReDim arrDevices(17)
        arrDevices(0) = 0
        arrDevices(1) = 26      'Net
        arrDevices(2) = 27      'Gen 
        arrDevices(3) = 28      'Tot
        arrDevices(4) = 1       'CH1 
        arrDevices(5) = 4       'CH2
        arrDevices(6) = 8       'Aux1
        arrDevices(7) = 9       'Aux 2
        arrDevices(8) = 10      'Aux3
        arrDevices(9) = 11      'Aux4
        arrDevices(10) = 12     'Aux5
        arrDevices(11) = 14     'Ch3
        arrDevices(12) = 17     'Ch4
        arrDevices(13) = 21     'Aux6
        arrDevices(14) = 22     'Aux7
        arrDevices(15) = 23     'Aux8
        arrDevices(16) = 24     'Aux9
        arrDevices(17) = 25     'Aux10


        Return (arrDevices(i))
    End Function
    ''' <summary>
    ''' Maps a ddlRefresh index (0 to 6) to the window length in minutes, from 5 minutes up to 1440
    ''' (24 hours). For example, 4, "5 Hours", gives 300. An index outside that range throws.
    ''' </summary>
    Private Function h2(ByVal i As Integer) As Integer
        Dim arrDevices() As Integer

        ReDim arrDevices(6)
        arrDevices(0) = 5
        arrDevices(1) = 15
        arrDevices(2) = 30
        arrDevices(3) = 60
        arrDevices(4) = 300
        arrDevices(5) = 720
        arrDevices(6) = 1440

        Return (arrDevices(i))
    End Function
    ''' <summary>
    ''' AllButtonsOff has an empty body, so this handler only redirects to the site root.
    ''' </summary>
    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        AllButtonsOff()
        Response.Redirect("\")
    End Sub
    ''' <summary>
    ''' Redirects to the Options page in the same folder as the chart images.
    ''' </summary>
    Protected Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        AllButtonsOff()
        Response.Redirect("\tenHsEcm12xx\Options.aspx")
    End Sub
    Private Sub AllButtonsOff()
    End Sub

    ''' <summary>
    ''' Stores the new index as a string under "Charts"/"Line1". Page_Load reads it back with CInt
    ''' on a later first request that has no sc parameter. Because this runs after Load, the chart
    ''' drawn on this postback already uses the new selection. The other SelectedIndexChanged
    ''' handlers follow the same pattern for their own keys.
    ''' </summary>
    Protected Sub ddlLine1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine1.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line1", CStr(ddlLine1.SelectedIndex))
    End Sub

    Private Sub ddlLine2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine2.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line2", CStr(ddlLine2.SelectedIndex))
    End Sub
    Private Sub ddlLine3_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine3.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line3", CStr(ddlLine3.SelectedIndex))
    End Sub
    ''' <summary>
    ''' The saved index is what Page_Load uses when sl is absent or outside 1 to 7. It is stored as
    ''' the zero-based index, not as sl's 1-based value.
    ''' </summary>
    Protected Sub ddlRefresh_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlRefresh.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Refresh", CStr(ddlRefresh.SelectedIndex))
    End Sub
    Protected Sub ddlLine8_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine8.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line8", CStr(ddlLine8.SelectedIndex))
    End Sub

    Protected Sub ddlLine7_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine7.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line7", CStr(ddlLine7.SelectedIndex))
    End Sub

    Protected Sub ddlLine6_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine6.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line6", CStr(ddlLine6.SelectedIndex))
    End Sub

    Protected Sub ddlLine5_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine5.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line5", CStr(ddlLine5.SelectedIndex))
    End Sub

    Protected Sub ddlLine4_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlLine4.SelectedIndexChanged
        Me.thePlugin.SaveSetting("Charts", "Line4", CStr(ddlLine4.SelectedIndex))
    End Sub
End Class
