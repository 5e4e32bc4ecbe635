' Serves the Energy History web page: a three-tab interface for viewing energy graphs, editing
' graph layers (the data series) and editing graphs (named sets of layers), plus current and
' summary usage statistics. GetPage returns a small shell whose block-UI widget loads the real
' page (realpage=yes) from GetPageReal, which builds every tab through BuildContent. Control
' events come back through postBackProc, which changes the shared Graph and GraphData fields,
' saves through HSDBEnergy or hsiface, and queues replacement HTML keyed by div id in divToUpdate.
' Rendering runs CreateGraph, which calls GeneratePaneLayer once per layer; that method pulls
' history through GetHistory, spreads each energy record over fixed-length time buckets and sums
' them into plotted points. The image is saved as a JPEG under html\images\Energy and shown
' through an img tag with a random query value.
#Region "Imports"
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports Scheduler.Web_UI_Util
Imports Scheduler.Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery
Imports System.Globalization

#End Region

''' <summary>
''' One instance keeps the page's state between requests: the selected graph, the layer being
''' edited, cached device and layer lists, and the last postback that was held back. The builders
''' read Me.Graph and GraphData directly, so BuildContent or GetGraph() must have set them before
''' any postback that uses them arrives.
''' </summary>
Public Class WebUIEnergyPageBuilder
    Inherits clsPageBuilder

    ''' <summary>
    ''' Set by PostMessage. The first "timer" postback after a message only clears this flag; the
    ''' next one stops the timer and blanks the message div, so each message stays on screen for at
    ''' least one timer tick.
    ''' </summary>
    Dim TimerEnabled As Boolean

#Region "Public Declarations"

    Public Const PAGE_NAME As String = "Energy"
#End Region

#Region "Private Declarations"
    ''' <summary>
    ''' Fixed file names for the full-graph and layer-preview images. The same files are overwritten
    ''' on every render, which is why the img tags carry a random query value.
    ''' </summary>
    Private GraphImage As String = "EnergyGraph.jpg"
    Private LayerImage As String = "GraphLayer.jpg"
    Private MobileGraphImage As String = "MobileEnergyGraph.jpg"
    Private MobileGraphPath As String = "./images/Energy/" & MobileGraphImage
    Private HTMLPath As String = "./images/Energy/"
    ''' <summary>
    ''' Relative URL of the image shown by BuildGraphicsArea. That method reassigns it on each call,
    ''' to the layer image for the edit area and to the graph image otherwise.
    ''' </summary>
    Private HTMLGraphPath As String = HTMLPath & GraphImage
    ''' <summary>
    ''' Folder on disk, below the program's html folder, that CreateGraph writes images into and
    ''' creates when missing. BuildGraphicsArea and GetGraph() also use Dir on it to test whether
    ''' any image file exists.
    ''' </summary>
    Private DirGraphPath As String = FixPath(gExePath & "\html\images\Energy\")
    ''' <summary>
    ''' Full path of the file that the next CreateGraph call writes. CreateGraph resets it to the
    ''' layer or graph file before each save.
    ''' </summary>
    Private AppGraphPath As String = DirGraphPath & GraphImage
    Private MobileAppPath As String = DirGraphPath & MobileGraphImage
    ''' <summary>
    ''' Graph currently shown or edited. Display, link and stats builders read its ID, dvRefs and
    ''' YAxis, and SaveGraph writes the database ID back into it.
    ''' </summary>
    Public Graph As EnergyAPIModule.EnergyGraph
    ''' <summary>
    ''' Layer being edited on the Edit Graph Layers tab. CreateGraph uses this object instead of a
    ''' database copy when it renders a layer preview, so unsaved edits show up in the preview.
    ''' </summary>
    Private GraphData As EnergyAPIModule.EnergyGraphData
    ''' <summary>
    ''' State of the sliding layer-edit panel: -1 means not yet decided, 0 closed, 1 open.
    ''' BuildGraphDataEditArea settles -1 by opening the panel only for a layer that already has an
    ''' ID.
    ''' </summary>
    Private TabOpened As Integer = -1
    'Enums
#Enable Warning BC42105 ' Not all paths return a value
    ''' <summary>
    ''' Selects which droplist BuildDroplist builds. Only Type and Interval produce a list, and
    ''' their names become the control ids "oType" and "oInterval".
    ''' </summary>
    Public Enum eData
        Name
        Type
        Interval
        StartDate
        EndDate
        dvRefs
    End Enum
    ''' <summary>
    ''' Static is 0 and Dynamic is 1, matching the "0"/"1" values posted by the rDynamic radio
    ''' buttons.
    ''' </summary>
    Public Enum eRadioButton
        _Static
        _Dynamic
    End Enum
    ''' <summary>
    ''' Order follows DayOfWeek, where Sunday is 0, so casting a DayOfWeek to this enum gives the
    ''' short label used on Day-interval X axes.
    ''' </summary>
    Public Enum eWeek
        Su
        M
        T
        W
        Th
        F
        S
    End Enum
    ''' <summary>
    ''' Each member's value is its hour of day, 0 to 23. The X-axis code casts an hour to this enum
    ''' and strips the underscore, so hour 0 becomes "12A" and hour 15 becomes "3P".
    ''' </summary>
    Public Enum eHour
        _12A
        _1A
        _2A
        _3A
        _4A
        _5A
        _6A
        _7A
        _8A
        _9A
        _10A
        _11A
        _12P
        _1P
        _2P
        _3P
        _4P
        _5P
        _6P
        _7P
        _8P
        _9P
        _10P
        _11P
    End Enum

    ''' <summary>
    ''' Interval choices, from Minute to Year, offered in the interval droplists. ConvertToSeconds
    ''' and SetToIntervalFirst switch on these same values.
    ''' </summary>
    Public Enum eInterval
        Minute
        Hour
        Day
        Week
        Month
        Quarter
        Year
    End Enum
    Public Enum eType
        Line
        Bar
        Pie
    End Enum
    ''' <summary>
    ''' Usage is 0 and Cost is 1. These values become the radio-button values for rYAxis and
    ''' DisplayYAxis.
    ''' </summary>
    Public Enum eYAxisType
        Usage
        Cost
    End Enum
#Enable Warning BC42105 ' Not all paths return a value
    ''' <summary>
    ''' dvRefs value the statistics were last fetched for. When Graph.dvRefs no longer matches it,
    ''' BuildGraphStatString queries the stats again.
    ''' </summary>
    Private StatdvRefs As String = ""
    'Web dvRefs
    Public DisplaydvRefs As String
    ''' <summary>
    ''' Device refs of the graph on the Edit Graphs tab, held pipe-separated while checkboxes change
    ''' and turned into commas when written to Graph.dvRefs.
    ''' </summary>
    Private GraphdvRefs As String
    'Web YAxis
    Public YAxisChanged As Boolean
    Public DisplayYAxis As String
    'Web Layers
    Private LayerList As String

    'Form Data
    Private LastGraphID As Integer
    Private LastLayerID As Integer

    ''' <summary>
    ''' Supplies the random query value on image URLs so the browser fetches the overwritten file
    ''' again instead of using its cached copy.
    ''' </summary>
    Private rnd As New Random
    ''' <summary>
    ''' Cache of energy device refs mapped to names. It is loaded from HSDBEnergy only while empty
    ''' and feeds the device pickers and GetHistory.
    ''' </summary>
    Private dvRefs As New SortedList(Of Integer, String)
    ''' <summary>
    ''' Layer id to name list for the layer selector on the Edit Graphs tab, loaded only while empty
    ''' and then reused.
    ''' </summary>
    Private GraphDataList As New SortedList(Of Integer, String)
    ''' <summary>
    ''' Postback data held while the browser shows the wait overlay; replayed when the hidden
    ''' bBlockUI button posts back.
    ''' </summary>
    Private QueryString As String = ""
    ''' <summary>
    ''' True only while GetPageReal builds the page. During that time the stats are always fetched
    ''' again, and BuildDisplayGraphicsArea does not queue a separate stats update.
    ''' </summary>
    Private NewPage As Boolean
    ''' <summary>
    ''' Two-dimensional stat results from GetGraphStats, one row per stat with usage in column 0 and
    ''' cost in column 1. Kept between calls so the stats table can be redrawn without querying
    ''' again.
    ''' </summary>
    Private mReturnData As String(,) = Nothing

#End Region

#Region "Constructors"
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub
#End Region

    ''' <summary>
    ''' Returns a graph given the graph ID.
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="dvRefs"></param>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <param name="format"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetGraph(id As Integer, dvRefs As String, width As Integer, height As Integer, format As String) As Image
        ' Builds an image for an outside caller. An unknown id falls back to the graph stored
        ' under -1, and the method returns Nothing when neither exists or rendering throws.
        Dim Graph As HomeSeerAPI.EnergyAPIModule.EnergyGraph = HSDBEnergy.GetGraph(id)
        Try
            If Graph Is Nothing Then
                Graph = HSDBEnergy.GetGraph(-1)
            End If

            If Graph Is Nothing Then
                WriteMon("ERROR", "No default graph found.")
                Return Nothing
            End If

            Graph.Width = width
            Graph.Height = height
            ' format is a comma-separated list of appearance values in the same order as the
            ' graph's AdditionalParameters; spaces are removed so the pieces compare cleanly.
            format = format.Replace(" ", "")

            Dim FormatParts() As String = format.Split(",")
            Dim defaultParts() As String = Graph.AdditionalParameters.Split(",")

            ' Resizing to the default list's length drops surplus entries and adds Nothing entries
            ' for missing ones. Nothing compares equal to "" in VB, so both missing and empty
            ' entries take the default. Example: "#FFFFFF,,#000000" against eight defaults keeps
            ' entries 0 and 2 and takes entries 1 and 3 to 7 from the defaults.
            ReDim Preserve FormatParts(defaultParts.GetUpperBound(0))

            Dim p As Integer = 0
            For p = 0 To FormatParts.GetUpperBound(0)
                If FormatParts(p) = "" Then
                    FormatParts(p) = defaultParts(p)
                End If
            Next

            format = String.Join(",", FormatParts)

            If format <> "" Then
                Graph.AdditionalParameters = format
            End If

            ' A Nothing dvRefs keeps the graph's stored devices; any other value, "" included,
            ' replaces them.
            If dvRefs IsNot Nothing Then
                Graph.dvRefs = dvRefs
            End If

            ' With IsMobile set, CreateGraph returns the image in memory and writes no file.
            GetGraph = CreateGraph(Graph, True)
        Catch ex As Exception
            WriteMon("ERROR", "Error returning graph:" & ex.Message)
        End Try
    End Function
#Region "Web Alert Overrides"


    ''' <summary>
    ''' Process returns from the page (Control interaction)
    ''' </summary>
    ''' <param name="state"></param>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String
        ' Data is a URL-encoded form post. Its "id" value names the control that fired, and the
        ' control's value travels under its own name.
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)
        Dim tmp As Object
        Dim e As Array = System.Enum.GetValues(GetType(eData))

        ' Actions that re-render a graph can take a while. For these the request is first answered
        ' with a wait overlay, and the real work runs on a second postback.
        Dim BlockUI As Boolean = False

        ' The replay form from BuildBlockUI carries Blocked=yes, so a replayed request is never
        ' held back a second time.
        If parts("Blocked") Is Nothing Then
            Select Case (parts("id"))
                Case "oMakeGraphLayer"
                    BlockUI = True
                Case "dlEditGraphData"
                    ' Picking the layer or graph that is already loaded needs no render, so the
                    ' overlay is skipped.
                    If Me.GraphData.ID <> parts("dlEditGraphData") Then
                        BlockUI = True
                    End If
                Case "dlDisplayGraphData"
                    If Me.Graph.ID <> parts("dlDisplayGraphData") Then
                        BlockUI = True
                    End If
                Case Else
                    'dropdown list
                    If parts("dlDisplaydvRefs.close") <> "" Then
                        DisplaydvRefs = parts("dlDisplaydvRefs.close")
                        DisplaydvRefs = Replace(DisplaydvRefs, "|", ",")
                        If Me.Graph.ID > 0 Then
                            If Me.Graph.dvRefs <> DisplaydvRefs Then
                                BlockUI = True
                            End If
                        End If
                    ElseIf parts("DisplayYAxis") <> "" Then
                        If Me.Graph.ID > 0 Then
                            If Me.Graph.YAxis <> parts("DisplayYAxis") Then
                                BlockUI = True
                            End If
                        End If
                    End If
            End Select
        End If
        ' Saves the request, queues the overlay form whose script clicks the hidden button at
        ' once, and returns Nothing without calling the base handler.
        If BlockUI Then
            Me.QueryString = Data
            BuildBlockUI(True, True)
            Exit Function
        End If
        ' The hidden button's postback restores the saved request and carries on as if it had just
        ' arrived; BuildBlockUI(False, True) queues the script that removes the overlay.
        If parts("id") = "bBlockUI" Then
            Data = Me.QueryString
            parts = HttpUtility.ParseQueryString(Data)
            BuildBlockUI(False, True)
        End If

        ' Main dispatch on the control id. Most cases change Graph or GraphData, save them, and
        ' queue rebuilt fragments in divToUpdate.
        Select Case (parts("id"))
            Case "oTabD"
                ' Switching back to the Display tab reloads the graph last rendered there, so
                ' edits made on other tabs don't leave a stale object in place.
                Me.Graph = HSDBEnergy.GetGraph(LastGraphID)
                BuildDisplayTab(True)
            Case "oTabE"
                BuildEditTab(True)
            Case "oTabL"
                BuildLinkTab(True)
            ' Previews a layer without saving it: the form is copied into GraphData and validated,
            ' then BuildEditGraphicsArea(True) renders it from that object.
            Case "oMakeGraphLayer"
                PopulateGraphData(parts)
                Dim errors As String = CheckData(True)
                If errors <> "" Then
                    PostMessage(errors)
                    Exit Function
                End If
                BuildEditGraphicsArea(True)
            ' Saves only after validation passes; the droplist is rebuilt so a new layer's name
            ' appears in it.
            Case "oSaveGraphLayer"
                PopulateGraphData(parts)
                Dim errors As String = CheckData(True)
                If errors <> "" Then
                    PostMessage(errors)
                    Exit Function
                End If
                SaveGraphData(GraphData)
                BuildEditGraphDataDroplist(True)
            Case "oGraphName"
                Me.Graph.Name = parts("GraphName")
                SaveGraph(Me.Graph)
            ' SaveGraph writes the new ID into Me.Graph before SaveGraphLinks runs, so layers
            ' picked before the first save (held in LayerList) get linked.
            Case "oSaveGraph"
                PopulateGraph(parts)
                SaveGraph(Me.Graph)
                SaveGraphLinks(LayerList)
                BuildLinkTab(True)
            Case "PagedvRefs"
                DisplaydvRefs = parts("PagedvRefs")
                SaveConfigSetting(PAGE_NAME, "Settings", "PagedvRefs", DisplaydvRefs, False)
            Case "dlEditGraphData"
                ' The posted value is the layer id chosen in the droplist; "0" is the "--Select--"
                ' entry.
                GraphData = HSDBEnergy.GetGraphData(parts("dlEditGraphData"))
                BuildGraphDataEditArea(True)
            Case "dlDisplayGraphData"
                Me.Graph = HSDBEnergy.GetGraph(parts("dlDisplayGraphData"))
                ' Display-tab device choices take priority over the graph's stored refs.
                If DisplaydvRefs <> "" Then
                    Me.Graph.dvRefs = DisplaydvRefs
                End If
                BuildDisplayGraphicsArea(True)
                BuildDisplayYAxisRadioButtons(True)
            Case "dlLinkGraphData"
                Me.Graph = HSDBEnergy.GetGraph(parts("dlLinkGraphData"))
                BuildLinkEditArea(True)
            Case "oAddGraph"
                ClearGraph()
                BuildLinkTab(True)
            ' Both header buttons of the sliding panel start a blank layer and force the panel
            ' open.
            Case "oAdd1", "oAdd2"
                ClearGraphData()
                TabOpened = 1
                BuildGraphDataEditArea(True)
            ' The id comes from the hidden GraphID field posted with the form, not from Me.Graph,
            ' which has just been cleared.
            Case "oDeleteGraph"
                ClearGraph()
                HSDBEnergy.DeleteGraph(parts("GraphID"))
                BuildLinkTab(True)
            ' After deletion the panel is closed and rebuilt around a blank layer.
            Case "oDeleteLayer"
                ClearGraphData()
                HSDBEnergy.DeleteGraphData(parts("GraphDataID"))
                BuildEditGraphDataDroplist(True)
                TabOpened = 0
                BuildGraphDataEditArea(True)
            ' A type change is kept in memory only; it reaches the database with the next save.
            Case "oType"
                GraphData.Type = parts("oType")
            Case "oInterval"
                ' Interval, timespan and go-back edits are saved straight away; they come only
                ' from controls that post on change, which are built only for layers that already
                ' have an ID.
                GraphData.Interval = parts("oInterval")
                SaveGraphData(GraphData)
            Case "otsInterval"
                GraphData.tsInterval = parts("otsInterval")
                SaveGraphData(GraphData)
            Case "ogbInterval"
                GraphData.gbInterval = parts("ogbInterval")
                SaveGraphData(GraphData)
            Case "oTimespan"
                GraphData.Timespan = parts("Timespan")
                SaveGraphData(GraphData)
            Case "oGoBack"
                GraphData.GoBack = parts("GoBack")
                SaveGraphData(GraphData)
            ' An unsaved graph has no ID to save against, so its default flag is only read from
            ' the form when the graph is saved.
            Case "DefaultGraph"
                If Me.Graph.ID <= 0 Then
                    Exit Select
                End If
                Select Case (parts("DefaultGraph"))
                    Case "checked"
                        Me.Graph.DefaultGraph = 1
                    Case "unchecked"
                        Me.Graph.DefaultGraph = 0
                End Select
                SaveGraph(Me.Graph)
            ' Timer postbacks arrive every RefreshIntervalMilliSeconds while the timer runs; see
            ' TimerEnabled for how long a message stays.
            Case "timer"
                If TimerEnabled Then
                    TimerEnabled = False
                    Exit Select
                End If
                pageCommands.Add("stoptimer", "")
                divToUpdate.Add("message", Replace(Space(3), " ", "&nbsp;"))
            ' Any other id arrives here, including per-item check events from the multiselects,
            ' whose keys end in "_" and the device ref.
            Case Else

                If InStr(Data, "DisplaydvRefs") = 0 Then

                Else
                    If parts("dlDisplaydvRefs.close") <> "" Then
                        DisplaydvRefs = parts("dlDisplaydvRefs.close")
                        DisplaydvRefs = Replace(DisplaydvRefs, "|", ",")
                        If Me.Graph.ID > 0 Then

                            Me.Graph.dvRefs = DisplaydvRefs
                            BuildDisplayGraphicsArea(True)
                        End If
                    Else
                        ' Pipe-wrapped form lets each ref be matched whole. Example: "5,9" becomes
                        ' "|5|9|"; checking 12 appends "12|", giving "|5|9|12|", and unchecking 9
                        ' replaces "|9|" with "|", giving "|5|12|".
                        DisplaydvRefs = "|" & Replace(DisplaydvRefs, ",", "|") & "|"
                        For Each tmp In parts
                            If InStr(Data, "DisplaydvRefs") <> 0 Then
                                ' The ref is the text after the first "_" in the key name.
                                Dim parts2() As String = tmp.ToString.Split("_")
                                Select Case (parts.Item(tmp))
                                    Case "checked"
                                        If InStr(DisplaydvRefs, "|" & parts2(1) & "|") = 0 Then
                                            DisplaydvRefs &= parts2(1) & "|"
                                        End If
                                    Case "unchecked"
                                        If InStr(DisplaydvRefs, "|" & parts2(1) & "|") <> 0 Then
                                            DisplaydvRefs = DisplaydvRefs.Replace("|" & parts2(1) & "|", "|")
                                        End If
                                End Select

                            End If
                        Next
                        ' The delimiters at both ends are dropped before the list is switched back
                        ' to commas.
                        If Right(DisplaydvRefs, 1) = "|" Then
                            DisplaydvRefs = DisplaydvRefs.Trim("|"c)
                        End If
                        DisplaydvRefs = Replace(DisplaydvRefs, "|", ",")
                    End If
                    ' Saved as a page-wide setting, so the selection is used again on the next
                    ' page load.
                    SaveConfigSetting(PAGE_NAME, "Settings", "PagedvRefs", DisplaydvRefs, False)
                End If

                If InStr(Data, "GraphdvRefs") = 0 Then

                Else
                    ' The close event holds the whole selection; it is stored still
                    ' pipe-separated, and the pipes are turned into commas when it is written to
                    ' the graph.
                    If parts("dlGraphdvRefs.close") <> "" Then
                        GraphdvRefs = parts("dlGraphdvRefs.close")
                    Else
                        ' A "|" at both ends lets each ref be matched whole as "|ref|", and
                        ' appending "ref|" keeps entries separated.
                        GraphdvRefs = "|" & GraphdvRefs
                        If Right(GraphdvRefs, 1) <> "|" Then
                            GraphdvRefs &= "|"
                        End If

                        For Each tmp In parts
                            If InStr(tmp, "GraphdvRefs") <> 0 Then
                                Dim parts2() As String = tmp.ToString.Split("_")
                                Dim s As String = parts(tmp.ToString)
                                Select Case (s)

                                    Case "checked"
                                        If InStr(GraphdvRefs, "|" & parts2(1) & "|") = 0 Then
                                            GraphdvRefs &= parts2(1) & "|"
                                        End If
                                    Case "unchecked"
                                        If InStr(GraphdvRefs, "|" & parts2(1) & "|") <> 0 Then
                                            GraphdvRefs = GraphdvRefs.Replace("|" & parts2(1) & "|", "|")
                                        End If
                                End Select

                            End If
                        Next
                        If Right(GraphdvRefs, 1) = "|" Then
                            GraphdvRefs = GraphdvRefs.Trim("|"c)
                        End If

                    End If
                    ' Saved at once only for a saved graph. For a new one the list waits in
                    ' GraphdvRefs until PopulateGraph reads it on save.
                    If Me.Graph.ID > 0 Then
                        Me.Graph.dvRefs = GraphdvRefs.Replace("|", ",")
                        SaveGraph(Me.Graph)
                    End If


                End If
                ' The layer selector posts its full selection; SaveGraphLinks stores it, or keeps
                ' it in LayerList while the graph has no ID.
                If InStr(Data, "oLayers") <> 0 Then
                    SaveGraphLinks(parts.Item("oLayers").ToString)
                End If
                ' Dynamic is stored as -1, VB's True, and the date area switches between date
                ' pickers and go-back/timespan fields.
                Select Case (parts.Item("rDynamic"))
                    Case "0"
                        GraphData.DynamicCalc = 0
                        SaveGraphData(GraphData)
                        BuildDateArea(False, True)
                    Case "1"
                        GraphData.DynamicCalc = -1
                        SaveGraphData(GraphData)
                        BuildDateArea(True, True)
                End Select

                Select Case (parts.Item("rYAxis"))
                    Case 0
                        GraphData.YAxis = 0
                    Case 1
                        GraphData.YAxis = 1
                End Select
                ' Records whether the user opened or closed the sliding panel, so later rebuilds
                ' keep it that way.
                Select Case (parts.Item("GraphEdit"))
                    Case "stGraphData_close"
                        TabOpened = 0
                    Case "stGraphData_open"
                        TabOpened = 1
                End Select

                ' Setting YAxisChanged makes CreateGraph push the new axis onto the first layer,
                ' and passing True forces a render even if the graph is recent.
                Select Case (parts.Item("DisplayYAxis"))
                    Case "0", "1"
                        DisplayYAxis = parts.Item("DisplayYAxis")
                        YAxisChanged = True
                        Me.Graph.YAxis = DisplayYAxis
                        If DisplaydvRefs <> "" Then
                            Me.Graph.dvRefs = DisplaydvRefs
                        End If
                        BuildDisplayGraphicsArea(True, True)
                End Select
        End Select
        ' Queued divToUpdate and pageCommands entries are returned through the base handler.
        Return MyBase.postBackProc(state, Data)
    End Function

