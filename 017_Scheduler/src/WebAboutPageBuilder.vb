' Builds the administrator system report page for the web UI in two steps. GetPage first returns a
' light shell whose jqBlockUI element requests "About?realpage=yes". That second request, or one
' carrying "mode=support", comes back through GetPage into GetPageReal. GetPageReal fills a clsWMI
' snapshot once and reads it together with global settings, the event manager and process data to
' emit a two-column HTML table, followed by the embedded licence text. The table's support button
' posts back to postBackProc, which queues a move to the Help page before the base class handles
' the post.
Imports System.Data.SQLite
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Text
Imports System.Web
Imports Scheduler.clsJQuery

''' <summary>
''' Page builder for the About page; the page chrome and the reset, AddBody and BuildPage helpers
''' come from clsPageBuilder.
''' </summary>
Public Class WebAboutPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder
    ''' <summary>
    ''' Used both as the id of the page's div and as the page that the support button posts back to.
    ''' </summary>
    Public Const PAGE_NAME As String = "About"

    Public Sub New(ByVal pagename As String)
        ' The page name is passed straight to the base builder, which is where PageName is read
        ' from later in GetPage.
        MyBase.New(pagename)

    End Sub

    ''' <summary>
    ''' Data is URL-encoded form text. When the posted support_raw field equals "Submit", a
    ''' "newpage" command naming Help is queued. The base postBackProc is still called afterwards in
    ''' every case, so its normal post-back handling always runs.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, Data As String) As String
        Dim parts As Collections.Specialized.NameValueCollection
        parts = HttpUtility.ParseQueryString(Data)

        ' The IsNot Nothing test keeps posts from other controls, which carry no support_raw key,
        ' out of the Help redirect.
        If (parts("support_raw") IsNot Nothing) AndAlso (parts("support_raw") = "Submit") Then
            pageCommands.Add("newpage", "Help")
        End If
        Return MyBase.postBackProc(state, Data)
    End Function

    ''' <summary>
    ''' Two-pass render. A plain request gets a near-empty shell at once. The browser then fetches
    ''' the real report through the shell's jqBlockUI element, and that request re-enters this
    ''' method carrying realpage=yes.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, queryString As String) As String
        Dim stb As New StringBuilder
        ' Do not do Base - takes too long - get from actual page
        UsesJqAll = False
        UsesjqBlockUI = True
        ' "realpage=yes" is matched after lowercasing, so "RealPage=YES" also qualifies.
        ' "mode=support" is matched with its case as written. Either one skips the shell and
        ' builds the full report directly.
        If queryString.ToLower.Contains("realpage=yes") Or queryString.Contains("mode=support") Then
            Return GetPageReal(state, queryString)
        Else
            ' Clears anything the builder holds from an earlier render before the shell body is
            ' added.
            reset()
            stb.Append(DivStart(PAGE_NAME, ""))
            stb.Append(DivEnd)
            ' The target URL carries realpage=yes, so the follow-up request takes the first branch
            ' above and cannot loop back into another shell.
            Dim jq As New clsJQuery.jqBlockUI("About?realpage=yes", PageName, "")
            stb.Append(jq.Build())
            AddBody(stb.ToString())
            ' The shell is a placeholder, so it is built without the default footer. GetPageReal
            ' appends its own footer instead.
            suppressDefaultFooter = True
            Return BuildPage()
        End If
    End Function

    ''' <summary>
    ''' Returns finished HTML built by hand instead of through BuildPage. It appends the title bar,
    ''' the div, the report table, the licence and the footer itself. Most rows wrap their data
    ''' lookup in their own Try, so a failing source leaves that cell empty while the rest of the
    ''' report still renders. Any exception outside those blocks ends in the outer Catch and yields
    ''' a one-line error string.
    ''' </summary>
    Private Function GetPageReal(ByRef state As StateObject, queryString As String) As String
        Try
            Dim stb As New StringBuilder
            Dim iRowCount As Integer = 0
            Dim sLetter As String = ""
            Dim bNewRow As Boolean = False
            Dim bItemInRow As Boolean = False
            Dim EV As Scheduler.Classes.EventClass = Nothing
            ' One WMI snapshot is gathered here. The OS, processor, process count, load and memory
            ' rows below all read properties of this single object rather than querying again.
            Dim sys As New clsWMI
            sys.GetSystemInfo()

            reset()

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            parts = HttpUtility.ParseQueryString(queryString)
            stb.Append(AddTitleBar(sOEMProduct & " System Report", state.UserName, False))
            stb.Append("<br></center>")

            stb.Append(DivStart(PAGE_NAME, ""))
            ' Non-admin users get only this notice. Every report row below sits inside the Else
            ' branch.
            If CheckUserAccess(RightsType.ADMIN) = False Then
                stb.Append("<p><b>Only admin users have access to this page</b></p>" & vbCrLf)
            Else 'if they do...
                stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tableheader", 2) & "System Information" & "</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                'add day/time to report
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Current Date/Time:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    Dim sTz As String
                    ' The zone label follows the current moment, so the daylight name is shown
                    ' only while daylight saving time is in effect.
                    If Date.Now.IsDaylightSavingTime() Then
                        sTz = (System.TimeZone.CurrentTimeZone.DaylightName)
                    Else
                        sTz = System.TimeZone.CurrentTimeZone.StandardName
                    End If
                    stb.Append(Date.Now.ToString & " " & sTz)
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                ' iRowCount flips between 0 and 1 after each appended row (0, 1, 0, ...).
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "HomeSeer Version:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    Dim sVersion As String
                    sVersion = GetAssemblyFileVersion()
                    ' The edition string and the assembly file version are joined, e.g. "<edition>
                    ' Edition <version> (Windows)".
                    stb.Append(clsRegister.GetHSEditionString() & " Edition " & sVersion)
                    stb.Append(" (Windows)")
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "HomeSeer:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    ' Registered is tested first. Only if that fails is the status fetched again
                    ' and compared with Trial. Any other mode reads as Unlicensed.
                    If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.Registered Then
                        stb.Append("Is Registered")
                    Else
                        If clsRegister.GetRegistrationStatus("hs4", False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.Trial Then
                            stb.Append("Is running in Trial Mode")
                        Else
                            stb.Append("Is Unlicensed")
                        End If
                    End If
                Catch ex As Exception
                End Try
                stb.Append(" ")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Operating System:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    Dim sArray() As String
                    ' Only the text before the first "|" of OsName is shown. If OsName has no "|",
                    ' the whole string is used.
                    sArray = Split(sys.OsName, "|")
                    stb.Append(sArray(0) & " - " & sys.OS_Product_Type)
                Catch ex As Exception
                End Try

                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "OS Version:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    stb.Append(sys.OSVersion & " Service Pack: " & sys.OS_Service_Pack)
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "System Uptime:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    stb.Append(GetSystemUpTime)
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "User Name and Access Level:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    ' The first rights check that passes picks the label, tested in the order
                    ' Guest, Admin, Normal. If none passes, the label is UNKNOWN.
                    If CheckUserAccess(RightsType.GUEST) = True Then
                        stb.Append(state.UserName & " (Guest)")
                    ElseIf CheckUserAccess(RightsType.ADMIN) Then
                        stb.Append(state.UserName & " (Admin)")
                    ElseIf CheckUserAccess(RightsType.NORMALADMIN) Then
                        stb.Append(state.UserName & " (Normal)")
                    Else
                        stb.Append(state.UserName & " (UNKNOWN)")
                    End If
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                ' The LAN row reads the global host IP and host name that were resolved elsewhere.
                ' No lookup is done here.
                Try
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "LAN IP Address:" & "</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                    stb.Append(gHostIP & " (" & gThisHostName & ")")
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf)
                    iRowCount = iRowCount Xor 1
                Catch ex As Exception

                End Try

                Try
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Client IP Address:" & "</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                    Dim ipinfo As Net.IPHostEntry = New Net.IPHostEntry
                    Try
                        ' Reverse DNS of the client's address. If the lookup throws, the cell is
                        ' left empty, with neither the IP nor a host name.
                        ipinfo = Net.Dns.GetHostEntry(state.remoteip)
                        stb.Append(state.remoteip.ToString() & " (" & ipinfo.HostName & ")")
                    Catch ex As Exception
                    End Try
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf)
                    iRowCount = iRowCount Xor 1

                    Dim myWANIP As String
                    myWANIP = ""
                    ' A non-blank WAN address is resolved to a host name first. If that lookup
                    ' throws, control jumps to the enclosing Catch before the row is started, so
                    ' no External IP row appears at all.
                    myWANIP = GetMyWANIP()
                    If myWANIP.Trim.Length > 0 Then
                        ipinfo = Net.Dns.GetHostEntry(myWANIP)
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "External IP Address:" & "</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                        Try
                            stb.Append(myWANIP & " (" & ipinfo.HostName & ")")
                        Catch ex As Exception
                        End Try
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                        iRowCount = iRowCount Xor 1
                        ' This note is added only when no WAN IP was found and both MyHS and the
                        ' Find service are disabled.
                    ElseIf gMyHomeSeerEnabled = False And gUseFindService = False Then
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "External IP Address:" & "</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                        stb.Append("Unable to get WAN IP, MyHS and Find service disabled in setup")
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                        iRowCount = iRowCount Xor 1
                    End If

                Catch ex As Exception

                End Try

                Try
                    ' Refreshes the shared adapter list. If the WMI call throws, gAdapterInfo
                    ' keeps whatever it held before, and may still be Nothing.
                    gAdapterInfo = sys.GetAdaptersInfo
                Catch ex As Exception

                End Try

                ' The shared host adapter index is recomputed on every render. It is set to the
                ' adapter whose first IP equals the bind address. When the server is bound to Any,
                ' it is set to every adapter in turn, so each one gets the marker and the index
                ' ends on the last adapter.
                gHostAdapterIndex = -1
                If gAdapterInfo IsNot Nothing Then
                    For i As Integer = 0 To gAdapterInfo.Count - 1
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Network Adapter:" & "</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                        Try
                            If gBindIP.ToString = gAdapterInfo.IPAddresses(i)(0).Trim() Or gBindIP.Equals(System.Net.IPAddress.Any) Then
                                gHostAdapterIndex = i
                            End If
                            If (gHostAdapterIndex >= 0) And (gHostAdapterIndex = i) Then
                                stb.Append("Adapter -> ")
                            End If
                            ' Only the first IP address and the first subnet prefix of each
                            ' adapter are shown, as "Description  IP: addr/prefix  MAC: mac".
                            stb.Append(gAdapterInfo.Description(i) & "  IP: " & gAdapterInfo.IPAddresses(i)(0) & "/" & gAdapterInfo.SubnetPrefix(i)(0).ToString _
                            & "  MAC: " & gAdapterInfo.MACAddress(i) & "")
                        Catch ex As Exception

                        End Try
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                        iRowCount = iRowCount Xor 1
                    Next
                End If

                ' The loopback row is always added. It carries the marker when the server is bound
                ' to Loopback or to Any.
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Network Adapter:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    If gBindIP.Equals(System.Net.IPAddress.Loopback) Or gBindIP.Equals(System.Net.IPAddress.Any) Then
                        stb.Append("HomeSeer Adapter -> ")
                    End If
                Catch ex As Exception

                End Try
                stb.Append("Loopback Address (localhost) IP: 127.0.0.1")
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT))
                If gBindIP.Equals(System.Net.IPAddress.Any) Then
                    If gWebSvrSSLEnabled = False Then
                        stb.Append("Web Server Port:")
                    Else
                        stb.Append("Web Server Port/SSL Port:")
                    End If
                    stb.Append("</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1))
                    If gWebSvrSSLEnabled = False Then
                        stb.Append(gWebSvrPort.ToString)
                    Else
                        stb.Append(gWebSvrPort.ToString & " / " & gWebSvrSSLPort.ToString)
                    End If
                ElseIf gBindIP.Equals(System.Net.IPAddress.Loopback) Then
                    If gWebSvrSSLEnabled = False Then
                        stb.Append("Web Server Address:Port:")
                    Else
                        stb.Append("Web Server Address:Port/SSL Port:")
                    End If
                    stb.Append("</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1))
                    If gWebSvrSSLEnabled = False Then
                        stb.Append("localhost:" & gWebSvrPort.ToString)
                    Else
                        stb.Append("localhost:" & gWebSvrPort.ToString & " / " & gWebSvrSSLPort.ToString)
                    End If
                Else
                    If gWebSvrSSLEnabled = False Then
                        stb.Append("Web Server Address:Port:")
                    Else
                        stb.Append("Web Server Address:Port/SSL Port:")
                    End If
                    stb.Append("</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1))
                    If gWebSvrSSLEnabled = False Then
                        stb.Append(gBindIP.ToString & ":" & gWebSvrPort.ToString)
                    Else
                        stb.Append(gBindIP.ToString & ":" & gWebSvrPort.ToString & " / " & gWebSvrSSLPort.ToString)
                    End If
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Number of Devices:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                ' The count comes from the in-memory device list.
                stb.Append(DeviceListSL.Count.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Number of Events:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                stb.Append(Global_Vars2.EventManager.Count().ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                'add last event run, if possible
                Dim eventRan As DateTime = DateTime.MinValue
                Dim eventRanName As String = ""
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Event Last Ran:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    ' The scan finds the newest Last_Trigger_Time. DateDiff(second, trigger,
                    ' eventRan) is negative only when the trigger is later than the best so far.
                    ' Example: triggers at 10:00:00 and then 10:05:00 give -300, so the second one
                    ' replaces the first. Ties keep the event enumerated first. With no events,
                    ' the cell shows ", Ran at " followed by DateTime.MinValue.
                    For Each EV In Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
                        If EV IsNot Nothing Then
                            If DateDiff(DateInterval.Second, EV.Last_Trigger_Time, eventRan) < 0 Then
                                eventRan = EV.Last_Trigger_Time
                                eventRanName = EV.EvGroup.Group & " : " & EV.Name
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
                stb.Append(eventRanName & ", Ran at " & eventRan.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                ' ok, so we need this information, but we do not need to show it unless requested, since it seems to cause some systems to take a long time to load page.
                Dim slUniqScripts As New SortedList
                Dim sScript As String = ""
                Try
                    ' Collects distinct script names used by script actions. Scripts whose trimmed
                    ' text starts with "&" are skipped. Each name is cut at the first "(", so
                    ' "myscript.vb(Main)" becomes "myscript.vb". The key is lowercased, so "A.vb"
                    ' and "a.vb" count once and the casing seen first is kept.
                    For Each EV In Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
                        If EV IsNot Nothing Then
                            Dim EA() As EvAct_BASE
                            EA = EV.Actions.GetAll
                            For j = 0 To EA.Length - 1
                                Dim EAct As EvAct_BASE = EA(j)
                                If (EAct.Action_Type = ACTION_TYPE.ACTION_SCRIPT) Then
                                    ' Action_Type has already confirmed this is a script action,
                                    ' so the cast to EvACT_SCRIPT is expected to hold. If it
                                    ' throws, the Catch ends the scan and keeps the names gathered
                                    ' so far.
                                    Dim scriptAction As EvACT_SCRIPT = CType(CObj(EAct), EvACT_SCRIPT)
                                    If (Left(scriptAction.Script.Trim, 1) <> "&") Then
                                        sScript = scriptAction.Script
                                        Dim iParentheses As Int16
                                        iParentheses = InStr(scriptAction.Script, "(")
                                        ' InStr is 1-based and returns 0 when no "(" is present.
                                        ' Mid(1, pos - 1) therefore keeps exactly the characters
                                        ' before the parenthesis.
                                        If iParentheses <> 0 Then
                                            sScript = Mid(sScript, 1, iParentheses - 1)
                                        End If
                                        If slUniqScripts.ContainsKey(sScript.ToLower) = False Then
                                            slUniqScripts.Add(sScript.ToLower, sScript)
                                        End If

                                    End If
                                End If
                            Next j
                        End If
                    Next
                Catch ex As Exception
                End Try

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Number of unique event scripts used:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                ' This count is shown even though the list of names below is rendered hidden.
                stb.Append(slUniqScripts.Count.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                stb.Append("" & vbCrLf)
                ' The name list sits in a row with id "scr" that is styled display: none, so it is
                ' in the markup but not visible as rendered.
                stb.Append("<tr style=""display: none;"" id=""scr""><td align=""center"" colspan=""2"">")
                stb.Append("<table border=""0"" cellpadding=""3"" cellspacing=""0"" id=""scrunique"" style=""border-style: none; padding: 0px"" bordercolor=""#000080"">" & vbCrLf)
                sLetter = ""
                bNewRow = False
                bItemInRow = False
                Dim de As DictionaryEntry
                Dim s As String = ""
                If slUniqScripts.Count > 0 Then ' only if we have scripts (as if we have no events, there will be none)
                    ' The SortedList iterates in order of its lowercase keys. Each time the
                    ' uppercased first letter changes, the previous row is closed and a new row
                    ' starts with "<b>X</b>: ". The names follow, separated by commas. Example:
                    ' "alarm", "Away" and "bed" give "A: alarm, Away" and then "B: bed".
                    For Each de In slUniqScripts
                        s = CStr(de.Value)
                        If (s IsNot Nothing AndAlso Len(s.Trim) > 0) Then
                            If Left(s.Trim, 1).ToUpper <> sLetter Then
                                sLetter = Left(s.Trim, 1).ToUpper
                                If bNewRow Then
                                    stb.Append("</tr>" & vbCrLf)
                                End If
                                bNewRow = True
                                stb.Append(HTML_StartRow)
                                stb.Append(HTML_StartCell("", 2) & "<b>" & sLetter & "</b>: ")
                                bItemInRow = False
                            End If
                            If bItemInRow Then
                                stb.Append(", ")
                            End If
                            stb.Append(s.Trim)
                            bItemInRow = True
                        End If
                    Next
                    ' Closes the last letter row. bNewRow is still False if every name was blank.
                    If bNewRow = True Then
                        stb.Append("</tr>" & vbCrLf)
                    End If
                End If
                stb.Append("</table></tr>" & vbCrLf)
                stb.Append("" & vbCrLf)
                iRowCount = iRowCount Xor 1

                ' The whole array is walked, but only entries flagged valid are listed. Each entry
                ' is shown as "host&nbsp;(ip):instance", joined by ", ".
                If gSpeech.REMSpeech.RemoteHostsListCount > 0 Then
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Connected Speaker Clients:" & "</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                    Try
                        Dim rh As HomeSeerAPI.RemoteHost
                        rh = New RemoteHost
                        Dim conString As String
                        conString = ""
                        For ii As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                            rh = clsREMSpeech.RemoteHostsList(ii)
                            If rh.valid Then
                                If conString.Length > 0 Then
                                    conString &= ", "
                                End If
                                conString &= rh.hostname & "&nbsp;(" & rh.ipaddr & "):" & rh.instance
                            End If
                        Next ii
                        stb.Append(conString)
                    Catch ex As Exception
                    End Try
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf)
                    iRowCount = iRowCount Xor 1
                End If

                Dim sProcesses As String = ""
                ' The plug-in row appears only when the settings list returns non-blank text.
                sProcesses = gHSPI.pluginSetting.GetList()

                If Len(sProcesses.Trim) > 0 Then
                    stb.Append(HTML_StartRow)
                    stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Plug-Ins Enabled:" & "</td>" & vbCrLf)
                    stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                    stb.Append(sProcesses)
                    stb.Append("</td>" & vbCrLf)
                    stb.Append("</tr>" & vbCrLf)
                    iRowCount = iRowCount Xor 1
                End If

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Processor Type and Speed:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    ' CPUSpeed is multiplied by 1,000,000 as a Long before MakeKMG formats it and
                    ' "Hz" is appended, so the value is treated as megahertz. For example, 3400
                    ' becomes 3,400,000,000.
                    stb.Append(sys.Processor & " at " & MakeKMG(sys.CPUSpeed * 1000000L, True, True) & "Hz")
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Modules/Threads:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    ' Counts the modules and threads of this process only, not of the whole
                    ' system.
                    Dim p As Process = Process.GetCurrentProcess
                    stb.Append(p.Modules.Count.ToString & " Modules, " & p.Threads.Count.ToString & " Threads")
                Catch ex As Exception
                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                Dim availableThreadWorker As Integer
                Dim availableThreadAsync As Integer
                ' Both available counts are read, but only the worker-thread count is displayed.
                ThreadPool.GetAvailableThreads(availableThreadWorker, availableThreadAsync)
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Available Threads:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                stb.Append(availableThreadWorker.ToString)
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "System Processes/Load:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    stb.Append(sys.Process_Count.ToString & " Processes, " & sys.Load_Percent.ToString & "% Load")
                Catch ex As Exception

                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1
                If sys IsNot Nothing Then
                    ' Both values must be positive before the row is built, which also keeps the
                    ' divisor non-zero. Format "#0%" scales the ratio by 100, so 2 GB free of 8 GB
                    ' gives 0.25, shown as "25%".
                    If sys.Physical_Memory_Free > 0 And sys.Physical_Memory_Total > 0 Then
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Free / Total Physical Memory:" & "</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                        stb.Append(MakeKMG(sys.Physical_Memory_Free, True, True) & "Bytes / " & MakeKMG(sys.Physical_Memory_Total, True, True) & "Bytes " & "(" & Format(CDbl(sys.Physical_Memory_Free) / CDbl(sys.Physical_Memory_Total), "#0%") & " free)")
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                        iRowCount = iRowCount Xor 1
                    End If
                End If

                If sys IsNot Nothing Then
                    ' Same rule as the physical memory row: the row is skipped unless total and
                    ' free are both positive.
                    If sys.Virtual_Memory_Total > 0 And sys.Virtual_Memory_Free > 0 Then
                        stb.Append(HTML_StartRow)
                        stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Free / Total Virtual Memory:" & "</td>" & vbCrLf)
                        stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                        stb.Append(MakeKMG(sys.Virtual_Memory_Free, True, True) & "Bytes / " & MakeKMG(sys.Virtual_Memory_Total, True, True) & "Bytes " & "(" & Format(CDbl(sys.Virtual_Memory_Free) / CDbl(sys.Virtual_Memory_Total), "#0%") & " free)")
                        stb.Append("</td>" & vbCrLf)
                        stb.Append("</tr>" & vbCrLf)
                        iRowCount = iRowCount Xor 1
                    End If
                End If

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "HomeSeer Memory Used:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)
                Try
                    Dim p As Process = Process.GetCurrentProcess
                    ' The working set of this process only. Plug-in processes are summed
                    ' separately in the next row.
                    stb.Append(MakeKMG(p.WorkingSet64, False, True) & "bytes")
                Catch ex As Exception

                End Try
                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("tablecell", 1, HTML_Align.RIGHT) & "Plug-In Memory Used:" & "</td>" & vbCrLf)
                stb.Append(HTML_StartCell("tablecell", 1) & vbCrLf)

                Try
                    Dim procList As Process()
                    procList = Process.GetProcesses
                    Dim x As Int16
                    Dim iExe As Int16
                    Dim iStart As Int16
                    Dim lAggr As Long
                    iExe = 0
                    iStart = 0
                    lAggr = 0
                    ' Sums the working set of every process whose trimmed, uppercased name starts
                    ' with "HSPI_" or "HSPI#". Example: two matches using 40 MB and 60 MB give "2
                    ' EXE Plug-Ins using" followed by about 100 MB. With no match, the cell stays
                    ' empty.
                    For x = 0 To UBound(procList)
                        If (procList(x).ProcessName.Trim.ToUpper.StartsWith("HSPI_")) Or (procList(x).ProcessName.Trim.ToUpper.StartsWith("HSPI#")) Then
                            lAggr += procList(x).WorkingSet64
                            iExe += 1
                        End If
                    Next
                    If iExe > 0 Then
                        If iStart > 0 Then stb.Append("<BR>")
                        Dim sXPI = ""
                        ' Singular wording for exactly one plug-in process, plural otherwise.
                        If iExe = 1 Then
                            sXPI = iExe.ToString & " EXE Plug-In using "
                        Else
                            sXPI = iExe.ToString & " EXE Plug-Ins using "
                        End If
                        stb.Append(sXPI)
                        stb.Append(MakeKMG(lAggr, False, True) & "bytes")
                    End If
                Catch ex As Exception
                End Try

                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf)

                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("", 2) & vbCrLf)

                ' The button posts support_raw back to this page, where postBackProc turns it into
                ' a move to Help.
                Dim jb As New clsJQuery.jqButton("support_raw", "Display Details for Support", PAGE_NAME, False)
                stb.Append(jb.Build)

                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                iRowCount = iRowCount Xor 1

                stb.Append("</table>" & vbCrLf)

                stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
                stb.Append(HTML_StartRow)
                stb.Append(HTML_StartCell("", 1) & "<br>" & vbCrLf)
                stb.Append("<br>" & vbCrLf)

                Dim myAssembly As Assembly = Assembly.GetExecutingAssembly()
                Dim myAssemblyName As String = myAssembly.GetName().Name
                ' The licence text is embedded as "<assembly name>.license.txt" (Scheduler.vbproj).
                Dim myStream As Stream = myAssembly.GetManifestResourceStream(myAssemblyName & ".license.txt")
                ' The resource stream is read to the end and the reader is closed. If the resource
                ' is missing, the stream is Nothing, the StreamReader constructor throws, and the
                ' whole page becomes the error string from the outer Catch.
                Dim mysr As New StreamReader(myStream)
                Dim mystring As String = mysr.ReadToEnd
                mysr.Close()
                stb.Append("<b>")
                stb.Append("HomeSeer License Agreement:<br>")
                stb.Append("</b>")
                ' The licence text is shown in a text area named "licagree", built by the shared
                ' Web_UI_Util helper.
                stb.Append(Web_UI_Util.FormTextArea("", "licagree", mystring, 14, 120, True))
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append("</table>" & vbCrLf)
                stb.Append(DivEnd)

                ' The footer is appended by hand because this method does not go through
                ' BuildPage, which the shell path uses.
                stb.Append(Web_UI_Util.PageFooter(True, ""))
            End If

            Return stb.ToString


        Catch ex As Exception
            ' Any failure outside the per-row Try blocks returns only this message instead of a
            ' partial report.
            Return "Error building page: " & ex.Message
        End Try
    End Function


End Class