#End Region

#Region "Graphing"

    ''' <summary>
    ''' Returns a Timespan value in minutes.
    ''' </summary>
    ''' <param name="Interval"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTimeInterval(Interval As HomeSeerAPI.EnergyAPIModule.eGraphInterval) As Integer
        ' Minutes per interval: 60 for an hour, 1440 for a day, 10080 for a week and 525600 for a
        ' 365-day year. An unknown value returns 1.
        Dim TimeInterval As Integer = 1
        Select Case Interval
            Case EnergyAPIModule.eGraphInterval.Minute
                TimeInterval = 1
            Case EnergyAPIModule.eGraphInterval.Hour
                TimeInterval = 60
            Case EnergyAPIModule.eGraphInterval.Day
                TimeInterval = 1440
            Case EnergyAPIModule.eGraphInterval.Week
                TimeInterval = 10080
            Case EnergyAPIModule.eGraphInterval.Month '365 / 12 days
                TimeInterval = 43790
            Case EnergyAPIModule.eGraphInterval.Quarter 'Caveat: Assumes Years = 365 days.
                TimeInterval = 131371
            Case EnergyAPIModule.eGraphInterval.Year
                TimeInterval = 525600
        End Select
        Return TimeInterval
    End Function

    ''' <summary>
    ''' Fills required fields from serialized GraphData query string.
    ''' </summary>
    ''' <param name="parts"></param>
    ''' <remarks></remarks>
    Public Sub PopulateGraph(ByRef parts As Collections.Specialized.NameValueCollection)

        ' Form strings are assigned to typed properties through VB's implicit conversion.
        Me.Graph.ID = parts("GraphID")
        Me.Graph.Name = parts("GraphName")
        ' An HTML checkbox posts "on" only when checked; when it isn't posted, the flag is 0.
        Me.Graph.DefaultGraph = IIf(parts("DefaultGraph") = "on", 1, 0)
        ' Devices come from GraphdvRefs, which the multiselect events keep up to date, not from
        ' the form.
        Me.Graph.dvRefs = GraphdvRefs.Replace("|", ",")

    End Sub

    ''' <summary>
    ''' Fills required fields from serialized GraphData query string.
    ''' </summary>
    ''' <param name="parts"></param>
    ''' <remarks></remarks>
    Public Sub PopulateGraphData(ByRef parts As Collections.Specialized.NameValueCollection)

        GraphData.ID = parts("GraphDataID")
        GraphData.Name = parts("GraphDataName")
        GraphData.Type = parts("oType")
        GraphData.Interval = parts("oInterval")
        ' Dates are taken only when they parse, so a blank or invalid entry leaves the earlier
        ' date in place.
        If IsDate(parts("StartDate")) Then
            GraphData.StartDate = parts("StartDate")
        End If
        If IsDate(parts("EndDate")) Then
            GraphData.EndDate = parts("EndDate")
        End If

        GraphData.GoBack = parts("GoBack")
        GraphData.Timespan = parts("Timespan")
        GraphData.gbInterval = parts("gbInterval")
        GraphData.tsInterval = parts("tsInterval")
        GraphData.FirstOf = parts("FirstOf")
        GraphData.DynamicCalc = parts("rDynamic")
        GraphData.dvRefs = parts("dvRefs")
        GraphData.Width = parts("Width")
        GraphData.Height = parts("Height")
        GraphData.MobileWidth = parts("MobileWidth")
        GraphData.MobileHeight = parts("MobileHeight")
        GraphData.DefaultGraph = IIf(parts("DefaultGraph") = "on", 1, 0)
        GraphData.YAxis = parts("rYAxis")

    End Sub

    ''' <summary>
    ''' Also empties GraphdvRefs, so the next device list built for this ID-0 graph refills it with
    ''' every device.
    ''' </summary>
    Public Sub ClearGraph()

        Me.Graph = New EnergyAPIModule.EnergyGraph()
        GraphdvRefs = ""

    End Sub

    Public Sub ClearGraphData()

        GraphData = New EnergyAPIModule.EnergyGraphData()

    End Sub

    ''' <summary>
    ''' Checks the fields in order and overwrites the message each time a check fails, so only the
    ''' last failing rule is reported; "" means the layer passed. Example: with no name and no type
    ''' set, the result is "A type of graph must be selected."
    ''' </summary>
    Private Function CheckData(Optional Saving As Boolean = False) As String
        CheckData = ""

        If Saving Then
            If GraphData.Name = "" Then
                CheckData = "A name must be provided."
            End If
        End If
        ' A static layer (DynamicCalc 0) needs both dates; a dynamic one needs go-back and
        ' timespan values with their intervals.
        If GraphData.DynamicCalc = 0 Then
            If Not GraphData.StartDate.HasValue Then
                CheckData = "A start date must be provided."
            End If
            If Not GraphData.EndDate.HasValue Then
                CheckData = "An end date must be provided."
            End If
        Else
            If GraphData.GoBack < 0 Then
                CheckData = "You must specify an amount to go back."
            End If
            If GraphData.gbInterval < 0 Then
                CheckData = "A GoBack interval must be selected."
            End If
            If GraphData.Timespan = 0 Then
                CheckData = "You must specify a timespan."
            End If
            If GraphData.tsInterval < 0 Then
                CheckData = "A Timespan interval must be selected."
            End If
        End If
        If GraphData.Interval < 0 Then
            CheckData = "An interval must be selected."
        End If

        If GraphData.Type < 0 Then
            CheckData = "A type of graph must be selected."
        End If

        Return CheckData


    End Function

#End Region

#Region "HTML Building"

    ''' <summary>
    ''' Overrides base GetPage function
    ''' </summary>
    ''' <param name="state"></param>
    ''' <param name="queryString"></param>
    ''' <returns></returns>
    ''' <remarks>Page content is built dynamically instead of being assigned to stcontent</remarks>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String

        ' Requests with realpage=yes get the real content. Any other request gets a shell whose
        ' block-UI widget loads the real page behind a wait overlay.
        If queryString.ToLower.Contains("realpage=yes") Then
            Return GetPageReal(state, queryString)
        End If

        Dim sb As New StringBuilder

        ' Clears what the page builder holds from earlier requests before this page is assembled.
        reset()

        sb.Append(DivStart(PAGE_NAME))
        sb.Append(AddTitleBar("Energy History", state.UserName))

        Dim u As New jqBlockUI(PageName & "?realpage=yes", PAGE_NAME, "")
        sb.Append(u.Build())
        sb.Append(DivEnd())

        AddBody(sb.ToString)

        suppressDefaultFooter = True

        Return BuildPage()

    End Function

    Public Function GetPageReal(ByRef state As StateObject, ByVal queryString As String) As String
        Dim sb As New StringBuilder
        Try

            reset()

            ' Stays True until the content is built, so builders called from here know this is a
            ' first load.
            NewPage = True

            Dim parts As Collections.Specialized.NameValueCollection
            If queryString <> "" Then
                parts = HttpUtility.ParseQueryString(queryString)
            End If

            sb.Append(AddTitleBar("Energy History", state.UserName))
            sb.Append(DivStart("pluginpage", ""))

            sb.Append(DivStart("errormessage", "class='errormessage'"))
            sb.Append(DivEnd)

            ' add the body html to the page
            RefreshIntervalMilliSeconds = 3000
            ' Registers the periodic "id=timer" post, handled by the "timer" case of postBackProc,
            ' which clears messages.
            sb.Append(Me.AddAjaxHandlerPost("id=timer", PageName))
            sb.Append(BuildContent())

            sb.Append(DivEnd)

            ' return the full page
            AddBody(sb.ToString)
            NewPage = False
            Return BuildPage()
        Catch ex As Exception
            ' Any failure while building returns a short error string in place of the page.
            Return "error - " & Err.Description
        End Try

    End Function

    ''' <summary>
    ''' Blocking emits a hidden form holding Blocked=yes and an invisible button whose click shows
    ''' "Please Wait..." and posts id bBlockUI; the inline script clicks it immediately. Unblocking
    ''' emits only the script that removes the overlay.
    ''' </summary>
    Public Function BuildBlockUI(Optional ByVal BlockUI As Boolean = False, Optional ByVal Rebuild As Boolean = False) As String
        Dim DivName As String = "BlockUIDiv"
        Dim sb As New StringBuilder
        If BlockUI Then
            Dim b As New jqButton("BlockUI", "", PageName, True)
            b.id = "bBlockUI"
            b.functionToCallOnClick = jqBlockUI.functionDisplayMessage("Please Wait...")
            b.visible = False
            sb.Append(clsPageBuilder.FormStart("frmBlockUI", "frmBlockUI", "POST"))
            sb.Append("<input type='hidden' name=Blocked value='yes'>")
            sb.Append(b.Build)
            sb.Append(clsPageBuilder.FormEnd())
            sb.Append("<script>document.getElementById('bBlockUI').click();</script>")
        Else
            sb.Append("<script>$.unblockUI();</script>")
        End If
        ' With Rebuild the HTML goes to divToUpdate and the function returns Nothing; otherwise it
        ' returns the wrapped div.
        If Rebuild Then
            divToUpdate.Add(DivName, sb.ToString)
        Else
            Return "<div id='" & DivName & "'>" & sb.ToString & "</div>"
        End If
    End Function

#End Region

#Region "Content Building"
    Public Class energy_graph
        Public name As String = ""
        Public ID As Int32
        Public selected As Boolean
    End Class
    ''' <summary>
    ''' Lists every graph id and name, marking the entry whose key equals the current GraphData.ID.
    ''' An exception is swallowed, leaving whatever entries were added before it.
    ''' </summary>
    Public Function GetGraphs() As List(Of energy_graph)
        GetGraphs = New List(Of energy_graph)
        Dim GraphList As SortedList(Of Integer, String)
        Dim item As KeyValuePair(Of Integer, String)

        Try
            GraphList = HSDBEnergy.GetGraphIDs
            Dim s As Integer = Me.GraphData.ID
            For Each item In GraphList
                Dim o As energy_graph = New energy_graph
                o.name = item.Value
                o.ID = item.Key
                If item.Key = s Then
                    o.selected = True
                End If
                GetGraphs.Add(o)
            Next
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Makes sure Graph and GraphData exist (the -1 graph, else an empty one), renders the graph,
    ''' and marks it as just rendered. The result is the first file name Dir finds in the image
    ''' folder, or "" on failure.
    ''' </summary>
    Public Function GetGraph() As String

        Try
            If Me.Graph Is Nothing Then
                Me.Graph = HSDBEnergy.GetGraph(-1)
            End If
            If Me.Graph Is Nothing Then
                Me.Graph = New EnergyAPIModule.EnergyGraph
            End If

            If GraphData Is Nothing Then
                GraphData = New EnergyAPIModule.EnergyGraphData
            End If

            CreateGraph(Me.Graph)

            LastGraphID = Me.Graph.ID
            Me.Graph.DateGenerated = Now()
            Return Dir(DirGraphPath)
        Catch ex As Exception

        End Try

        Return ""

    End Function
    ''' <summary>
    ''' Matches whole comma-separated entries, so "1" doesn't match "10". Any exception, such as an
    ''' unset graph, yields False.
    ''' </summary>
    Public Function IsDvRefSelected(ByVal ref As String) As Boolean
        Try
            If Me.Graph.dvRefs.Split(",").Contains(ref) Then
                Return True
            End If
        Catch Ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Appends the ref without checking whether it is already listed.
    ''' </summary>
    Public Sub AddDvRef(ByVal ref As String)
        Try
            If Me.Graph.dvRefs = "" Then
                Me.Graph.dvRefs = ref
            Else
                Me.Graph.dvRefs &= "," & ref
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' List.Remove drops only the first matching entry.
    ''' </summary>
    Public Sub RemoveDvRef(ByVal ref As String)
        Try
            Dim s() As String = Me.Graph.dvRefs.Split(",")
            If s Is Nothing Then Exit Sub
            Dim list As New List(Of String)
            For Each i As String In s
                list.Add(i)
            Next

            list.Remove(ref)
            Me.Graph.dvRefs = String.Join(",", list)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub RemoveAllDvRefs()
        Try
            Me.Graph.dvRefs = ""
        Catch ex As Exception

        End Try
    End Sub
    Public Class eref
        Public name As String = ""
        Public ref As String = ""
        Public selected As Boolean
    End Class
    ''' <summary>
    ''' A graph with no refs is first given every energy device, so every entry comes back selected.
    ''' </summary>
    Public Function GetEnergyDevicesRefs() As List(Of eref)
        Dim sb As New StringBuilder
        If Me.Graph Is Nothing Then GetGraph()
        Dim item As KeyValuePair(Of Integer, String)
        GetEnergyDevicesRefs = New List(Of eref)
        dvRefs = HSDBEnergy.GetEnergyRefs()
        If Me.Graph.dvRefs Is Nothing OrElse Me.Graph.dvRefs = "" Then
            Me.Graph.dvRefs = String.Join(",", dvRefs.Keys)
        End If
        Dim selected() As String = Me.Graph.dvRefs.Split(",")
        If dvRefs IsNot Nothing Then
            For Each item In dvRefs

                Dim i As New eref
                i.ref = item.Key
                i.name = item.Value
                If selected.Contains(CStr(item.Key)) Then
                    i.selected = True
                Else
                    i.selected = False
                End If
                GetEnergyDevicesRefs.Add(i)

            Next

        End If

    End Function
    ''' <summary>
    ''' Ensures Graph and GraphData exist and loads the saved display settings before building,
    ''' because each tab builder reads them.
    ''' </summary>
    Public Function BuildContent() As String
        Dim DisplayDiv As String = "DisplayTab"
        Dim EditDiv As String = "EditTab"
        Dim LinkDiv As String = "LinkTab"

        Dim sb As New System.Text.StringBuilder

        Dim tabs As jqTabs = New jqTabs("oTabs", PageName)

        If Me.Graph Is Nothing Then
            Me.Graph = HSDBEnergy.GetGraph(-1)
        End If

        If Me.Graph Is Nothing Then
            Me.Graph = New EnergyAPIModule.EnergyGraph

        End If

        If GraphData Is Nothing Then
            GraphData = New EnergyAPIModule.EnergyGraphData
        End If
        ' Both values are page-wide settings that persist between sessions.
        DisplaydvRefs = GetConfigSetting(PAGE_NAME, "Settings", "PagedvRefs")
        DisplayYAxis = GetConfigSetting(PAGE_NAME, "Settings", "DisplayYAxis")


        ' Adds the empty BlockUIDiv that postBackProc later fills with the overlay form.
        sb.Append(BuildBlockUI())

        Dim tabD As New Tab
        ' Tab clicks post the tab ids oTabD, oTabE and oTabL, which rebuild that tab's content.
        tabs.postOnTabClick = True
        tabD.tabTitle = "Display Graphs"
        tabD.tabDIVID = "oTabD"
        tabD.tabContent = "<div id='TabD_div'>" & BuildDisplayTab() & "</div>"
        tabs.tabs.Add(tabD)

        Dim tabE As New Tab
        tabE.tabTitle = "Edit Graph Layers"
        tabE.tabDIVID = "oTabE"
        tabE.tabContent = "<div id='TabE_div'>" & BuildEditTab() & "</div>"
        tabs.tabs.Add(tabE)

        Dim TabL As New Tab
        TabL.tabTitle = "Edit Graphs"
        TabL.tabDIVID = "oTabL"
        TabL.tabContent = "<div id='TabL_div'>" & BuildLinkTab() & "</div>"
        tabs.tabs.Add(TabL)

        ' Target of PostMessage and of the timer's clearing.
        sb.Append("<strong><div id='message'>&nbsp;</div></strong>")

        sb.Append(tabs.Build)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Each tab builder returns its wrapped HTML on first build, or queues it under the same div id
    ''' and returns Nothing when Rebuild is set.
    ''' </summary>
    Public Function BuildDisplayTab(Optional Rebuild As Boolean = False) As String
        Dim Name As String = "DisplayTab"
        Dim sb As New StringBuilder

        sb.Append(FormStart("frmGraphs1", "GraphData1", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td colspan='3'>&nbsp;</td></tr>")
        sb.Append(" <tr><td nowrap>" & BuildDisplayGraphDroplist(False) & "</td><td nowrap>" & BuildDisplayDeviceDropList(False) & "</td><td nowrap>" & BuildDisplayYAxisRadioButtons(False) & "</td></tr>")
        sb.Append(" <tr><td colspan='3'>" & BuildDisplayGraphicsArea(False) & "</td></tr>")
        sb.Append(" <tr><td colspan='3'>" & BuildGraphStatsArea(False) & "</td></tr>")
        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
    End Function

    Public Function BuildEditTab(Optional Rebuild As Boolean = False) As String
        Dim Name As String = "EditTab"
        Dim sb As New StringBuilder

        sb.Append(FormStart("frmGraphs2", "GraphData2", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td>&nbsp;</td></tr>")
        sb.Append(" <tr><td nowrap>" & BuildEditGraphDataDroplist(False) & "</td></tr>")
        sb.Append(" <tr><td>" & BuildGraphDataEditArea(False) & "</td></tr>")
        sb.Append(" <tr><td>" & BuildEditGraphicsArea(False) & "</td></tr>")
        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
    End Function

    Public Function BuildLinkTab(Optional Rebuild As Boolean = False) As String
        Dim Name As String = "LinkTab"
        Dim sb As New StringBuilder

        sb.Append(FormStart("frmGraphs3", "GraphData2", "Post"))
        sb.Append("<table border='0' cellpadding='0' cellspacing='0' width='1000'>")
        sb.Append(" <tr><td>&nbsp;</td></tr>")
        sb.Append(" <tr><td nowrap width='300'>" & BuildLinkGraphDataDroplist(False) & "</td><td>" & BuildButton("AddGraph") & "</td></tr>")
        sb.Append(" <tr><td colspan='2'>" & BuildLinkEditArea(False) & "</td></tr>")
        sb.Append("</table>")
        sb.Append(clsPageBuilder.FormEnd())

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
    End Function

    ''' <summary>
    ''' Builds the graph form: name, hidden ID, default checkbox, device list and a two-sided layer
    ''' selector that shows the layers linked to a saved graph as selected.
    ''' </summary>
    Public Function BuildLinkEditArea(Optional Rebuild As Boolean = False)
        Dim Name As String = "LinkEdit"
        Dim sb As New StringBuilder
        Dim jqsLayers As New jqSelector("Layers", PageName, True)
        Dim ID As Integer
        Dim LinkedIDs As New List(Of Integer)
        Dim item As KeyValuePair(Of Integer, String)

        ' The layer list is fetched only while the cache is empty.
        If GraphDataList.Count = 0 Then GraphDataList = HSDBEnergy.GetGraphDataIDs

        If Me.Graph.ID > 0 Then
            LinkedIDs = HSDBEnergy.GetGraphDataIDs(Me.Graph.ID)
        End If

        For Each item In GraphDataList
            jqsLayers.AddItem(item.Value, CStr(item.Key), LinkedIDs.Contains(item.Key))
        Next
        jqsLayers.allowAddingMoreSelections = False
        jqsLayers.id = "oLayers"
        jqsLayers.label = "Add/Remove Graph Layers"
        jqsLayers.labelLeft = "Available Layers"
        jqsLayers.labelRight = "Selected Layers"
        jqsLayers.JustValues = True

        sb.Append("<form id='frmLayers' name='LayersForm'  method='Post'>")
        sb.Append("<table>")
        ' The hidden GraphID travels with this form, which is how the delete and save postbacks
        ' know which graph they concern.
        sb.Append(" <tr><td>" & BuildTextBox("GraphName", Me.Graph.Name, 20, True) & "<input name='GraphID' type='hidden' value='" & Me.Graph.ID & "'></td><td>" & BuildCheckBox(IIf(Me.Graph.DefaultGraph, True, False), False) & "</td><td>" & BuildGraphDeviceDropList(False) & "</td><td>" & jqsLayers.Build & "</td><td>" & BuildButton("SaveGraph") & BuildButton("DeleteGraph") & "</td></tr>")
        sb.Append("</table>")
        sb.Append("</form>")

        If Rebuild Then
            divToUpdate.Add(Name, sb.ToString)
        Else
            Return "<div id='" & Name & "'>" & sb.ToString & "</div>"
        End If
    End Function

    ''' <summary>
    ''' Builds the layer editor form and wraps it in a sliding panel whose header carries an Add
    ''' button.
    ''' </summary>
    Public Function BuildGraphDataEditArea(Optional Rebuild As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim slidingDivName As String = "GraphEdit"

        ' append table
        sb.Append("<table border='0'>")
        sb.Append("<tr>")
        ' The hidden GraphDataID is what PopulateGraphData reads back, so a saved layer keeps its
        ' ID across form posts.
        sb.Append(" <td nowrap valign='center'>Layer Name:</td><td>" & BuildTextBox("GraphDataName", GraphData.Name, 20, True) & "<input name='GraphDataID' type='hidden' value='" & GraphData.ID & "'></td>")
        sb.Append(" <td colspan='6'>")
        sb.Append("  <table>")
        sb.Append("   <tr><td></td></tr>")
        sb.Append("   <tr><td>" & BuildButton("DeleteLayer") & "</td></tr>")
        sb.Append("  </table>")
        sb.Append(" </td>")
        ' End row
        sb.Append("</tr>")

        sb.Append("<tr>")
        sb.Append("<td colspan='8'>")
        sb.Append("<table border='0'>")
        sb.Append("<tr>")
        sb.Append("<td width='120'>Width:<br>" & BuildTextBox("Width", GraphData.Width, 5, True) & "</td>")
        sb.Append("<td width='120'>Height:<br>" & BuildTextBox("Height", GraphData.Height, 5, True) & "</td>")
        ' Mobile sizes have no visible input but are posted so PopulateGraphData doesn't lose
        ' them.
        sb.Append("<td width='120'>" & BuildHiddenField("MobileWidth", GraphData.MobileWidth) & "</td>")
        sb.Append("<td width='120'>" & BuildHiddenField("MobileHeight", GraphData.MobileHeight) & "</td>")
        sb.Append("<td width='120' nowrap>&nbsp;</td>")
        sb.Append("<td width='35' nowrap>Show:</td>")
        sb.Append("<td width='120' nowrap>" & BuildYAxisRadioButtons(GraphData.YAxis) & "</td>")
        sb.Append("</tr>")
        sb.Append("</table>")
        sb.Append("</td>")
        sb.Append("</tr>")
        ' Button Header
        sb.Append("<tr>")
        sb.Append("<td colspan='2'>Devices</td>")
        sb.Append("<td>Column Type</td>")
        sb.Append("<td>Column Interval</td>")
        sb.Append("<td colspan='3' align='Center'>Timespan Selection</td>")
        sb.Append("<td colspan='2'>&nbsp;</td>")
        sb.Append("</tr>")

        ' Button Bar
        sb.Append("<tr>")
        sb.Append("<td colspan='2'>" & BuildEditDeviceDropList(False) & "</td>")
        sb.Append("<td>" & BuildDroplist(eData.Type) & "</td>")
        sb.Append("<td>" & BuildDroplist(eData.Interval) & "</td>")
        sb.Append("<td nowrap>" & BuildRadioButtons(GraphData.DynamicCalc) & "</td>")
        sb.Append("<td width='240' align='right' nowrap>" & BuildDateArea(GraphData.DynamicCalc) & "</td>")
        sb.Append("<td>" & BuildButton("MakeGraphLayer") & "</td><td>" & BuildButton("SaveGraphLayer") & "</td></tr>")
        sb.Append("</tr>")

        ' close table
        sb.Append("</table>")

        ' Create tab from above;
        Dim s As New clsJQuery.jqSlidingTab(slidingDivName, PageName, False)
        ' Opens the panel for an existing layer and keeps it closed for a new one, unless an
        ' earlier action already chose.
        If TabOpened < 0 Then
            TabOpened = IIf(GraphData.ID > 0, 1, 0)
        End If
        s.initiallyOpen = TabOpened
        s.toolTip = "This is the Graph scene editing area."

        ' Add widget contents
        s.tab.AddContent(sb.ToString)
        s.tab.name = "stGraphData"
        s.tab.tabName.Unselected = "Create/Edit Graph:" & AddNBSP(4) & BuildButton("Add1")
        s.tab.tabName.Selected = "Create/Edit Graph:" & AddNBSP(4) & BuildButton("Add2")
        sb.Clear()
        sb.Append(s.Build)

        If Rebuild Then
            divToUpdate.Add(slidingDivName, sb.ToString)
        Else
            Return "<div id='" & slidingDivName & "'>" & sb.ToString & "</div>"
        End If

    End Function

    ''' <summary>
    ''' stat 9 computes current draw live, stat 10 fetches the whole stats batch described by stats,
    ''' and any other value fetches that single stat. With raw set, a single result comes back as
    ''' "title,value,cost" instead of a table row.
    ''' </summary>
    Public Function BuildGraphStatString(Title As String, stat As Integer, Optional stats As SortedList(Of System.Enum, String) = Nothing, Optional raw As Boolean = False) As String
        Dim dValues As New SortedList(Of Double, Single)
        Dim sFormat As String = ""
        Dim StatString As String
        Dim sTitle As String = ""
        Dim sValue As String = ""
        Dim sCount As String = ""
        Dim statsList As New List(Of AlvoTra.EnergyDatabase.eGraphStat)
        ' Currency symbol of the current culture, used for the cost column.
        Dim sCurrency As String = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name).NumberFormat.CurrencySymbol

        sFormat = "" &
            HTML_StartRow &
            HTML_StartCell("tablecell", 1) & "{0}</td>" &
            HTML_StartCell("tablecell", 1) & "{1}</td>" &
            HTML_StartCell("tablecell", 1) & "{2}</td></tr>" & vbCrLf
        ' Live current draw: device values are summed in watts and turned into kilowatts and cost
        ' per hour.
        If stat = 9 Then 'Current
            Dim Price_kWh As Double

            Dim value As Double = 0
            Dim p As Integer

            ' With no devices picked, the values of all listed devices whose modern type is 256
            ' with subtype 1 are summed, under the device list lock.
            If Me.Graph.dvRefs = "" Then
                SyncLock DeviceListSync.SyncRoot
                    For p = 0 To DeviceListSync.Count - 1
                        Dim d As DeviceClass = DeviceListSync.GetByIndex(p)
                        If d IsNot Nothing Then
                            If d.HSDeviceType IsNot Nothing Then
                                Dim devType = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(d.HSDeviceType)
                                If devType.Type = 256 Then
                                    If devType.SubType = 1 Then
                                        value += d.HSdevValue
                                    End If
                                End If
                            End If
                        End If
                    Next
                End SyncLock
            Else
                ' Picked refs are mapped to root devices: a root counts as itself and a child with
                ' exactly one associated device counts as that device. The "K" key makes a root
                ' reached twice count once, because the second Add throws and is ignored.
                Dim sRefs() As String = Me.Graph.dvRefs.Split(",")
                Dim references As New SortedList
                For p = 0 To sRefs.Length - 1
                    Dim sref As String = sRefs(p).Trim
                    If IsNumeric(sref) Then
                        Dim d As DeviceClass = GetDeviceByRef(Convert.ToInt32(sref))



                        If d IsNot Nothing Then
                            If d.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                Try
                                    references.Add("K" & d.HSRef.ToString, d.HSRef)
                                Catch ex As Exception
                                End Try
                            ElseIf d.HSRelationship = HomeSeerAPI.Enums.eRelationship.Child Then
                                If d.HSAssociatedDevices IsNot Nothing Then
                                    If d.HSAssociatedDevices.Count = 1 Then
                                        d = GetDeviceByRef(Convert.ToInt32(d.HSAssociatedDevices(0)))
                                        If d IsNot Nothing Then
                                            Try
                                                references.Add("K" & d.HSRef.ToString, d.HSRef)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
                If references.Count > 0 Then
                    Dim i As IDictionaryEnumerator
                    Dim v As DictionaryEntry
                    i = references.GetEnumerator
                    While i.MoveNext
                        v = i.Current
                        value += EnergyGetWattsByRef(v.Value)
                    End While
                End If

            End If


            Try
                ' Rate per kWh comes from the global setting, with ".13" as the default; if
                ' conversion fails the rate stays 0.
                Price_kWh = Convert.ToDouble(GetConfigSetting("", "Settings", "gEnergyRatekwh", ".13"))
            Catch ex As Exception

            End Try
            ' Watts to kilowatts, and cost per hour as kW times the rate, rounded to cents.
            ' Example: 2000 W at 0.13 gives 2 kWh and 0.26 per hour. A total of 0 or less is shown
            ' as 0.
            value = Math.Round(value, 1)
            If value > 0 Then
                dValues.Add(value / 1000, Math.Round((value / 1000) * Price_kWh, 2)) ' convert to kwh and return cost
            Else
                dValues.Add(0, 0)
            End If

        Else 'All other Graph Stats from EnergyDatabase
            'New feature provided on page = Projected Energy Usage
            'The code has been changed to pass stat = 10 as a call
            'for the date projections
            'Additional code has been added so that the above the of
            'stats are added to the database view and not one by one.

            If stat = 10 Then
                Try
                    ' The five stats are queried again on a first page load, when the graph's
                    ' devices change, or when the graph was generated more than 15 minutes ago;
                    ' otherwise the cached mReturnData is reused.
                    If NewPage = True Or StatdvRefs <> Me.Graph.dvRefs OrElse DateDiff(DateInterval.Minute, Me.Graph.DateGenerated, Now) > 15 Then
                        StatdvRefs = Me.Graph.dvRefs

                        For Each k As AlvoTra.EnergyDatabase.eGraphStat In stats.Keys
                            statsList.Add(k)
                        Next k
                        ' stats.Keys gives the stats in sorted order, so the rows returned line up
                        ' with stats.Values below.
                        mReturnData = HSDBEnergy.GetGraphStats(statsList, Me.Graph.dvRefs, 1)

                    End If
                Catch ex As Exception
                    Dim sError As String = ex.Message
                End Try
            Else
                dValues = HSDBEnergy.GetGraphStat(stat, Me.Graph.dvRefs)
            End If
        End If


        sTitle = Title
        sValue = "N/A"
        sCount = "N/A"
        ' Picks the first true case: nothing at all gives an N/A row, one value gives a single
        ' row, and anything else prints the five cached stat rows.
        Select Case True
            Case dValues.Count = 0 And IsNothing(mReturnData)
                StatString = String.Format(sFormat, sTitle, sValue, sCurrency & sCount)
            Case dValues.Count = 1
                sValue = dValues.Keys(0)
                sCount = dValues.Values(0)
                ' Only the live figure is a rate, so only it gets the "/hr" and "KWatts" suffixes.
                If stat = 9 Then sCount &= "/hr"
                If stat = 9 Then sValue &= " KWatts"
                If raw Then
                    StatString = sTitle & "," & sValue & "," & sCurrency & sCount
                Else
                    StatString = String.Format(sFormat, sTitle, sValue, sCurrency & sCount)
                End If
            Case Else
                ' Reads exactly five rows, one for each stat that BuildGraphStatsArea adds.
                For tmp = 0 To 4
                    sValue = mReturnData.GetValue(tmp, 0)
                    sCount = mReturnData.GetValue(tmp, 1)
                    sTitle = stats.Values(tmp)

                    StatString &= String.Format(sFormat, sTitle, sValue, sCurrency & sCount)

                Next

        End Select
        Return StatString

    End Function

    ''' <summary>
    ''' Builds the stats table: a header, the live "Current:" row, then the five summary rows from
    ''' one batched query.
    ''' </summary>
    Public Function BuildGraphStatsArea(Optional Rebuild As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim StatDiv As String = "GraphStats"
        Dim stats As New SortedList(Of System.Enum, String)
        Dim sCurrency As String = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name).NumberFormat.CurrencySymbol

        sb.Append(HTML_StartTable())
        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tableheader", 3))
        sb.Append("Statistics")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Description")
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Usage (kwh)")
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("Cost (" & sCurrency & ")")
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        ' The SortedList orders entries by enum value, not by insertion; the batched query and the
        ' row titles both follow that order.
        stats.Add(EnergyDatabase.eGraphStat.LastHour, "Last Hour:")
        stats.Add(EnergyDatabase.eGraphStat.Today, "Today:")
        stats.Add(EnergyDatabase.eGraphStat.ThisMonth, "This Month:")
        stats.Add(EnergyDatabase.eGraphStat.ProjectedDay, "Today Projected:")
        stats.Add(EnergyDatabase.eGraphStat.ProjectedMonth, "This Month Projected:")

        'Current Usage 
        sb.Append(BuildGraphStatString("Current:", 9))
        sb.Append(BuildGraphStatString("", 10, stats))
        sb.Append("</table>" & vbCrLf)
        If Rebuild Then
            divToUpdate.Add(StatDiv, sb.ToString)
        Else
            Return "<div id='" & StatDiv & "'>" & sb.ToString & "</div>"
        End If

    End Function

    ''' <summary>
    ''' The control id is "dl" plus Name, which is how postbacks arrive as dlDisplayGraphData,
    ''' dlEditGraphData or dlLinkGraphData, with the chosen id as the value.
    ''' </summary>
    Public Function BuildDataDroplist(ByVal Name As String, Optional Rebuild As Boolean = False) As String
        Dim Ddl As String = Name
        Dim sb As New StringBuilder
        Dim dl As New jqDropList("dl" & Name, PageName, True)
        Dim item As KeyValuePair(Of Integer, String)
        Dim GraphDict As SortedList(Of Integer, String)
        Dim Selected As Integer

        Select Case Name
            Case "DisplayGraphData"
                sb.Append("Select Graph: ")
                GraphDict = HSDBEnergy.GetGraphIDs(False)
                Selected = Graph.ID
            Case "EditGraphData"
                sb.Append("Select Layer: ")
                GraphDict = HSDBEnergy.GetGraphDataIDs
                Selected = GraphData.ID
            Case "LinkGraphData"
                sb.Append("Select Graph: ")
                GraphDict = HSDBEnergy.GetGraphIDs
                Selected = Graph.ID
        End Select
        ' "--Select--" has value 0, the ID of no saved graph or layer.
        dl.AddItem("--Select--", "0", False)
        If GraphDict IsNot Nothing Then
            For Each item In GraphDict

                dl.AddItem(item.Value, item.Key, item.Key = Selected)

            Next
        End If

        sb.Append(dl.Build)

        If Rebuild Then
            divToUpdate.Add(Ddl, sb.ToString)
        Else
            Return "<div id='" & Ddl & "'>" & sb.ToString & "</div>"
        End If
    End Function
    Public Function BuildLinkGraphDataDroplist(Optional Rebuild As Boolean = False) As String
        Return BuildDataDroplist("LinkGraphData", Rebuild)
    End Function
    Public Function BuildEditGraphDataDroplist(Optional Rebuild As Boolean = False) As String
        Return BuildDataDroplist("EditGraphData", Rebuild)
    End Function
    Public Function BuildDisplayGraphDroplist(Optional Rebuild As Boolean = False) As String
        Return BuildDataDroplist("DisplayGraphData", Rebuild)
    End Function


    'Builds a sortedlist showing Device RefId and Name of all devices.
    Public Function BuildDeviceDroplist(ByVal Name As String, Optional Rebuild As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim dl As New jqMultiSelect("dl" & Name, PageName, False)
        Dim DeviceID As Integer
        Dim item As KeyValuePair(Of Integer, String)
        Dim selected As Boolean
        Dim devs As String
        Dim Ddl As String = Name
        selected = True
        If dvRefs.Count = 0 Then
            dvRefs = HSDBEnergy.GetEnergyRefs()
        End If

        dl.label = "Select Devices"
        dl.width = 200
        Select Case Name
            Case "EditdvRefs"
                devs = IIf(GraphData.dvRefs Is Nothing, "", GraphData.dvRefs)
            Case Else
                If Me.Graph.dvRefs Is Nothing OrElse Me.Graph.dvRefs = "" Then
                    Me.Graph.dvRefs = String.Join(",", dvRefs.Keys)
                End If
                devs = Me.Graph.dvRefs
        End Select
        ' Pipe-wrapping allows whole-ref matching. Example: "5,15" becomes "|5|15|", where "|1|"
        ' isn't found even though "15" contains a 1.
        devs = "|" & devs.Replace(",", "|") & "|"

        If dvRefs IsNot Nothing Then
            ' A new graph's list is shown all checked on each build, so it is collected afresh.
            If Name = "GraphdvRefs" And Me.Graph.ID = 0 Then GraphdvRefs = ""
            For Each item In dvRefs
                ' An unsaved graph (ID 0) shows every device checked.
                If devs.Contains("|" & CStr(item.Key) & "|") Or Me.Graph.ID = 0 Then
                    selected = True
                Else
                    selected = False
                End If
                dl.AddItem(item.Value, CStr(item.Key), selected)
                If Name = "GraphdvRefs" And Me.Graph.ID = 0 Then
                    GraphdvRefs &= item.Key & "|"
                End If
            Next
            ' Drops the trailing pipe left by the collecting loop. Example: devices 3 and 7 give
            ' "3|7|", which becomes "3|7".
            If Right(GraphdvRefs, 1) = "|" Then
                GraphdvRefs = Left(GraphdvRefs, GraphdvRefs.Length - 1)
            End If
        End If

        sb.Append(dl.Build)

        If Rebuild Then
            divToUpdate.Add(Ddl, sb.ToString)
        Else
            Return "<div id='" & Ddl & "'>" & sb.ToString & "</div>"
        End If
    End Function
    Public Function BuildEditDeviceDropList(Optional Rebuild As Boolean = False) As String
        Return BuildDeviceDroplist("EditdvRefs", False)

    End Function
    Public Function BuildDisplayDeviceDropList(Optional Rebuild As Boolean = False) As String
        Return BuildDeviceDroplist("DisplaydvRefs", False)
    End Function
    Public Function BuildGraphDeviceDropList(Optional Rebuild As Boolean = False) As String
        Return BuildDeviceDroplist("GraphdvRefs", False)
    End Function


    ''' <summary>
    ''' Dynamic layers show a timespan and go-back amount, each with an interval droplist; static
    ''' layers show start and end date pickers, defaulting to today when no date is set.
    ''' </summary>
    Public Function BuildDateArea(Optional Dynamic As Boolean = False, Optional Rebuild As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim DateDivName As String = "Dates"

        If Dynamic Then
            Dim GoBack As Integer = GraphData.GoBack
            Dim Timespan As Integer = GraphData.Timespan
            sb.Append("Show Data For " & BuildTextBox("Timespan", Timespan, 2, True) & BuildDroplist2("tsInterval", False, True) & "<br>")
            sb.Append("Go Back " & BuildTextBox("GoBack", GoBack, 2, True) & BuildDroplist2("gbInterval", False, True))
        Else
            Dim j As New jqDatePicker("StartDate", Nothing, PageName, False, ",")
            j.multipleDates = False
            j.allowWildcards = False
            j.defaultDate = IIf(Not GraphData.StartDate.HasValue, Now.Date, GraphData.StartDate)
            j.size = 12
            sb.Append(j.Build)
            j = New jqDatePicker("EndDate", Nothing, PageName, False, ",")
            j.multipleDates = False
            j.allowWildcards = False
            j.defaultDate = IIf(Not GraphData.EndDate.HasValue, Now.Date, GraphData.EndDate)
            j.size = 12
            sb.Append(j.Build)
        End If

        If Rebuild Then
            divToUpdate.Add(DateDivName, sb.ToString)
        Else
            Return "<div id='" & DateDivName & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The value is HTML-encoded so quotes in it can't break the attribute.
    ''' </summary>
    Public Function BuildHiddenField(ByVal Name As String, ByVal Value As String) As String
        Return "<input type='hidden' name='" & Name & "' ' value='" & HttpUtility.HtmlEncode(Value) & "'>"
    End Function

    ''' <summary>
    ''' For a saved layer the box is a jqTextBox with id "o" plus Name that posts on change
    ''' (oTimespan, oGoBack, oGraphName); otherwise it is a plain input sent with the form. The
    ''' choice depends on GraphData.ID even for the graph name box.
    ''' </summary>
    Public Function BuildTextBox(ByVal Name As String, ByVal Value As String, Optional ByVal size As Integer = 15, Optional ByVal ToSubmit As Boolean = False) As String
        If ToSubmit And GraphData.ID > 0 Then
            Dim j As New jqTextBox(Name, "", Value, PageName, size, True)
            j.id = "o" & Name
            Return j.Build
        Else
            Return "<input type='text' name='" & Name & "' size='" & size & "' value='" & HttpUtility.HtmlEncode(Value) & "'>"
        End If
    End Function

    ''' <summary>
    ''' Posts id DefaultGraph with "checked" or "unchecked", which postBackProc handles for saved
    ''' graphs.
    ''' </summary>
    Public Function BuildCheckBox(ByVal Checked As Boolean, Optional Rebuild As Boolean = False) As String
        Dim CheckDiv As String = "DefaultCheckbox"
        Dim sb As New StringBuilder
        Dim Chk As New jqCheckBox("DefaultGraph", "Is Default:", PageName, True, False)

        Chk.checked = Checked
        Chk.LabelOnLeft = True

        sb.Append(Chk.Build)
        If Rebuild Then
            divToUpdate.Add(CheckDiv, sb.ToString)
        Else
            Return "<div id='" & CheckDiv & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function

#Region "Radio Buttons"

    ''' <summary>
    ''' Posts rDynamic with "0" for static and "1" for dynamic.
    ''' </summary>
    Public Function BuildRadioButtons(Optional Selected As eRadioButton = eRadioButton._Static) As String
        Dim rb As New jqRadioButton("rDynamic", PageName, False)
        Dim sb As New StringBuilder
        rb.values.Add("Static", "0")
        rb.values.Add("Dynamic", "1")
        rb.checked = Selected.ToInt
        sb.Append(rb.Build)
        Return sb.ToString
    End Function
    ''' <summary>
    ''' The axis choice is disabled for a multi-layered graph; otherwise changes post DisplayYAxis
    ''' with the eYAxisType value.
    ''' </summary>
    Public Function BuildDisplayYAxisRadioButtons(Optional Rebuild As Boolean = False) As String
        Dim sb As New StringBuilder
        Dim divName As String = "DisplayYAxis"
        Dim rb As New jqRadioButton("DisplayYAxis", PageName, False)
        If Me.Graph.MultiLayered Then
            rb.enabled = False
        End If
        rb.buttonset = False
        rb.values.Add(eYAxisType.Usage.Description, CInt(eYAxisType.Usage))
        rb.values.Add(eYAxisType.Cost.Description, CInt(eYAxisType.Cost))
        rb.checked = Me.Graph.YAxis
        sb.Append(rb.Build)

        If Rebuild Then
            divToUpdate.Add(divName, sb.ToString)
        Else
            Return "<div id='" & divName & "'>" & sb.ToString & "</div>"
        End If
        Return sb.ToString
    End Function
    Public Function BuildYAxisRadioButtons(Optional Selected As eYAxisType = eYAxisType.Usage) As String
        Dim rb As New jqRadioButton("rYAxis", PageName, False)
        Dim sb As New StringBuilder


        rb.buttonset = False
        rb.values.Add(eYAxisType.Usage.Description, CInt(eYAxisType.Usage))
        rb.values.Add(eYAxisType.Cost.Description, CInt(eYAxisType.Cost))
        rb.checked = Selected.ToInt
        sb.Append(rb.Build)
        Return sb.ToString
    End Function
#End Region


    ''' <summary>
    ''' The control id becomes "o" plus the enum name, such as oType or oInterval. Posting on change
    ''' is turned off for a layer with no ID, whose values are only sent with the whole form.
    ''' </summary>
    Public Function BuildDroplist(ByVal EnumType As eData, Optional ByVal Rebuild As Boolean = False, Optional ByVal Name As String = "", Optional ByVal ToSubmit As Boolean = False) As String
        Dim ea As Array
        Dim item As Object
        Dim sb As New StringBuilder
        Dim Selected As Integer
        Dim Ddl As String
        Select Case EnumType
            Case eData.Type
                ea = System.Enum.GetValues(GetType(eType))
                Selected = GraphData.Type
            Case eData.Interval
                ea = System.Enum.GetValues(GetType(eInterval))
                Selected = GraphData.Interval
            Case Else
        End Select
        If GraphData.ID = 0 Then ToSubmit = False
        If Name = "" Then Name = EnumType.ToString
        Ddl = Name
        Dim dl As New jqDropList("o" & Name, PageName, ToSubmit)
        ' An empty value marks "--Select--".
        dl.AddItem("--Select--", "", False)
        For Each item In ea
            dl.AddItem(item.ToString, CStr(item), item = Selected)
        Next

        sb.Append(dl.Build)

        If Rebuild Then
            divToUpdate.Add(Ddl, sb.ToString)
        Else
            Return "<div id='" & Ddl & "'>" & sb.ToString & "</div>"
        End If
    End Function


    ''' <summary>
    ''' Builds the interval lists of the dynamic date area with ids otsInterval and ogbInterval; it
    ''' always returns the HTML and never queues it.
    ''' </summary>
    Public Function BuildDroplist2(ByVal Name As String, Optional ByVal Rebuild As Boolean = False, Optional ByVal ToSubmit As Boolean = False) As String
        Dim ea As Array
        Dim item As Object
        Dim sb As New StringBuilder
        Dim Selected As Integer
        ea = System.Enum.GetValues(GetType(eInterval))

        Select Case Name
            Case "tsInterval"
                Selected = GraphData.tsInterval
            Case "gbInterval"
                Selected = GraphData.gbInterval
            Case Else
                Selected = GraphData.Interval
        End Select
        If GraphData.ID = 0 Then ToSubmit = False
        Dim dl As New jqDropList("o" & Name, PageName, ToSubmit)
        dl.AddItem("--Select--", "", False)
        For Each item In ea
            dl.AddItem(item.ToString, CStr(item), item = Selected)
        Next

        sb.Append(dl.Build)

        Return sb.ToString


    End Function

    ''' <summary>
    ''' The img tag is written only when Dir finds some file in the image folder, so an area with no
    ''' image is rendered as an empty div.
    ''' </summary>
    Private Function BuildGraphicsArea(ByVal Name As String, Optional ByVal Rebuild As Boolean = False, Optional ByVal ShowImage As Boolean = True) As String
        Dim ID As String = Name
        Dim sb As New StringBuilder
        Dim ImagePresent As String
        If ShowImage Then
            ImagePresent = Dir(DirGraphPath)
            Select Case Name
                Case "EditGraphics"
                    HTMLGraphPath = HTMLPath & LayerImage
                Case Else
                    HTMLGraphPath = HTMLPath & GraphImage
            End Select


            If ImagePresent.Length > 0 Then
                ' The random query value makes the browser fetch the overwritten file instead of a
                ' cached copy.
                sb.Append("<img src='" & HTMLGraphPath & "?random=" & rnd.Next().ToString & "' alt='Energy Graph'>")
            End If
        End If

        If Rebuild Then
            divToUpdate.Add(ID, sb.ToString)
        Else
            Return "<div id='" & ID & "'>" & sb.ToString & "</div>"
        End If
        Return ""
    End Function

    Private Function BuildLinkGraphicsArea(Optional Rebuild As Boolean = False) As String

        Return BuildGraphicsArea("LinkGraphics", Rebuild)
    End Function

    ''' <summary>
    ''' Only a rebuild renders the layer and shows its image; on first page load the edit area stays
    ''' empty.
    ''' </summary>
    Private Function BuildEditGraphicsArea(Optional Rebuild As Boolean = False) As String
        If Rebuild Then
            CreateGraphLayer(GraphData)
        End If
        Dim ShowImage As Boolean
        If Rebuild Then
            ShowImage = True
        End If
        Return BuildGraphicsArea("EditGraphics", Rebuild, ShowImage)
    End Function

    ''' <summary>
    ''' Renders again when the image is over 15 minutes old, when another graph is selected, or when
    ''' forced. Example: generated at 10:00, a call at 10:16 gives a DateDiff of 16 and triggers a
    ''' render.
    ''' </summary>
    Public Function BuildDisplayGraphicsArea(Optional Rebuild As Boolean = False, Optional bCreateGraph As Boolean = False) As String
        If DateDiff(DateInterval.Minute, Me.Graph.DateGenerated, Now) > 15 Or Me.LastGraphID <> Me.Graph.ID Or bCreateGraph Then
            CreateGraph(Me.Graph)
            ' During the first page load the stats are already part of the tab, so no separate
            ' update is queued.
            If Not NewPage Then BuildGraphStatsArea(True)
            LastGraphID = Me.Graph.ID
            Me.Graph.DateGenerated = Now()
        End If
        Return BuildGraphicsArea("DisplayGraphics", Rebuild)

    End Function
    ''' <summary>
    ''' Button ids are "o" plus Name, matching the postBackProc cases. Save is hidden for a saved
    ''' graph or a locked layer, and Delete Graph is hidden for an unsaved graph; a hidden button
    ''' renders as a non-breaking space.
    ''' </summary>
    Public Function BuildButton(ByVal Name As String) As String
        Dim label As String = ""
        Dim b As New jqButton(Name, "", PageName, True)
        Dim icon As String = ""
        Dim visible As Boolean = True
        Select Case Name
            Case "MakeGraphLayer"
                label = "Create"
            Case "SaveGraphLayer"
                If GraphData.IsLocked Then
                    visible = False
                    Exit Select
                End If
                label = "Save"
            Case "SaveGraph"
                If Me.Graph.ID > 0 Then
                    visible = False
                    Exit Select
                End If
                label = "Save"
            Case "Add1", "Add2", "AddGraph"
                icon = "/images/HomeSeer/ui/Add_Below.png"
            Case "DeleteLayer"
                icon = "/images/HomeSeer/ui/Delete.png"
            Case "DeleteGraph"
                If Me.Graph.ID = 0 Then
                    visible = False
                Else
                    icon = "/images/HomeSeer/ui/Delete.png"
                End If


        End Select
        If visible Then
            b.id = "o" & Name
            b.imagePathNormal = icon
            b.label = label
            Return b.Build
        Else
            Return "&nbsp;"
        End If
    End Function

#End Region

#Region "Saving"

    ''' <summary>
    ''' Shows the text in the message div and starts the page timer, whose postbacks later clear it
    ''' (see TimerEnabled).
    ''' </summary>
    Public Sub PostMessage(ByVal sMessage As String)
        divToUpdate.Add("message", sMessage)
        pageCommands.Add("starttimer", "")
        TimerEnabled = True
    End Sub

    ''' <summary>
    ''' The database returns the graph's ID, new or existing, and it is always written to Me.Graph,
    ''' whatever object was passed in.
    ''' </summary>
    Public Sub SaveGraph(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraph)
        Dim GraphID As Integer = HSDBEnergy.SaveGraph(Data)
        Me.Graph.ID = GraphID
    End Sub

    ''' <summary>
    ''' Saves through the host interface, stores the returned ID in GraphData, and confirms on
    ''' screen.
    ''' </summary>
    Public Sub SaveGraphData(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData)
        Dim DataID As Integer = hsiface.Energy_SaveGraphData(Data)
        GraphData.ID = DataID
        PostMessage("Data Saved")
    End Sub

    Public Sub SaveGraphLinks(Layers As String)
        If Me.Graph.ID > 0 Then
            Dim IDs As New List(Of Integer)
            ' Layers is a comma-separated list of integers. Nothing or "", when no layer is
            ' picked, gives no IDs, so the graph's links are cleared.
            Dim parts() As String = If(Layers, "").Split({","c}, StringSplitOptions.RemoveEmptyEntries)

            ' Integer.Parse throws on any entry that isn't a whole number.
            IDs.AddRange(Array.ConvertAll(parts, Function(str) As Integer
                                                     Return Integer.Parse(str)
                                                 End Function))
            ' Replaces the graph's links with exactly these layer ids.
            HSDBEnergy.SaveGraphLinks(Me.Graph.ID, IDs)
        Else
            LayerList = Layers
        End If

    End Sub

#End Region

#Region "Graph Shape"

    ''' <summary>
    ''' Month is 2627424 seconds, about 30.41 days; Quarter is three Months; Year is 365 days. An
    ''' unlisted value returns 0.
    ''' </summary>
    Public Function ConvertToSeconds(ByVal Interval As eInterval) As Integer

        Select Case Interval
            Case eInterval.Minute
                Return 60
            Case eInterval.Hour
                Return 3600
            Case eInterval.Day
                Return 86400
            Case eInterval.Week
                Return 604800
            Case eInterval.Month
                Return 2627424
            Case eInterval.Quarter
                Return 7882272
            Case eInterval.Year
                Return 31536000
        End Select

    End Function

    ''' <summary>
    ''' Moves a date back to the start of its interval. Minute and Day work by formatting to the
    ''' culture's short date/time pattern and parsing back, which drops the finer parts those
    ''' patterns leave out.
    ''' </summary>
    Public Function SetToIntervalFirst(ByVal CurrentDate As Date, ByVal Interval As eInterval) As Date
        Dim sdate As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        Dim stime As String = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern

        Select Case Interval
            Case eInterval.Minute
                CurrentDate = CurrentDate.ToString(sdate & " " & stime)
            Case eInterval.Hour
                CurrentDate = CurrentDate.ToString(sdate & " " & stime)
                CurrentDate = DateAdd(DateInterval.Minute, -CurrentDate.Minute, CurrentDate)
            Case eInterval.Day
                CurrentDate = CurrentDate.ToString(sdate)
            Case eInterval.Week
                ' Moves back by the weekday number to Sunday. Example: a Wednesday, DayOfWeek 3,
                ' moves back 3 days and is then cut to midnight.
                CurrentDate = DateAdd(DateInterval.Weekday, -CInt(CurrentDate.DayOfWeek), CurrentDate)
                CurrentDate = CurrentDate.ToString(sdate)
            Case eInterval.Month
                CurrentDate = DateAdd(DateInterval.Day, 1 - CurrentDate.Day, CurrentDate)
                CurrentDate = CurrentDate.ToString(sdate)
            Case eInterval.Quarter
                'First move to beginning of month, then figure out the first day of the quarter.
                CurrentDate = DateAdd(DateInterval.Day, 1 - CurrentDate.Day, CurrentDate)
                ' From the first of the month, a second or third month of a quarter moves back one
                ' or two months. Example: month 5 goes to month 4, month 12 to month 10.
                Select Case CurrentDate.Month
                    Case 2, 5, 8, 11
                        CurrentDate = DateAdd(DateInterval.Month, -1, CurrentDate)
                    Case 3, 6, 9, 12
                        CurrentDate = DateAdd(DateInterval.Month, -2, CurrentDate)
                End Select
                CurrentDate = CurrentDate.ToString(sdate)
            Case eInterval.Year
                ' Day 1 first, then month 1, which gives January 1.
                CurrentDate = DateAdd(DateInterval.Day, 1 - CurrentDate.Day, CurrentDate)
                CurrentDate = DateAdd(DateInterval.Month, 1 - CurrentDate.Month, CurrentDate)
                CurrentDate = CurrentDate.ToString(sdate)
        End Select
        Return CurrentDate

    End Function

#End Region

#Region "Create Image"

    ''' <summary>
    ''' Wraps one layer in a throwaway graph linked only to that layer's ID. IsLayer makes
    ''' CreateGraph plot Me.GraphData instead of the stored copy and write the layer preview file.
    ''' </summary>
    Public Sub CreateGraphLayer(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData)

        Dim LayerGraph As New HomeSeerAPI.EnergyAPIModule.EnergyGraph
        LayerGraph.Name = Data.Name
        LayerGraph.LinkedIDs = Data.ID
        CreateGraph(LayerGraph, False, True)

    End Sub

    ''' <summary>
    ''' Creates an image of points plotted from dates.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="IsMobile"></param>
    ''' <remarks></remarks>
    Public Function CreateGraph(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraph, Optional ByVal IsMobile As Boolean = False, Optional ByVal IsLayer As Boolean = False) As Image
        ' Renders a graph from its layers. On error the problem is logged and Nothing is returned;
        ' only the mobile path returns an image.
        Dim GraphName As String = Data.Name
        Dim g As Global.Scheduler.Graph
        ' Four line colours, reused in turn across layers.
        Dim LineColors(3) As Color
        Dim ColorIndex As Integer = 0
        Dim LayerIDs As New List(Of Integer)
        Dim i As Integer
        Dim NumLayers As Integer
        Dim GraphParts() As String
        Dim GraphData As HomeSeerAPI.EnergyAPIModule.EnergyGraphData

        Dim blnFirstGraphPane As Boolean = True
        ' Appearance values by position: 0 outer background, 1 chart background, 2 and 3 the first
        ' two line colours, 4 the fill angle, where 0 means solid, 5 font colour, 6 Y-axis colour
        ' and 7 X-axis colour.
        GraphParts = Data.AdditionalParameters.Split(",")
        Try
            g = New Global.Scheduler.Graph(Data.Width, Data.Height)
            With g.GraphPane

                'Set Layers
                If Data.LinkedIDs = "" Then
                    ' With no explicit LinkedIDs, the layers linked to the graph in the database
                    ' are used; CreateGraphLayer supplies one ID here.
                    LayerIDs = HSDBEnergy.GetGraphDataIDs(Data.ID)
                Else
                    Dim strLayers() As String = Data.LinkedIDs.Split(",")
                    LayerIDs.AddRange(Array.ConvertAll(strLayers, Function(str) As Integer
                                                                      Return Integer.Parse(str)
                                                                  End Function))
                End If

                'Turn legend on in case "remove all datarefs" was previously selected.
                If LayerIDs.Count > 1 Then
                    'Show a legend
                    .Legend.IsVisible = True
                    .Legend.Border.IsVisible = False
                    .Legend.Position = LegendPos.Float
                    .Legend.Location = New Location(1, 0.019999999552965164, CoordType.ChartFraction, AlignH.Right, AlignV.Top)
                Else
                    .Legend.IsVisible = False
                End If

                'General Properties	
                .Title.Text = GraphName
                .XAxis.Title.Text = "Time"
                .XAxis.MajorTic.IsOpposite = False
                .XAxis.MinorTic.IsOpposite = False
                .YAxis.MajorTic.IsOpposite = False
                .YAxis.MinorTic.IsOpposite = False
                .X2Axis.IsVisible = False
                .Y2Axis.IsVisible = False
                .Border.IsVisible = False
                .Chart.Border.IsVisible = False
                .YAxis.MajorGrid.IsVisible = True

                Dim GraphBackgroundColor As Color = ColorTranslator.FromHtml(GraphParts(0))
                Dim InnerBackgroundColor As Color = ColorTranslator.FromHtml(GraphParts(1))
                LineColors(0) = ColorTranslator.FromHtml(GraphParts(2))
                LineColors(1) = ColorTranslator.FromHtml(GraphParts(3))
                LineColors(2) = Color.Yellow
                LineColors(3) = Color.Black

                ' An angle of 0 gives a flat fill in the chosen colour; any other value gives a
                ' gradient from white to that colour at that angle.
                If GraphParts(4) = 0 Then
                    .Fill = New Fill(GraphBackgroundColor, GraphBackgroundColor, CSng(GraphParts(4)))
                Else
                    .Fill = New Fill(Color.White, GraphBackgroundColor, CSng(GraphParts(4)))
                End If

                If GraphParts(4) = 0 Then
                    .Chart.Fill = New Fill(InnerBackgroundColor, InnerBackgroundColor, CSng(GraphParts(4)))
                Else
                    .Chart.Fill = New Fill(Color.White, InnerBackgroundColor, CSng(GraphParts(4)))
                End If

                .XAxis.Type = AxisType.Text
                Dim FontColor As Color = ColorTranslator.FromHtml(GraphParts(5))

                .Title.FontSpec.FontColor = FontColor
                .XAxis.Scale.FontSpec.FontColor = FontColor
                .YAxis.Scale.FontSpec.FontColor = FontColor
                .XAxis.Title.FontSpec.FontColor = FontColor
                .YAxis.Title.FontSpec.FontColor = FontColor
                If .Legend.IsVisible Then
                    .Legend.FontSpec.FontColor = FontColor
                    .Legend.Fill.Color = GraphBackgroundColor
                End If

                Dim YAxisColor As Color = ColorTranslator.FromHtml(GraphParts(6))
                Dim XAxisColor As Color = ColorTranslator.FromHtml(GraphParts(7))

                .YAxis.Color = YAxisColor
                .YAxis.MajorTic.Color = YAxisColor
                .YAxis.MinorTic.Color = YAxisColor
                .XAxis.Color = XAxisColor
                .XAxis.MajorTic.Color = XAxisColor
                .XAxis.MinorTic.Color = XAxisColor
                ' Grid lines take the outer background colour.
                .YAxis.MajorGrid.Color = GraphBackgroundColor
                .YAxis.MajorGrid.DashOff = 0

                .XAxis.Scale.FontSpec.Angle = 0
                .XAxis.MajorTic.Size = 5
                'Loop through layers
                NumLayers = LayerIDs.Count - 1
                For Each i In LayerIDs
                    If IsLayer Then
                        ' A preview plots the in-memory layer, so unsaved edits show.
                        GraphData = Me.GraphData
                    Else
                        GraphData = HSDBEnergy.GetGraphData(i)
                    End If

                    ' The first layer picks up the axis chosen on the Display tab and the flag is
                    ' cleared. Otherwise the first layer's stored axis is copied into Me.Graph, so
                    ' the display radio buttons follow it.
                    If YAxisChanged Then
                        GraphData.YAxis = Data.YAxis
                        YAxisChanged = False
                    Else
                        If Not Me.Graph Is Nothing And blnFirstGraphPane Then
                            Me.Graph.YAxis = GraphData.YAxis
                        End If
                    End If
                    'Dataview references should be passed differently.
                    If Data.dvRefs <> "" Then
                        ' A graph-level device list overrides each layer's own.
                        GraphData.dvRefs = Data.dvRefs
                    End If

                    'GraphingView should specify y axis
                    GraphData.AdditionalParameters = Data.AdditionalParameters
                    ' Only the first call sets the Y-axis title and the X-axis labels; later
                    ' layers add only their series.
                    GeneratePaneLayer(GraphData, g.GraphPane, LineColors(ColorIndex), blnFirstGraphPane)
                    ColorIndex += 1
                    ' Colours wrap, so a fifth layer reuses the first colour.
                    If ColorIndex = LineColors.GetLength(0) Then ColorIndex = 0
                    blnFirstGraphPane = False
                Next

                'Calculate the Axis Scale Ranges
                Try
                    ' Scale ranges are computed only after every layer is added; a failure is
                    ' logged and the image is still saved.
                    g.AxisChange()
                Catch ex As Exception
                    WriteMon("Error0", "Error in AxisChange:" & ex.Message)
                End Try

                Try
                    If Not System.IO.Directory.Exists(DirGraphPath) Then
                        System.IO.Directory.CreateDirectory(DirGraphPath)
                    End If
                Catch ex As Exception
                    WriteMon("Error1", "Error saving image:" & ex.Message)
                End Try
                If IsMobile Then
                    Return g.GenerateImage()
                End If
                If IsLayer Then
                    AppGraphPath = DirGraphPath & LayerImage
                Else
                    AppGraphPath = DirGraphPath & GraphImage
                End If

                ' Writes to the layer or graph file chosen above; the function returns Nothing on
                ' this path.
                g.SaveToImage(AppGraphPath, Global.Scheduler.Graph.ImageTypes.jpeg)
            End With
        Catch ex As Exception
            WriteMon("Error", ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a pane of energy graph data.
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <param name="oPane"></param>
    ''' <param name="oColor"></param>
    ''' <param name="InitialLayer"></param>
    ''' <remarks></remarks>
    Public Sub GeneratePaneLayer(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData, ByRef oPane As GraphPane, Optional ByVal oColor As Color = Nothing, Optional ByRef InitialLayer As Boolean = True)
        ' Builds one series: works out the date range, loads history, spreads each energy record
        ' over fixed-length buckets as rows of a table, sums the rows into points, and adds the
        ' series as bar, line, pie or candlestick. Any exception is logged and the pane keeps what
        ' was added before it.
        Dim PointPairData As New PointPairList
        Dim Points As Single
        Dim PointSum As Double = 0
        Dim PPP As PointPair = Nothing
        Dim GraphHistory As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        Dim T_EnergyData As New HomeSeerAPI.EnergyAPIModule.EnergyData(HomeSeerAPI.EnergyAPIModule.enumEnergyDirection.CalculatedUsage)
        Dim LastAmount_Rate As Single = 0
        Dim LastAmount_Duration As Single = 0
        Dim LastAmount_remaining As Single = 0
        Dim i As Integer
        Dim j As Integer
        Dim dPie() As Double = Nothing
        Dim Title As String = Data.Name
        Dim tempSpan As TimeSpan
        Dim LineColors(3) As Color
        Dim ColorIndex As Integer = 0
        Dim cult As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        Dim sDatePattern As String = cult.DateTimeFormat.ShortDatePattern
        Dim sDateSeparator As String = cult.DateTimeFormat.DateSeparator
        Dim sTimePattern As String = cult.DateTimeFormat.LongTimePattern
        Dim sXAxisPattern As String
        Dim sCurrency As String = cult.NumberFormat.CurrencySymbol
        Dim dtDateData As System.Data.DataTable
        Dim drvDateData() As System.Data.DataRow
        Dim intCurDate As Integer = 0

        'Calculate the data first.
        Try
            Dim PointInterval As Single
            Dim ModifiedStartDate As Date
            Dim ModifiedEndDate As Date
            Dim IntervalIndex As Integer = 0

            Dim CurrentDate As Date
            Dim PointBeginDate As Date
            Dim PointEndDate As Date
            Dim LastPointEndDate As Date
            Dim DateList As TimeSpan
            Dim DateListIntervals As Integer
            Dim CurrentDateSeconds As Integer
            Dim ZoomWindowPointInterval As Integer
            Dim ZoomWindowDateList As TimeSpan
            Dim ZoomWindowDateListIntervals As Integer
            Dim DateInterval As DateInterval

            'Dynamic sets the size of the data graph on a dataset.
            If Data.DynamicCalc Then
                'Figure out start and end dates using interval and timespan
                'PointInterval is the size of the interval for each Point to be built.

                PointInterval = ConvertToSeconds(Data.gbInterval)
                ' Dynamic range: the start is now minus GoBack units of gbInterval, moved back to
                ' the start of that unit; the end is Timespan units of tsInterval later, minus one
                ' second. Example: GoBack 2 days and Timespan 1 week start at midnight two days
                ' ago and end 604799 seconds later, at 23:59:59.
                ModifiedStartDate = DateAdd(DateInterval.Second, -Data.GoBack * PointInterval, Now)
                ModifiedStartDate = SetToIntervalFirst(ModifiedStartDate, Data.gbInterval)

                'ModifiedStartDate represents the overall start of the drawing on the X axis
                'PointInterval is used to calculate the ModifiedEndDate     
                PointInterval = ConvertToSeconds(Data.tsInterval)
                ModifiedEndDate = DateAdd(DateInterval.Second, -1, DateAdd(DateInterval.Second, Data.Timespan * PointInterval, ModifiedStartDate))
            Else
                ModifiedStartDate = Data.StartDate
                ModifiedEndDate = Data.EndDate
                ' A static range runs to 23:59:59 on its end date.
                ModifiedEndDate = DateAdd(DateInterval.Hour, 23 - ModifiedEndDate.Hour, ModifiedEndDate)
                ModifiedEndDate = DateAdd(DateInterval.Minute, 59 - ModifiedEndDate.Minute, ModifiedEndDate)
                ModifiedEndDate = DateAdd(DateInterval.Second, 59 - ModifiedEndDate.Second, ModifiedEndDate)
            End If

            ' The computed range is written back into the layer object, which for a preview is
            ' Me.GraphData itself.
            Data.StartDate = ModifiedStartDate
            Data.EndDate = ModifiedEndDate

            GraphHistory = GetHistory(Data)
            'Now Build the Points, taking into account the interval of each amount

            PointInterval = ConvertToSeconds(Data.Interval) 'Interval now represents the interval that each Sum session will build.

            ' After the history query the layer's end date is stored as a plain date.
            Data.EndDate = CDate(ModifiedEndDate.ToString(sDatePattern))
            Dim EndDateEndOfDay As Date

            Dim StartDateFirstOfInterval As Date = ModifiedStartDate
            Dim EndDateFirstOfInterval As Date = ModifiedEndDate

            DateList = EndDateFirstOfInterval - StartDateFirstOfInterval

            'print modified Values based on calendar settings
            If Data.DynamicCalc = 0 Then    'Not Dynamic
                ' Static ranges are widened to whole calendar units: weeks run Sunday to Saturday,
                ' months from the first to the last day, quarters to the quarter's first month and
                ' forward to its last month, and years from January 1 to December 31.
                Select Case Data.Interval
                    Case EnergyAPIModule.eGraphInterval.Week
                        StartDateFirstOfInterval = DateAdd(DateInterval.Day, -StartDateFirstOfInterval.DayOfWeek, StartDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, 6 - EndDateFirstOfInterval.DayOfWeek, EndDateFirstOfInterval)
                    Case EnergyAPIModule.eGraphInterval.Month
                        StartDateFirstOfInterval = DateAdd(DateInterval.Day, 1 - StartDateFirstOfInterval.Day, StartDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, 1 - EndDateFirstOfInterval.Day, EndDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Month, 1, EndDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, -1, EndDateFirstOfInterval)
                    Case EnergyAPIModule.eGraphInterval.Quarter
                        StartDateFirstOfInterval = DateAdd(DateInterval.Day, 1 - StartDateFirstOfInterval.Day, StartDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, 1 - EndDateFirstOfInterval.Day, EndDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Month, 1, EndDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, -1, EndDateFirstOfInterval)

                        Select Case StartDateFirstOfInterval.Month
                            Case 2, 5, 8, 11
                                StartDateFirstOfInterval = DateAdd(DateInterval.Month, -1, StartDateFirstOfInterval)
                            Case 3, 6, 9, 12
                                StartDateFirstOfInterval = DateAdd(DateInterval.Month, -2, StartDateFirstOfInterval)
                        End Select

                        Select Case EndDateFirstOfInterval.Month
                            Case 1, 4, 7, 10
                                EndDateFirstOfInterval = DateAdd(DateInterval.Month, 2, EndDateFirstOfInterval)
                            Case 2, 5, 8, 11
                                EndDateFirstOfInterval = DateAdd(DateInterval.Month, 1, EndDateFirstOfInterval)
                        End Select
                    Case EnergyAPIModule.eGraphInterval.Year
                        StartDateFirstOfInterval = DateAdd(DateInterval.Month, 1 - StartDateFirstOfInterval.Month, StartDateFirstOfInterval)
                        StartDateFirstOfInterval = DateAdd(DateInterval.Day, 1 - StartDateFirstOfInterval.Day, StartDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Month, 12 - EndDateFirstOfInterval.Month, EndDateFirstOfInterval)
                        EndDateFirstOfInterval = DateAdd(DateInterval.Day, 31 - EndDateFirstOfInterval.Day, EndDateFirstOfInterval)
                End Select
            End If

            EndDateFirstOfInterval = DateAdd(DateInterval.Hour, 23 - EndDateFirstOfInterval.Hour, EndDateFirstOfInterval)
            EndDateFirstOfInterval = DateAdd(DateInterval.Minute, 59 - EndDateFirstOfInterval.Minute, EndDateFirstOfInterval)
            EndDateFirstOfInterval = DateAdd(DateInterval.Second, 59 - EndDateFirstOfInterval.Second, EndDateFirstOfInterval)


            ' Working table of dated amounts; rows are sorted by date before the points are
            ' summed.
            dtDateData = New System.Data.DataTable
            dtDateData.Columns.Add("DataDate", GetType(Date))
            dtDateData.Columns.Add("Amount", GetType(Single))


            Select Case Data.Interval
                Case EnergyAPIModule.eGraphInterval.Minute
                    DateInterval = DateInterval.Second
                Case EnergyAPIModule.eGraphInterval.Hour
                    DateInterval = DateInterval.Minute
                Case EnergyAPIModule.eGraphInterval.Day
                    DateInterval = DateInterval.Hour
                Case Else
                    DateInterval = DateInterval.Day
            End Select

            Dim SectionLength As TimeSpan
            Dim ISeconds As Integer
            ' One zero row a bucket: the walk below takes at most one row a bucket.
            ISeconds = PointInterval

            'set default start datetime based on start date

            If GraphHistory.Count > 0 Then
                T_EnergyData = GraphHistory(0)
                CurrentDate = CDate(T_EnergyData.Amount_Start.ToString(sDatePattern & " " & sTimePattern, Nothing))
            End If

            'Make datapoint to BeginDate Midnight
            CurrentDateSeconds = DateDiff(DateInterval.Second, StartDateFirstOfInterval, CurrentDate) \ ISeconds
            'Make sure process starts at Midnight
            CurrentDate = StartDateFirstOfInterval
            For i = 1 To CurrentDateSeconds
                dtDateData.Rows.Add(CurrentDate, 0)
                CurrentDate = DateAdd(DateInterval.Second, ISeconds, CurrentDate)
            Next

            For Each T_EnergyData In GraphHistory
                CurrentDate = CDate(T_EnergyData.Amount_Start.ToString(sDatePattern & " " & sTimePattern, Nothing))

                'Allocate the remaining amount in this chunk
                If LastAmount_remaining > 0 Then
                    ' Seconds left over from the previous record are paid for with a share of this
                    ' record's amount, and the rows start that many seconds earlier, but never
                    ' before the period start.
                    LastAmount_Rate = (T_EnergyData.Amount / LastAmount_Duration) * LastAmount_remaining

                    'Figure out the time for when the previous amount ends
                    CurrentDate = DateAdd(DateInterval.Second, -LastAmount_remaining + 1, CurrentDate)
                    If CurrentDate < StartDateFirstOfInterval Then
                        CurrentDate = StartDateFirstOfInterval
                    End If
                Else
                    LastAmount_Rate = 0
                End If

                Points = T_EnergyData.Amount + LastAmount_Rate
                ' The carried seconds join this record's duration before it is cut into whole
                ' buckets.
                LastAmount_Duration = T_EnergyData.Duration + LastAmount_remaining

                ' PointInterval is a Single, so "\" rounds both operands to whole numbers before
                ' dividing. For an Hour layer (3600 s), a 5400 s duration gives 1 point and leaves
                ' 1800 s in LastAmount_remaining for the next record. Each of those NumPoints rows
                ' carries an equal share of the Points amount.
                Dim NumPoints As Integer = CLng(Math.Round(LastAmount_Duration)) \ PointInterval
                LastAmount_remaining = LastAmount_Duration Mod PointInterval

                PointInterval = ConvertToSeconds(Data.Interval)

                ' A non-zero YAxis (cost) turns the usage into cost by multiplying it by the
                ' record's rate.
                If Data.YAxis Then
                    Points *= T_EnergyData.Rate
                End If

                'Make list so that process starts midnight at first datapoint
                For i = 0 To CInt(NumPoints - 1)
                    ' Rows are spaced one PointInterval apart, so each falls in a bucket of its own.
                    dtDateData.Rows.Add(DateAdd(DateInterval.Second, i * PointInterval, CurrentDate), Points / NumPoints)
                Next

            Next T_EnergyData


            'Use remaining rate to build the last interval's points
            'Also add in a datapoint to include the last interval in the data.

            If Not T_EnergyData Is Nothing AndAlso GraphHistory.Count > 0 Then
                If LastAmount_remaining > 0 Then
                    CurrentDate = DateAdd(DateInterval.Second, -LastAmount_remaining, T_EnergyData.Amount_End)
                    CurrentDate = DateAdd(DateInterval.Second, PointInterval, T_EnergyData.Amount_End)
                    Points = LastAmount_Rate / LastAmount_Duration * LastAmount_remaining
                    dtDateData.Rows.Add(CurrentDate, Points)
                End If

                ' Zero rows continue from one bucket past the last record, or from the period
                ' start when there was no history, up to the end of the range.
                CurrentDate = DateAdd(DateInterval.Second, PointInterval, T_EnergyData.Amount_End)
            End If

            Do While EndDateFirstOfInterval >= CurrentDate
                dtDateData.Rows.Add(CurrentDate, 0)
                CurrentDate = DateAdd(DateInterval.Second, PointInterval, CurrentDate)
            Loop

            IntervalIndex = 0
            j = 0
            drvDateData = dtDateData.Select("", "DataDate")

            ' Buckets run from the period start: calendar months for Month, a fixed number of
            ' seconds otherwise.
            PointBeginDate = StartDateFirstOfInterval
            If Data.Interval = EnergyAPIModule.eGraphInterval.Month Then
                PointEndDate = DateAdd(DateInterval.Month, 1, PointBeginDate)
            Else
                PointEndDate = DateAdd(DateInterval.Second, PointInterval, PointBeginDate)
            End If

            DateListIntervals = PointInterval


            ' Each bucket starts PointInterval - 1 seconds after the previous one and includes
            ' both ends. Example: Hour buckets are 00:00–01:00, then 00:59:59–01:59:59.
            DateListIntervals = PointInterval - 1
            ZoomWindowPointInterval = 3600
            ZoomWindowDateList = DateAdd(DateInterval.Second, -1, EndDateFirstOfInterval) - StartDateFirstOfInterval

            ZoomWindowDateListIntervals = ZoomWindowPointInterval - 1

            If drvDateData.Count > 0 Then

                Try
                    PointInterval = ConvertToSeconds(Data.Interval)
                    CurrentDate = CDate(drvDateData(IntervalIndex).Item("DataDate"))
                    PointBeginDate = CDate(PointBeginDate.ToString(sDatePattern & " " & sTimePattern))

                    CurrentDate = CDate(CurrentDate.ToString(sDatePattern & " " & sTimePattern))


                    ' Each pass adds at most one row to the current bucket, emits point (j, sum),
                    ' then moves to the next bucket. It stops when the rows are used up or the
                    ' bucket starts past the end of the range.
                    Do
                        'Only drvdate time's that are in the selected interval
                        If PointBeginDate <= CurrentDate And CurrentDate <= PointEndDate Then
                            PointSum += drvDateData(IntervalIndex).Item("Amount")
                            IntervalIndex += 1
                            If IntervalIndex < drvDateData.Count Then
                                CurrentDate = CDate(drvDateData(IntervalIndex).Item("DataDate"))
                            End If
                        End If

                        PointPairData.Add(j, PointSum)


                        'check for end of loop
                        If IntervalIndex >= drvDateData.Count Then Exit Do
                        PointSum = 0

                        j += 1
                        If Data.Interval = EnergyAPIModule.eGraphInterval.Month Then
                            PointBeginDate = DateAdd(DateInterval.Second, 1, PointEndDate)
                            PointEndDate = DateAdd(DateInterval.Month, 1, PointBeginDate)
                            PointEndDate = DateAdd(DateInterval.Second, -1, PointEndDate)
                        Else
                            PointBeginDate = DateAdd(DateInterval.Second, DateListIntervals, PointBeginDate)
                            PointEndDate = DateAdd(DateInterval.Second, PointInterval, PointBeginDate)
                        End If
                        If PointBeginDate > EndDateFirstOfInterval Then Exit Do

                    Loop While IntervalIndex < drvDateData.Count
                Catch ex As Exception
                    ' A failure here is swallowed, keeping the points built so far.
                    Dim pError As String = ex.Message
                End Try
            End If

            ' create the pane
            If InitialLayer Then

                'Set the Y-Axis Title to the appropriate type
                'Type 0 is usage
                Select Case Data.YAxis
                    Case eGraphType.Line
                        oPane.YAxis.Title.Text = "Usage (KWH)"
                    Case eGraphType.Bar
                        oPane.YAxis.Title.Text = "Cost" & " (" & sCurrency & ")"
                End Select


                ' configure the x-axis labels
                Dim strXLabels() As String = New String(PointPairData.Count - 1) {}
                Dim strXAxisLabel As String = ""
                Select Case Data.Interval
                    Case EnergyAPIModule.eGraphInterval.Minute
                        'Specifies the interval needed to do the Step Values
                        'I attempted to put in Minutes but ZgKit allows only
                        'Zero in the minute scale.
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                        ' With more than 100 points labels turn vertical and major tics fall every
                        ' 60 points; otherwise every point gets a major tic.
                        oPane.XAxis.Scale.MajorStep = 60
                        oPane.XAxis.Scale.MinorStep = 10

                        If PointPairData.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        Else
                            If PointPairData.Count <= 120 Then

                                oPane.XAxis.Scale.MajorStep = 1
                                oPane.XAxis.Scale.MinorStep = 0
                            End If
                        End If
                    Case EnergyAPIModule.eGraphInterval.Hour
                        If PointPairData.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case EnergyAPIModule.eGraphInterval.Day
                        If PointPairData.Count > 100 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90
                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0
                    Case EnergyAPIModule.eGraphInterval.Week

                        If PointPairData.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90

                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0

                    Case EnergyAPIModule.eGraphInterval.Month

                        If PointPairData.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90

                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0

                    Case EnergyAPIModule.eGraphInterval.Quarter

                        If PointPairData.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90

                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0

                    Case EnergyAPIModule.eGraphInterval.Year
                        If PointPairData.Count > 30 Then
                            oPane.XAxis.Scale.FontSpec.Angle = 90

                        End If
                        oPane.XAxis.Scale.MajorStep = 1
                        oPane.XAxis.Scale.MinorStep = 0


                End Select

                'Increment the pointiterval in order to generate the gray area.

                PointInterval += 1

                'Figure out the XAxis Text based upon the chart's specified interval.
                Dim PointInterval_Traveller As Date = StartDateFirstOfInterval
                ' Labels step by the same amount as the buckets. Minute shows hours, a date at
                ' midnight and the minute when there are 120 points or fewer; Hour shows the date
                ' in place of "12A"; Day shows the date on Sundays; the larger intervals use date
                ' formats.
                For j = 0 To PointPairData.Count - 1
                    Select Case Data.Interval
                        Case EnergyAPIModule.eGraphInterval.Minute

                            strXAxisLabel = CType(PointInterval_Traveller.Hour, eHour).ToString
                            strXAxisLabel = Replace(strXAxisLabel, "_", "")
                            If PointInterval_Traveller.Hour = 0 And PointInterval_Traveller.Minute = 0 Then

                                strXAxisLabel = PointInterval_Traveller.ToString(sDatePattern)
                            Else
                                If PointPairData.Count <= 120 Then
                                    If Not PointInterval_Traveller.Minute = 0 Then
                                        strXAxisLabel = PointInterval_Traveller.ToString("mm")
                                    End If
                                End If

                            End If

                        Case EnergyAPIModule.eGraphInterval.Hour
                            strXAxisLabel = CType(PointInterval_Traveller.Hour, eHour).ToString
                            strXAxisLabel = Replace(strXAxisLabel, "_", "")

                            If strXAxisLabel = "12A" Then
                                strXAxisLabel = PointInterval_Traveller.ToString(sDatePattern)
                            End If
                        Case EnergyAPIModule.eGraphInterval.Day
                            strXAxisLabel = CType(PointInterval_Traveller.DayOfWeek, eWeek).ToString
                            If strXAxisLabel = "Su" Then
                                strXAxisLabel = PointInterval_Traveller.ToString(sDatePattern)
                            End If
                        Case EnergyAPIModule.eGraphInterval.Week

                            strXAxisLabel = PointInterval_Traveller.ToString(sDatePattern)
                        Case EnergyAPIModule.eGraphInterval.Month

                            strXAxisLabel = PointInterval_Traveller.ToString("MMM")
                        Case EnergyAPIModule.eGraphInterval.Quarter

                            strXAxisLabel = PointInterval_Traveller.ToString("MM/yy")
                        Case EnergyAPIModule.eGraphInterval.Year
                            strXAxisLabel = PointInterval_Traveller.ToString("yyyy")
                    End Select
                    strXLabels(j) = strXAxisLabel

                    If Data.Interval = EnergyAPIModule.eGraphInterval.Month Then
                        PointInterval_Traveller = DateAdd(DateInterval.Month, 1, PointInterval_Traveller)
                    Else
                        PointInterval_Traveller = DateAdd(DateInterval.Second, DateListIntervals, PointInterval_Traveller)
                    End If

                Next j

                oPane.XAxis.Scale.TextLabels = strXLabels
            End If

            Dim sTitle As String = Data.Name
            ' Bar and line series get a solid fill when the appearance angle is 0; Pie turns the
            ' points into slices; any other type falls back to a candlestick series.
            Select Case Data.Type
                Case eGraphType.Bar
                    Dim Parts() As String = Data.AdditionalParameters.Split(",")
                    Dim bbar As BarItem = oPane.AddBar(sTitle, PointPairData, oColor)
                    If Parts(4) = 0 Then bbar.Bar.Fill.Type = FillType.Solid

                Case eGraphType.Line
                    Dim Parts() As String = Data.AdditionalParameters.Split(",")
                    Dim ccurve As LineItem = oPane.AddCurve(sTitle, PointPairData, oColor)
                    If Parts(4) = 0 Then
                        ccurve.Line.Fill.Type = FillType.Solid
                    End If
                Case eGraphType.Pie
                    ReDim dPie(PointPairData.Count - 1)
                    Dim labels(PointPairData.Count - 1) As String
                    j = 0
                    For Each PPP In PointPairData
                        ' Slices are sized by the amounts and named by the interval labels this layer made.
                        dPie(j) = PPP.Y
                        labels(j) = If(InitialLayer, oPane.XAxis.Scale.TextLabels(j), CStr(PPP.Y))
                        j += 1
                    Next
                    oPane.AddPieSlices(dPie, labels)
                Case Else
                    oPane.AddJapaneseCandleStick(sTitle, PointPairData)
            End Select


        Catch ex As Exception
            WriteMon("Error", ex.Message & Err.Erl.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fills a pane with fixed sample labels and a single filled curve, with preset fills for the
    ''' chart and pane.
    ''' </summary>
    Private Sub GenerateTestPane(ByRef myPane As GraphPane)
        'Set the basic properties
        myPane.Title.Text = "My Test Bar Graph"
        myPane.XAxis.Title.Text = "Label"
        myPane.YAxis.Title.Text = "My Y Axis"

        Dim labels(5) As String
        labels(0) = "Panther"
        labels(1) = "Lion"
        labels(2) = "Cheetah"
        labels(3) = "Monkey"
        labels(4) = "Tiger"
        labels(5) = "Leopard"
        Dim y1(5) As Double
        Dim y2(5) As Double
        Dim y3(5) As Double
        Dim y4(5) As Double

        y1(0) = 100
        y1(1) = 115
        y1(2) = 75
        y1(3) = 22
        y1(4) = 98
        y1(5) = 40

        y2(0) = 90
        y2(1) = 100
        y2(2) = 95
        y2(3) = 35
        y2(4) = 80
        y2(5) = 35

        y3(0) = 80
        y3(1) = 110
        y3(2) = 65
        y3(3) = 15
        y3(4) = 54
        y3(5) = 67

        y4(0) = 120
        y4(1) = 125
        y4(2) = 100
        y4(3) = 40
        y4(4) = 105
        y4(5) = 75


        Dim myCurve As LineItem
        myCurve = myPane.AddCurve("Curve 4", Nothing, y4, Color.Black, SymbolType.Circle)
        myCurve.Line.Fill = New Fill(Color.White, Color.LightSkyBlue, -45.0F)
        myCurve.Symbol.Size = 8
        myCurve.Symbol.Fill = New Fill(Color.White)
        myCurve.Line.Width = 2



        myPane.XAxis.MajorTic.IsBetweenLabels = True

        myPane.XAxis.Scale.TextLabels = labels
        myPane.XAxis.Type = AxisType.Text

        ' Fill the axis background with a color gradient
        myPane.Chart.Fill = New Fill(Color.White, Color.FromArgb(255, 255, 166), 90.0F)

        ' Fill the pane background with a color
        myPane.Fill = New Fill(Color.FromArgb(250, 250, 255))

    End Sub

    ''' <summary>
    ''' Returns the energy data of the graph data's devices for its date range.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHistory(Data As HomeSeerAPI.EnergyAPIModule.EnergyGraphData) As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        ' Chooses the devices for the history query, then returns the layer's energy records
        ' between its start and end dates.
        Dim DataIndex As New HomeSeerAPI.EnergyAPIModule.EnergyData(HomeSeerAPI.EnergyAPIModule.enumEnergyDirection.CalculatedUsage)
        Dim DeallocatedAmounts As New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        Dim Usage As Single
        Dim LastBuildTime As Date
        Dim CheckValue As Single
        Dim TempData As Single
        Dim dvRefs As New SortedList(Of Integer, String)
        Dim s As String = ""
        Dim HistorySmallFields As String
        Dim Value As Single
        Dim StartDate As Date
        Dim EndDate As Date

        StartDate = Data.StartDate
        EndDate = Data.EndDate

        Try
            ' With no layer devices, the cached device list is used, or every energy device when
            ' the cache is empty. Otherwise the layer's refs (pipes turned into commas) are looked
            ' up through GetEnergyRefs.
            If Data.dvRefs = "" Then
                If Me.dvRefs.Count = 0 Then
                    dvRefs = HSDBEnergy.GetEnergyRefs()
                Else
                    dvRefs = Me.dvRefs
                End If
            Else
                s = Replace(Data.dvRefs, "|", ",")
                dvRefs = HSDBEnergy.GetEnergyRefs(s)
            End If
            s = String.Join(",", dvRefs.Keys)
            s = Trim(s)
            ' "-1" stands in for an empty list, so the query never receives an empty ref string.
            If s.Length = 0 Then s = "-1"

            Return HSDBEnergy.GetEnergyDataMatch_byDate(s, StartDate, EndDate)

        Catch ex As Exception
            ' On an exception the function returns Nothing, and GeneratePaneLayer logs the failure
            ' when it reads GraphHistory.Count.
            Dim sError As String = ex.Message

        End Try
    End Function

#End Region

End Class
