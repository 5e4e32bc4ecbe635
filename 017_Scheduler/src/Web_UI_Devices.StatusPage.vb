' Builds the device status page and the small script pages that refresh parts of it. GetStatusPage
' reads sort and location choices from the request, saves the sort per user, fills DeviceListSort
' with the devices that pass the location and hidden filters, sorts it, and renders one table row
' per device. On a full page load the header and each row are sent straight out through
' gWebServer, and the closing part of the page is returned as a string. The page posts the
' comma-joined list of shown device references as IFrameRef to /stif through a hidden iframe.
' IFrameRef is the field this function reads on its IFrameReturn path. That path skips the header,
' looks the devices up by reference, and returns a tiny HTML page whose onload script rewrites the
' dv_Status, dv_Time and dv_Control spans of the parent page. The module-level location history,
' DeviceListSort and colIFrame carry state from one request to the next.
Imports System.Web
Imports System.Text

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Returns either the remainder of the full status page or, when IFrameReturn is True and the
    ''' request holds an IFrameRef, a complete script-only HTML document. state supplies the user
    ''' name, the parsed request pairs (tPair/lPairs) and the bookmark to scroll to.
    ''' </summary>
    Friend Function GetStatusPage(ByRef state As StateObject, Optional ByVal IFrameReturn As Boolean = False) As String

        ' After the sort order is read, this is True for any saved order that does not start with
        ' "dec", including an empty one. The heading text treats True as "Ascending".
        Dim DescendingSort As Boolean
        Dim devs As clsDeviceEnumeration
        Dim dv As Classes.DeviceClass = Nothing, ev As Classes.EventClass = Nothing
        Dim FilePath As String = ""
        Dim LocationIndex As Integer, Location2Index As Integer
        Dim gSelectedLoc2Index As Integer, gSelectedLocIndex As Integer
        Dim ix, ZoneName As String
        Dim ZoneName2 As String = ""
        Dim i As Integer
        Dim ZoneCtr As Integer
        Dim NextEvent As Short
        Dim i_RatioThisLoop As Short
        Dim refreshTicks As Integer = 0
        Dim refreshDivisor As Double = 0
        Dim StatusPrefix As String = ""
        Dim DevList As Integer() = Nothing
        Dim DevListString As String = ""
        Dim stbTemp As New StringBuilder
        Dim stb As New StringBuilder
        Dim stbStatus As New StringBuilder
        Dim stbTime As New StringBuilder
        Dim stbControl As New StringBuilder
        Dim stbScripting As New StringBuilder
        Dim stbUpdateCalls As New StringBuilder
        Dim stbUpdateScripts As New StringBuilder

        Dim sSortBy As String = ""
        Dim sSortOrder As String = ""
        Dim sUserNote As String = ""
        Dim sIFrameRef As String = ""
        Dim AddedSortString As Boolean = False
        Dim sHeading As String = ""
        Dim ColSpan As Integer = 8

        ' Link carries the active sort: Name is the field key (for example "name" or "lastchange")
        ' and Value is the order text.
        Dim LinkList2() As Global_Enums.pair, Link As Global_Enums.pair
        Dim NewLinklist() As Global_Enums.pair
        Dim SL As SortedList
        Dim Found As Boolean
        Dim Found2 As Boolean
        Dim FoundLoc As Boolean
        Dim FoundLoc2 As Boolean

        ' With this in effect, a failing statement is skipped and execution moves on. Later
        ' lookups therefore clear Err and test Err.Number instead of catching exceptions.
        On Error Resume Next

        ' The extra column for the second location level widens every full-width header and footer
        ' cell from 8 to 9.
        If bUseLocation2 Then
            ColSpan = 9
        Else
            ColSpan = 8
        End If

        ' The saved per-user sort field and order are the starting point. Keys are built from the
        ' user name, so each user keeps a separate sort, and the order defaults to "asc".
        Link.Name = GetSettingWithFile("", "Display", "DevSortField_" & state.UserName, "", "").Trim
        Link.Value = GetSettingWithFile("", "Display", "DevSortOrder_" & state.UserName, "asc", "").Trim

        Found = False
        Found2 = False

        ' Request pairs override the saved selection. Pair names are compared exactly, except
        ' iframeref, which is matched in lower case, so "IFrameRef" from the hidden forms is
        ' accepted.
        If Not state.tPair Is Nothing Then

            For i = 0 To state.lPairs - 1
                If state.tPair(i).Name = "location" Then
                    gSelectedLocationWeb = state.tPair(i).Value
                    gSelectedLocationUse = 0
                ElseIf state.tPair(i).Name = "location2" And bUseLocation2 Then
                    gSelectedLocation2WebPrev = gSelectedLocation2Web
                    gSelectedLocation2Web = state.tPair(i).Value
                    gSelectedLocationUse = 1
                ElseIf state.tPair(i).Name = "sortby" Then
                    sSortBy = LCase$(state.tPair(i).Value)
                    AddedSortString = True
                ElseIf state.tPair(i).Name = "sortorder" Then
                    sSortOrder = LCase$(state.tPair(i).Value)
                    AddedSortString = True
                ElseIf state.tPair(i).Name.ToLower = "iframeref" Then
                    sIFrameRef = state.tPair(i).Value
                End If
            Next i

            ' Merges the requested sort with the saved one. "turnoff" clears both fields. The same
            ' field with a new order changes only the order. A new field takes the requested order
            ' or "asc". Example: the saved value is name/asc and the request is sortby=code with
            ' no order, so the result is code/asc.
            If sSortBy = "turnoff" Then
                Link.Name = ""
                Link.Value = ""
            ElseIf Link.Name = sSortBy And Link.Name <> "" Then
                If sSortOrder = "" Then
                Else
                    Link.Value = sSortOrder
                End If
            Else
                If sSortBy <> "" Then
                    Link.Name = sSortBy
                    If sSortOrder = "" Then sSortOrder = "asc"
                End If
                ' With no order in the request, the saved order stays, and "asc" is used only when
                ' nothing was saved.
                If sSortOrder = "" Then
                    If Link.Value = "" Then
                        Link.Value = "asc"
                    End If
                Else
                    Link.Value = sSortOrder
                End If
            End If
        End If

        ' An explicit "All" marks that level as already resolved, so the fallback search to
        ' previous selections is skipped for it.
        If gSelectedLocationWeb = "All" Then Found = True
        If gSelectedLocation2Web = "All" Then Found2 = True

        ' The sort is written back only when the request carried sortby or sortorder, so a plain
        ' refresh does not touch the settings file.
        If AddedSortString Then
            SaveSettingWithFile("", "Display", "DevSortField_" & state.UserName, Link.Name, "")
            SaveSettingWithFile("", "Display", "DevSortOrder_" & state.UserName, Link.Value, "")
        End If

        ' Must run before gLocationsList and gLocations2List are read below to build the
        ' drop-downs.
        SetLocationsList()

        Dim toggle As Integer = 0

        ' A script-only refresh for a given device list needs none of the page chrome, so it jumps
        ' straight to the device lookup.
        If IFrameReturn AndAlso sIFrameRef.Trim.Length > 0 Then GoTo LoadRatio

        Dim sTemp As String = ""

        ' The meta refresh reloads /stat every gRefresh seconds. It survives only when gRefresh >
        ' 0 and gStatRefresh is set, and it is never used while shutting down.
        sTemp = "<meta http-equiv=""refresh"" content=""" & gRefresh.ToString & ";url=/stat"">"

        If gInShutDown Then sTemp = ""

        ' Picks the page onload script. closespans() always runs. LaunchTimer() is added only when
        ' gRefresh > 0 and gStatRefresh is off, which is exactly when the timer script below is
        ' emitted. The #bm<ref> jump scrolls back to the device last acted on.
        If gRefresh > 0 Then
            If gStatRefresh Then
                If state.DevBookmark > 0 Then
                    FilePath = "closespans(); window.location.href = '#bm" & state.DevBookmark.ToString & "'"
                Else
                    FilePath = "closespans();"
                End If
            Else
                sTemp = ""
                If state.DevBookmark > 0 Then
                    FilePath = "closespans(); LaunchTimer(); window.location.href = '#bm" & state.DevBookmark.ToString & "'"
                Else
                    FilePath = "closespans(); LaunchTimer()"
                End If
            End If
        Else
            sTemp = ""
            If state.DevBookmark > 0 Then
                FilePath = "closespans(); window.location.href = '#bm" & state.DevBookmark.ToString & "'"
            Else
                FilePath = "closespans(); "
            End If
        End If

        ' Users for whom CheckUserAccess(1) is True see the title marked as guest mode.
        If CheckUserAccess(1) Then
            stb.Append(PageTitle(gWebPageTitle & " (Guest Mode)", state, sTemp, FilePath, False, False, False, False, False))
        Else
            stb.Append(PageTitle(gWebPageTitle, state, sTemp, FilePath, False, False, False, False, False))
        End If

        ' The shared client-side scripts are written right after the page title, ahead of any
        ' markup that calls them.
        Call GetStatusPage_Scripts(stb)

        stb.Append("<img border=""0"" src=""/images/BravoBex/5-x-5_trans_spacer.gif"">")
        stb.Append("<br>" & vbNewLine)

        stb.Append(AddFuncLink("/deva0", "Add Device", False))
        ' The hide toggle link is offered only when CheckUserAccess(2) is True. Its caption
        ' depends on the current gHideDevices value.
        If CheckUserAccess(2) Then
            If gHideDevices Then
                stb.Append(AddFuncLink("/stah", "Hide Marked", False))
            Else
                stb.Append(AddFuncLink("/stah", "Show All", False))
            End If
        End If

        stb.Append(AddFuncLink("/stat", "Refresh", False))
        stb.Append(AddFuncLink("/devs", "Poll Devices", False))

        ' Paired with the statBottom anchor written after the footer forms, and with the Top link
        ' that leads back here.
        stb.Append(AddFuncLink("#statBottom", "Bottom", False))
        stb.Append("<a name=""statTop""></a>")

        'Display the selected location/area/room

        If bUseLocation2 Then
            ' Without drill-down, only one level filters at a time: the level the user last chose
            ' (gSelectedLocationUse 0 or 1) is kept and the other is forced to "All".
            If Not bUseLocDrillDown Then
                If gSelectedLocationUse = 0 Then
                    gSelectedLocation2Web = "All"
                    Found2 = True
                Else
                    gSelectedLocationWeb = "All"
                    Found = True
                End If
            End If
        Else
            gSelectedLocationUse = 0
        End If

        ' -1 means "not yet located". The drop-down loops below select the option whose index
        ' equals these values.
        LocationIndex = -1
        Location2Index = -1
        gSelectedLocIndex = -1
        gSelectedLoc2Index = -1

        SL = New SortedList

        ZoneName = ""

        ' Builds a sorted set of distinct location names, leaving out blanks and any literal
        ' "All". Under On Error Resume Next, an Add with a repeated name fails and is skipped.
        For i = 0 To gLocationsList.Count - 1
            ZoneName = gLocationsList.GetByIndex(i)
            If ZoneName.Trim <> "All" AndAlso ZoneName.Trim.Length > 0 Then
                SL.Add(ZoneName, ZoneName)
            End If
        Next

        FoundLoc = False

        ' The upper bound is SL.Count, so the array holds SL.Count + 1 entries. Slot 0 is reserved
        ' for "All" and the names fill slots 1..SL.Count.
        NewLinklist = New Global_Enums.pair(SL.Count) {}

        NewLinklist(0).Name = "All"
        NewLinklist(0).Value = "stat?location=All"

        gSelectedLocIndex = 0

        For i = 0 To SL.Count - 1
            NewLinklist(i + 1).Name = SL.GetByIndex(i)
            ' The name is URL-encoded for the option value, and later HTML-encoded for display.
            NewLinklist(i + 1).Value = "stat?location=" & HttpUtility.UrlEncode(SL.GetByIndex(i))
            If NewLinklist(i + 1).Name = gSelectedLocationWeb Then
                FoundLoc = True
                LocationIndex = i + 1
            End If
        Next

        ' When the selection is neither "All" nor a current name, for example because the location
        ' was removed, the code falls back first to the previous selection and then to the one
        ' before it. Only the first fallback sets FoundLoc.
        If Found Then

        Else
            If FoundLoc = False Then
                For i = 1 To UBound(NewLinklist)
                    If NewLinklist(i).Name = gSelectedLocationWebPrev Then
                        LocationIndex = i
                        gSelectedLocationWeb = gSelectedLocationWebPrev
                        FoundLoc = True
                        Exit For
                    End If
                Next
            End If
            If FoundLoc = False Then
                For i = 1 To UBound(NewLinklist)
                    If NewLinklist(i).Name = gSelectedLocationWebPrevPrev Then
                        LocationIndex = i
                        gSelectedLocationWeb = gSelectedLocationWebPrevPrev
                        Exit For
                    End If
                Next
            End If

            ' An empty selection maps to slot 0, "All".
            If gSelectedLocationWeb = "" Then
                LocationIndex = gSelectedLocIndex
            End If

        End If

        ' Repeats the location list build and fallback for the second level when it is enabled.
        ' LinkList2 stays unassigned otherwise, and every later use of it is guarded by
        ' bUseLocation2.
        If bUseLocation2 Then

            FoundLoc2 = False

            SL.Clear()

            For i = 0 To gLocations2List.Count - 1
                ZoneName = gLocations2List.GetByIndex(i)
                If ZoneName.Trim <> "All" AndAlso ZoneName.Trim.Length > 0 Then
                    SL.Add(ZoneName, ZoneName)
                End If
            Next

            ReDim LinkList2(SL.Count)

            LinkList2(0).Name = "All"
            LinkList2(0).Value = "stat?location2=All"

            gSelectedLoc2Index = 0
            ' Unlike the first level, the index starts at 0 ("All"). A selection that is not found
            ' therefore highlights "All" unless a fallback matches.
            Location2Index = 0

            For i = 0 To SL.Count - 1
                LinkList2(i + 1).Name = SL.GetByIndex(i)
                LinkList2(i + 1).Value = "stat?location2=" & HttpUtility.UrlEncode(SL.GetByIndex(i))
                If LinkList2(i + 1).Name = gSelectedLocation2Web Then
                    FoundLoc2 = True
                    Location2Index = i + 1
                End If
            Next

            If Found2 Then
            Else
                If FoundLoc2 = False Then
                    For i = 1 To UBound(LinkList2)
                        If LinkList2(i).Name = gSelectedLocation2WebPrev Then
                            Location2Index = i
                            gSelectedLocation2Web = gSelectedLocation2WebPrev
                            FoundLoc2 = True
                            Exit For
                        End If
                    Next
                End If
                If FoundLoc2 = False Then
                    For i = 1 To UBound(LinkList2)
                        If LinkList2(i).Name = gSelectedLocation2WebPrevPrev Then
                            Location2Index = i
                            gSelectedLocation2Web = gSelectedLocation2WebPrevPrev
                            Exit For
                        End If
                    Next
                End If
                If gSelectedLocation2Web = "" Then
                    Location2Index = gSelectedLoc2Index
                End If
            End If
        End If

        ' After this block, both indices point at a valid slot. Any unmatched level, whose index
        ' is 0 or less, becomes "All" at slot 0.
        If bUseLocDrillDown Then

            If Not (LocationIndex > 0) Then
                gSelectedLocationWeb = "All"
                LocationIndex = gSelectedLocIndex
            End If

            If Not (Location2Index > 0) Then
                gSelectedLocation2Web = "All"
                Location2Index = gSelectedLoc2Index
            End If

        Else

            ' Without drill-down, the inactive level is pinned to slot 0. Only the active level
            ' keeps its matched index, or drops to "All" if none matched.
            If gSelectedLocationUse = 0 Or bUseLocation2 = False Then

                Location2Index = gSelectedLoc2Index
                If Not (LocationIndex > 0) Then
                    gSelectedLocationWeb = "All"
                    LocationIndex = gSelectedLocIndex
                End If

            Else

                LocationIndex = gSelectedLocIndex
                If Not (Location2Index > 0) Then
                    gSelectedLocation2Web = "All"
                    Location2Index = gSelectedLoc2Index
                End If

            End If

        End If

        stb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)

        ' The first visit seeds both history slots with the current selection, so the fallback
        ' comparisons have a value to match.
        If gSelectedLocationWebPrev = "" Then
            gSelectedLocationWebPrev = gSelectedLocationWeb
            gSelectedLocationWebPrevPrev = gSelectedLocationWeb
        End If
        If gSelectedLocation2WebPrev = "" Then
            gSelectedLocation2WebPrev = gSelectedLocation2Web
            gSelectedLocation2WebPrevPrev = gSelectedLocation2Web
        End If

        ' History shifts only on a real change to a named location. Example: Prev "Kitchen",
        ' PrevPrev "Garage", new selection "Den" gives Prev "Den" and PrevPrev "Kitchen". Choosing
        ' "All" leaves the history alone.
        If gSelectedLocationWeb <> gSelectedLocationWebPrev And gSelectedLocationWeb <> "All" Then
            gSelectedLocationWebPrevPrev = gSelectedLocationWebPrev
            gSelectedLocationWebPrev = gSelectedLocationWeb
        End If

        If gSelectedLocation2Web <> gSelectedLocation2WebPrev And gSelectedLocation2Web <> "All" Then
            gSelectedLocation2WebPrevPrev = gSelectedLocation2WebPrev
            gSelectedLocation2WebPrev = gSelectedLocation2Web
        End If

        ' bLocationFirst sets which drop-down comes first. The same order is used for the column
        ' headings and the row cells below, so headers and data line up.
        If bLocationFirst Then
            stb.Append(HTML_StartTable(0, 0, 50))
            stb.Append("<tr>")
            stb.Append(HTML_StartCell("", 1, 0, True, 0))
            stb.Append(HTML_StartForm("guideform") & vbNewLine)
            stb.Append("<B>" & gLocLabel & ": </B>" & vbNewLine)
            ' Choosing an option navigates to its value, such as stat?location=Den, which comes
            ' back into this function as a location pair.
            stb.Append("<SELECT class=""formdropdown"" name=""guidelinks"" onChange=""window.location=document.guideform.guidelinks.options[document.guideform.guidelinks.selectedIndex].value"">" & vbNewLine)

            For i = 0 To UBound(NewLinklist)
                If i = LocationIndex Then
                    stb.Append("<OPTION SELECTED value=""" & NewLinklist(i).Value & """>" & HttpUtility.HtmlEncode(NewLinklist(i).Name) & ControlChars.CrLf)
                Else
                    stb.Append("<OPTION value=""" & NewLinklist(i).Value & """>" & HttpUtility.HtmlEncode(NewLinklist(i).Name) & ControlChars.CrLf)
                End If
            Next

            stb.Append("</select>" & vbNewLine)
            stb.Append("</form>" & vbNewLine)
            stb.Append("</td>" & vbNewLine)
            stb.Append(HTML_StartCell("", 1, 0, True, 0))
            If bUseLocation2 Then
                stb.Append(HTML_StartForm("guideform2") & vbNewLine)
                stb.Append("<B>" & gLocLabel2 & ": </B>" & vbNewLine)
                stb.Append("<SELECT class=""formdropdown"" name=""guidelinks2"" onChange=""window.location=document.guideform2.guidelinks2.options[document.guideform2.guidelinks2.selectedIndex].value"">" & vbNewLine)
                For i = 0 To UBound(LinkList2)
                    If i = Location2Index Then
                        stb.Append("<OPTION SELECTED value=""" & LinkList2(i).Value & """>" & HttpUtility.HtmlEncode(LinkList2(i).Name) & ControlChars.CrLf)
                    Else
                        stb.Append("<OPTION value=""" & LinkList2(i).Value & """>" & HttpUtility.HtmlEncode(LinkList2(i).Name) & ControlChars.CrLf)
                    End If
                Next
                stb.Append("</select>" & vbNewLine)
                stb.Append("</form>" & vbNewLine)
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            stb.Append("</table>" & vbCrLf & vbCrLf)
        Else
            stb.Append(HTML_StartTable(0, 0, 50))
            stb.Append("<tr>")
            stb.Append(HTML_StartCell("", 1, 0, True, 0))
            If bUseLocation2 Then
                stb.Append(HTML_StartForm("guideform2") & vbNewLine)
                stb.Append("<B>" & gLocLabel2 & ": </B>" & vbNewLine)
                stb.Append("<SELECT class=""formdropdown"" name=""guidelinks2"" onChange=""window.location=document.guideform2.guidelinks2.options[document.guideform2.guidelinks2.selectedIndex].value"">" & vbNewLine)
                For i = 0 To UBound(LinkList2)
                    If i = Location2Index Then
                        stb.Append("<OPTION SELECTED value=""" & LinkList2(i).Value & """>" & HttpUtility.HtmlEncode(LinkList2(i).Name) & ControlChars.CrLf)
                    Else
                        stb.Append("<OPTION value=""" & LinkList2(i).Value & """>" & HttpUtility.HtmlEncode(LinkList2(i).Name) & ControlChars.CrLf)
                    End If
                Next
                stb.Append("</select>" & vbNewLine)
                stb.Append("</form>" & vbNewLine)
            End If
            stb.Append("</td>" & vbNewLine)
            stb.Append(HTML_StartCell("", 1, 0, True, 0))
            stb.Append(HTML_StartForm("guideform") & vbNewLine)
            stb.Append("<B>" & gLocLabel & ": </B>" & vbNewLine)
            stb.Append("<SELECT class=""formdropdown"" name=""guidelinks"" onChange=""window.location=document.guideform.guidelinks.options[document.guideform.guidelinks.selectedIndex].value"">" & vbNewLine)
            For i = 0 To UBound(NewLinklist)
                If i = LocationIndex Then
                    stb.Append("<OPTION SELECTED value=""" & NewLinklist(i).Value & """>" & HttpUtility.HtmlEncode(NewLinklist(i).Name) & ControlChars.CrLf)
                Else
                    stb.Append("<OPTION value=""" & NewLinklist(i).Value & """>" & HttpUtility.HtmlEncode(NewLinklist(i).Name) & ControlChars.CrLf)
                End If
            Next
            stb.Append("</select>" & vbNewLine)
            stb.Append("</form>" & vbNewLine)
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            stb.Append("</table>" & vbCrLf & vbCrLf)
        End If

        ' Reads the order from its first three letters, case-insensitively. "dec..." gives False
        ' and anything else gives True. An empty order gives True.
        If Link.Name <> "" Then
            If Link.Value = "" Then
                DescendingSort = True
            Else
                DescendingSort = IIf(LCase$(Left(Link.Value, 3)) = "dec", False, True)
            End If

            ' Maps the sort key to a readable heading. An unknown key gives an empty heading, so
            ' the "Turn Off Sorting" link is not shown.
            Select Case LCase$(Link.Name)
                Case "status"
                    sHeading = "Status"
                Case "location"
                    sHeading = gLocLabel
                Case "location2"
                    If bUseLocation2 Then
                        sHeading = gLocLabel2
                    Else
                        sHeading = "(unavailable)"
                    End If
                Case "name"
                    sHeading = "Name"
                Case "code"
                    sHeading = "Code"
                Case "type"
                    sHeading = "Device Type"
                Case "lastchange"
                    sHeading = "Last Change Date/Time"
                Case Else
                    sHeading = ""
            End Select
        Else
            sHeading = ""
        End If

        ' Example: key "name" with order "asc" gives "Device List: Sorted by Name, Ascending".
        If Len(sHeading) > 0 Then
            If DescendingSort Then
                sHeading = ": Sorted by " & sHeading & ", Ascending"
            Else
                sHeading = ": Sorted by " & sHeading & ", Descending"
            End If
        End If

        stb.Append(HTML_StartTable(0, 1, 100))
        If Len(sHeading) = 0 Then
            stb.Append("<tr>")
            stb.Append(HTML_StartCell("tableheader", ColSpan, 0, False, 0) & vbNewLine)
            stb.Append("Device List")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        Else
            stb.Append("<tr>")
            stb.Append(HTML_StartCell("tableheader", ColSpan, 0, False, 0) & vbNewLine)
            stb.Append("Device List" & sHeading)
            ' Links back with sortby=turnoff, which clears the saved sort field and order.
            stb.Append("&nbsp;&nbsp;" & AddLink("stat?sortby=turnoff", "Turn Off Sorting", Nothing, 0, 0, "TurnOffSort"))
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)
        End If

        stb.Append("<tr>")
        ' The check-all box sits in its own small form that also holds ref_page=stat.
        stb.Append(HTML_StartForm("chkAllForm"))
        stb.Append("<td class=""tablecolumn"">")
        stb.Append("<input class=""formcheckbox"" type=""checkbox"" name=""chkALL"" value="" "" onClick=""checkemall();"">")
        stb.Append("</td>" & vbCrLf)

        stb.Append(AddHidden("ref_page", "stat"))
        stb.Append("</form>" & vbCrLf)

        ' Each column link requests the opposite of the current order. With order "asc",
        ' DescendingSort is True and the links carry sortorder=dec, so clicking the active column
        ' flips its direction.
        ix = ""
        If DescendingSort Then
            ix = "&sortorder=dec"
        Else
            ix = "&sortorder=asc"
        End If

        stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=status" & ix, "Status", Nothing, 0, 0, "") & "</td>" & vbCrLf)

        If bLocationFirst Then
            stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=location" & ix, gLocLabel, Nothing, 0, 0, "") & "</td>" & vbCrLf)
            If bUseLocation2 Then
                stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=location2" & ix, gLocLabel2, Nothing, 0, 0, "") & "</td>" & vbCrLf)
            End If
        Else
            If bUseLocation2 Then
                stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=location2" & ix, gLocLabel2, Nothing, 0, 0, "") & "</td>" & vbCrLf)
            End If
            stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=location" & ix, gLocLabel, Nothing, 0, 0, "") & "</td>" & vbCrLf)
        End If

        stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=name" & ix, "Name", Nothing, 0, 0, "") & "</td>" & vbCrLf)
        ' The Code, Type and Last Change columns appear only when their flags equal 1. Row cells
        ' below check the same flags, so the column counts match.
        If gColCode = 1 Then stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=code" & ix, "Code", Nothing, 0, 0, "") & "</td>" & vbCrLf)
        If gColType = 1 Then stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=type" & ix, "Type", Nothing, 0, 0, "") & "</td>" & vbCrLf)
        If gColLastChange = 1 Then stb.Append("<td class=""tablecolumn"">" & AddLink("stat?sortby=lastchange" & ix, "Last Change", Nothing, 0, 0, "") & "</td>" & vbCrLf)
        stb.Append("<td class=""tablecolumn"" width=""10%"">Control</td></tr>" & vbCrLf)

        ' The header and everything built so far is sent at once. The buffer is then emptied and
        ' reused, so rows can be streamed one by one.
        gWebServer.tcpsend_header(state, "text/html")
        gWebServer.tcp_start_send(state, stb.ToString, False)
        stb.Length = 0

        Dim Ct As Integer
        Ct = 0
        Dim RatioUpdates As Boolean
        RatioUpdates = False

        ' DeviceListSort is module state that persists between requests, so it is emptied from
        ' position 1 until nothing is left before it is refilled.
        Do While DeviceListSort.Count > 0
            DeviceListSort.Remove(1)
        Loop

        If DeviceListSL.Count = 0 Then
        Else

            If bUseLocation2 = False Then gSelectedLocationUse = 0

            ' Sets the two filter names. With drill-down, both levels filter together. Without it,
            ' only the level chosen last filters and the other is "All".
            If bUseLocDrillDown Then
                ZoneName = gSelectedLocationWeb
                If bUseLocation2 Then
                    ZoneName2 = gSelectedLocation2Web
                Else
                    ZoneName2 = "All"
                End If
            Else
                If gSelectedLocationUse = 0 Then
                    ZoneName = gSelectedLocationWeb
                    ZoneName2 = "All"
                Else
                    ZoneName = "All"
                    ZoneName2 = gSelectedLocation2Web
                End If
            End If

            ' Walks every device through the enumerator until Finished. Null entries are skipped.
            devs = DV_Request(DeviceList_Request.Get_Enumerator)

            While Not devs.Finished

                dv = devs.GetNext

                If Not dv Is Nothing Then
                    ' Nothing locations become empty strings, so the Trim and ToLower comparisons
                    ' below cannot fail.
                    If dv.location2 Is Nothing Then dv.location2 = ""
                    If dv.location Is Nothing Then dv.location = ""
                    ' Location matching trims both sides and ignores case. A filter of "All"
                    ' matches every device, including ones with an empty location.
                    If (ZoneName = "All" Or ZoneName.Trim.ToLower = dv.location.Trim.ToLower) And (ZoneName2 = "All" Or ZoneName2.Trim.ToLower = dv.location2.Trim.ToLower) Then
                        ' A device with misc bit 32 set is left out unless gHideDevices is True
                        ' and CheckUserAccess(2) is also True. In that case it is listed like any
                        ' other.
                        If (dv.misc And 32) And (Not gHideDevices Or Not CheckUserAccess(2)) Then
                        Else
                            stbTemp.Length = 0
                            stbStatus.Length = 0
                            ' Renders the status once just to get its text. SortString is that
                            ' markup with HTML stripped, so a status sort compares visible text.
                            GetStatusPage_Status(dv, stbTemp, stbStatus, StatusPrefix)
                            dv.SortString = StripHTML(stbStatus.ToString, False)
                            stbTemp.Length = 0
                            stbStatus.Length = 0
                            ' Pads one-character unit codes with a leading zero so that text
                            ' ordering matches numeric ordering. Example: hc "a", dc "5" gives
                            ' "A05", which sorts before "A10". Without the pad, "A5" would sort
                            ' after "A10".
                            If dv.dc.Trim.Length = 1 Then
                                dv.SortCode = dv.hc.ToUpper & "0" & dv.dc
                            Else
                                dv.SortCode = dv.hc.ToUpper & dv.dc
                            End If
                            ' The last-change time is stored as fixed-width yyyyMMddHHmmssff text
                            ' so a string sort is chronological. "unknown" becomes the earliest
                            ' possible date at midnight, so such devices sort before any real
                            ' time.
                            If TimeLastChange(dv.hc, dv.dc).Trim.ToLower = "unknown" Then
                                dv.SortTime = Format(#12:00:00 AM#, "yyyyMMddHHmmssff")
                            Else
                                dv.SortTime = Format(CType(TimeLastChange(dv.hc, dv.dc), DateTime), "yyyyMMddHHmmssff")
                            End If
                            DeviceListSort.Add(dv)
                        End If
                    End If
                End If
            End While

        End If

        ' The sort runs on the collected devices by the property named for the chosen field. An
        ' empty or unknown key leaves them in enumeration order.
        If Link.Name <> "" Then

            Select Case LCase$(Link.Name)

                Case "status"
                    Call SortCollection(DeviceListSort, "SortString", DescendingSort, "")

                ' Sorts by name first, then by location. If the second pass keeps equal items in
                ' their order, devices within one location end up in name order.
                Case "location"
                    Call SortCollection(DeviceListSort, "Name", DescendingSort, "")
                    Call SortCollection(DeviceListSort, "location", DescendingSort, "")

                Case "location2"
                    If bUseLocation2 Then
                        Call SortCollection(DeviceListSort, "Name", DescendingSort, "")
                        Call SortCollection(DeviceListSort, "location2", DescendingSort, "")
                    End If

                Case "name"
                    Call SortCollection(DeviceListSort, "Name", DescendingSort, "")

                Case "code"
                    Call SortCollection(DeviceListSort, "SortCode", DescendingSort, "")

                Case "type"
                    Call SortCollection(DeviceListSort, "dev_type_string", DescendingSort, "")

                Case "lastchange"
                    Call SortCollection(DeviceListSort, "SortTime", DescendingSort, "")

                Case Else

            End Select
        End If

        ' Skips the iframe lookup block. Both paths meet at PostProcessing with DeviceListSort
        ' filled.
        GoTo PostProcessing

' Reached only for iframe refreshes. DeviceListSort is rebuilt from the references in IFrameRef
' instead of from the location filters.
LoadRatio:

        Do While DeviceListSort.Count > 0
            DeviceListSort.Remove(1)
        Loop

        ' A single reference without a comma is looked up directly. Device keys are the reference
        ' prefixed with "K".
        If InStr(sIFrameRef, ",") = 0 Then

            dv = Nothing
            Err.Clear()
            dv = DeviceListSL("K" & sIFrameRef.Trim)

            If Err.Number <> 0 Or dv Is Nothing Then
                ' For an unknown single reference, the caller gets this message in place of a
                ' script page. The reference is HTML-encoded before it is echoed.
                Return "Device reference " & HttpUtility.HtmlEncode(sIFrameRef) & " is invalid."
            Else
                DeviceListSort.Add(dv)
            End If

        Else

            NextEvent = 0
            i_RatioThisLoop = 0

            Dim sList() As String = Split(sIFrameRef, ",")

            ' More than seven references, an upper bound above 6, are refreshed in batches of six
            ' per call, rotating through the list. Seven or fewer are all refreshed every call.
            If UBound(sList) > 6 Then

                Dim ifd As IFrameData

                Err.Clear()
                ' The rotation position is kept per user in colIFrame. A missing entry raises an
                ' error under Resume Next, and a fresh entry starting at index 0 is created and
                ' stored.
                ifd = colIFrame(state.UserName)

                If Err.Number <> 0 Or ifd Is Nothing Then
                    ifd = New IFrameData
                    ifd.DevIndex = 0
                    ifd.DevList = ""
                    colIFrame.Add(state.UserName, ifd)
                End If

                ' The saved position is reused only when the same list is posted again and the
                ' index is still in range. A different list restarts at 0 and becomes the stored
                ' list.
                If sIFrameRef = ifd.DevList Then
                    NextEvent = ifd.DevIndex
                    If NextEvent < 0 Or NextEvent > UBound(sList) Then NextEvent = 0
                Else
                    NextEvent = 0
                    ifd.DevList = sIFrameRef
                End If

                ' Takes six consecutive references, wrapping to the start. Example: ten references
                ' with a stored index of 8 refresh entries 8, 9, 0, 1, 2 and 3, and the index 4 is
                ' stored for the next call. Unknown references use up a slot but add nothing.
                For i_RatioThisLoop = 1 To 6

                    Err.Clear()

                    dv = Nothing
                    dv = DeviceListSL("K" & sList(NextEvent).Trim)

                    If Err.Number <> 0 Or dv Is Nothing Then
                        GoTo SkipRatioDevice
                    Else
                        DeviceListSort.Add(dv)
                    End If

SkipRatioDevice:

                    NextEvent += 1
                    If NextEvent > UBound(sList) Then NextEvent = 0

                Next

                ifd.DevIndex = NextEvent

            Else

                ' Short lists: every reference is looked up in order, and unknown ones are skipped
                ' without an error message.
                For ZoneCtr = 0 To UBound(sList)

                    Err.Clear()

                    dv = Nothing
                    dv = DeviceListSL("K" & sList(ZoneCtr).Trim)

                    If Err.Number <> 0 Or dv Is Nothing Then
                    Else
                        DeviceListSort.Add(dv)
                    End If

                Next
            End If

        End If

PostProcessing:

        ' The client timer script is emitted only when the meta refresh is off, matching the
        ' LaunchTimer() call chosen for onload above.
        If Not gStatRefresh Then
            stb.Append(vbCrLf)
            stb.Append("<SCRIPT>" & ControlChars.CrLf)
            stb.Append("     var timerID = 0;" & ControlChars.CrLf)
            stb.Append("     var stopTimer = false;" & ControlChars.CrLf)
            stb.Append("     var tmrCount = 0;" & ControlChars.CrLf)
            stb.Append("     function UpdateTimer(sCount) {" & ControlChars.CrLf)

            If gRefresh > 0 Then

                ' With devices shown, the seconds between posts shrink as the list grows, with a
                ' floor of 4. Example: gRefresh 60 and 30 devices gives a divisor of 5 and 12
                ' seconds. Five batches of six at 12 seconds each cover all 30 in 60 seconds. With
                ' no devices, the value is gRefresh × 1000.
                If DeviceListSort.Count = 0 Then
                    refreshTicks = gRefresh * 1000
                Else
                    If DeviceListSort.Count >= 6 Then
                        refreshDivisor = DeviceListSort.Count / 6
                    Else
                        refreshDivisor = 1
                    End If
                    refreshTicks = CShort(gRefresh / refreshDivisor)
                    If refreshTicks < 4 Then refreshTicks = 4
                End If

                ' UpdateTimer re-arms itself every second and passes refreshTicks as the countdown
                ' length.
                stb.Append("         timerID = setTimeout(""UpdateTimer(" & refreshTicks.ToString & ")"", 1000);" & ControlChars.CrLf)

            Else
                ' gRefresh of 0 or less sets stopTimer, so LaunchTimer never starts and
                ' UpdateAllStatus never submits.
                stb.Append("         stopTimer = true;" & ControlChars.CrLf)
            End If

            ' The countdown is initialised on the first tick. When it drops below 1, refreshform
            ' is submitted into the hidden frame and the count restarts.
            stb.Append("         if (tmrCount==0){" & ControlChars.CrLf)
            stb.Append("             tmrCount = sCount;" & ControlChars.CrLf)
            stb.Append("         }" & ControlChars.CrLf)
            stb.Append("" & ControlChars.CrLf)
            stb.Append("         tmrCount--;" & ControlChars.CrLf)
            stb.Append("         if (tmrCount<1) {" & ControlChars.CrLf)
            stb.Append("             UpdateAllStatus();" & ControlChars.CrLf)
            stb.Append("             tmrCount = sCount;" & ControlChars.CrLf)
            stb.Append("         }" & ControlChars.CrLf)
            stb.Append(" " & vbTab & "}" & ControlChars.CrLf)
            stb.Append("" & ControlChars.CrLf)
            stb.Append("     function LaunchTimer() {" & ControlChars.CrLf)
            stb.Append("         if(stopTimer==false) {" & ControlChars.CrLf)
            stb.Append("             timerID = setTimeout(""UpdateTimer(" & refreshTicks.ToString & ")"", 1000);" & ControlChars.CrLf)
            stb.Append("         }" & ControlChars.CrLf)
            stb.Append(" " & vbTab & "}" & ControlChars.CrLf)
            stb.Append("" & ControlChars.CrLf)
            stb.Append("function UpdateAllStatus() {" & ControlChars.CrLf)
            stb.Append("         if(stopTimer==false) {" & ControlChars.CrLf)
            stb.Append("             document.refreshform.submit();" & ControlChars.CrLf)
            stb.Append("         }" & ControlChars.CrLf)
            stb.Append("}" & ControlChars.CrLf)
            stb.Append("</script>" & ControlChars.CrLf)
            stb.Append("" & ControlChars.CrLf)
        End If

        ' One row per device in DeviceListSort, in the order the sort left them. The same loop
        ' serves the full page and the iframe refresh.
        For Each dv In DeviceListSort

            If dv.Name Is Nothing Then dv.Name = ""
            If dv.location Is Nothing Then dv.location = ""
            If dv.location2 Is Nothing Then dv.location2 = ""

            stb.Append("<tr>")

            ' Each row's checkbox sits in its own form named after the device reference, so row
            ' names never collide.
            stb.Append("<form method=""post"" name=""chkOPForm" & dv.ref.ToString & """>")
            stb.Append("<td nowrap align=""center"" class=""" & trclass(toggle) & """>")

            ' Opens the device note editor for this reference in a new small window. The icon
            ' shows a filled note when HSUserNote is not blank.
            sUserNote = "window.open('swpb?operation=devicenote&title=Device%20Note&dvevref=" & dv.ref.ToString & "', '_blank', 'width=600,height=200,top=0,left=0,location=no,menubar=no,resizable=yes,scrollbars=no,status=no,titlebar=yes,toolbar=no');"

            If dv.HSUserNote.Trim = "" Then
                stb.Append("<a onClick=""" & sUserNote & """ href=""javascript://""><img src=""/images/BravoBex/note.gif"" alt=""Display or Edit User Note for " & dv.Name & """ border=""0""></a>")
            Else
                stb.Append("<a onClick=""" & sUserNote & """ href=""javascript://""><img src=""/images/BravoBex/note-filled.gif"" alt=""Display or Edit User Note for " & dv.Name & """ border=""0""></a>")
            End If

            stb.Append("<input class=""formcheckbox"" type=""checkbox"" name=""chkOP" & dv.ref.ToString & """ value=""" & dv.ref.ToString & """ onChange=""buildList(this);"">" & ControlChars.CrLf)

            ' Builds the comma-joined reference list that feeds IFrameRef and fulldevlist, for
            ' example "12,15,40", with DevList holding the same values as numbers.
            If Len(DevListString) = 0 Then

                DevListString = dv.ref.ToString
                ReDim DevList(0)
                DevList(0) = dv.ref
                RatioUpdates = True

            Else

                DevListString = DevListString & "," & dv.ref.ToString

                ReDim Preserve DevList(UBound(DevList) + 1)

                DevList(UBound(DevList)) = dv.ref

            End If

            stb.Append("</td>" & vbCrLf)

            stb.Append("</form>")

            ' stbStatus is cleared first because each call adds to it. Its contents become the
            ' dv_Status span here and the status text in the iframe update.
            stbStatus.Length = 0
            GetStatusPage_Status(dv, stb, stbStatus, StatusPrefix)

            ' The span ids carry the device reference, so the iframe reply can target
            ' dv_Status<ref>, dv_Time<ref> and dv_Control<ref> on the top page.
            stb.Append(HTML_WrapSpan("dv_Status" & dv.ref.ToString, stbStatus.ToString, True, False))
            stb.Append("</td>" & vbCrLf)

            ' The location cells follow the same order as the column headings, which is set by
            ' bLocationFirst.
            If bLocationFirst Then
                stb.Append(HTML_StartCell(trclass(toggle), 1, 0, False, 0))
                stb.Append(HttpUtility.HtmlEncode(dv.location))
                stb.Append("</td>" & vbCrLf)
                If bUseLocation2 Then
                    stb.Append(HTML_StartCell(trclass(toggle), 1, 0, False, 0))
                    stb.Append(HttpUtility.HtmlEncode(dv.location2))
                    stb.Append("</td>" & vbCrLf)
                End If
            Else
                If bUseLocation2 Then
                    stb.Append(HTML_StartCell(trclass(toggle), 1, 0, False, 0))
                    stb.Append(HttpUtility.HtmlEncode(dv.location2))
                    stb.Append("</td>" & vbCrLf)
                End If
                stb.Append(HTML_StartCell(trclass(toggle), 1, 0, False, 0))
                stb.Append(HttpUtility.HtmlEncode(dv.location))
                stb.Append("</td>" & vbCrLf)
            End If

            stb.Append(HTML_StartCell(trclass(toggle), 1, 0, False, 0))

            ' A blank name still gets a visible placeholder, so the edit link to deva<ref>&edit=1
            ' can be clicked.
            If dv.Name.Trim = "" Then
                stb.Append(AddLink("deva" & dv.ref.ToString & "&edit=1", "______", Nothing, 0, 0, ""))
            Else
                stb.Append(AddLink("deva" & dv.ref.ToString & "&edit=1", dv.Name, Nothing, 0, 0, ""))
            End If

            stb.Append("</td>" & vbCrLf)

            If gColCode = 1 Then
                stb.Append(HTML_StartCell(trclass(toggle), 1, 0, True, 0))
                stb.Append(dv.hc & dv.dc)
                ' When misc bit 4096 is set, zwave_nodeid is shown in brackets after the code.
                If (dv.misc And 4096) = 4096 Then
                    stb.Append(" (" & dv.zwave_nodeid.ToString & ")")
                End If
                stb.Append("</td>" & vbCrLf)
            End If

            If gColType = 1 Then
                stb.Append("<td nowrap class=""" & trclass(toggle) & """>")
                stb.Append(dv.dev_type_string)
                stb.Append("</td>" & vbCrLf)
            End If

            ' The last-change text is kept in stbTime so the iframe path can send the same value.
            ' "unknown" is shown as "Never Set".
            If gColLastChange = 1 Then
                stb.Append("<td nowrap class=""" & trclass(toggle) & """>")
                stbTemp.Length = 0

                If TimeLastChange(dv.hc, dv.dc).Trim.ToLower = "unknown" Then
                    stbTemp.Append("Never Set")
                Else
                    stbTemp.Append(FormatDate(CType(TimeLastChange(dv.hc, dv.dc), DateTime), True))
                End If

                stbTime.Length = 0
                stbTime.Append(stbTemp.ToString)

                stb.Append(HTML_WrapSpan("dv_Time" & dv.ref.ToString, stbTime.ToString, True, False))
                stb.Append("</td>" & vbCrLf)
            Else
                ' The dv_Time span is written even when the column is hidden, so every row has the
                ' id the update script writes to.
                stb.Append(HTML_WrapSpan("dv_Time" & dv.ref.ToString, stbTime.ToString, False, False))
            End If

            ' The control form posts to /stif into the hidden deviceframe, so acting on a device
            ' refreshes that row without reloading the page.
            stb.Append("<form method=""post"" name=""ctrlform"" target=""deviceframe"" action=""/stif"">" & vbCrLf)
            stb.Append("<td nowrap id=""dx" & dv.ref.ToString & """ class=""" & trclass(toggle) & """>" & vbCrLf)

            stbTemp.Length = 0
            ' The bm<ref> anchor is what the onload jump scrolls to. The hidden bookmark and
            ' IFrameRef fields send this device's reference back with the control post.
            stbTemp.Append("<a name=""bm" & Trim$(Str$(dv.ref)) & """></a>" & vbCrLf)
            stbTemp.Append(AddHidden("bookmark", Trim$(Str$(dv.ref))) & vbCrLf)
            stbTemp.Append(AddHidden("IFrameRef", dv.ref.ToString))

            stbTemp.Append(GetStatusPage_Control(dv))

            ' A copy of the control markup is kept for the iframe update. stbTemp itself is what
            ' goes into this page.
            stbControl.Length = 0
            stbControl.Append(stbTemp.ToString)
            stb.Append(HTML_WrapSpan("dv_Control" & dv.ref.ToString, stbTemp.ToString, True, False))

            stb.Append("</td></form>" & vbCrLf & vbCrLf)

            Ct += 1
            ' toggle alternates between 0 and 1 to pick the trclass style for alternating rows.
            toggle = toggle Xor 1

            stb.Append("</tr>")

            ' On a full page, each row is sent as soon as it is built and the buffer is emptied.
            ' On the iframe path, nothing is sent here.
            If Not IFrameReturn Then

                gWebServer.tcp_start_send(state, stb.ToString, False)
                stb.Length = 0

            Else

                ' With several devices, a per-device update function and a call carrying the
                ' escaped status, time and control markup plus the style prefix are collected and
                ' returned together after the loop.
                If DeviceListSort.Count > 1 Then

                    stbUpdateScripts.Append(GetStatusPage_UpdateScript(dv))

                    stbUpdateCalls.Append("updatedev" & dv.ref.ToString & "('")
                    stbUpdateCalls.Append(Escape(stbStatus.ToString))
                    stbUpdateCalls.Append("','")
                    stbUpdateCalls.Append(Escape(stbTime.ToString))
                    stbUpdateCalls.Append("','")
                    stbUpdateCalls.Append(Escape(stbControl.ToString))
                    stbUpdateCalls.Append("','")
                    stbUpdateCalls.Append(StatusPrefix)
                    stbUpdateCalls.Append("'); ")

                ElseIf DeviceListSort.Count = 1 Then

                    stbScripting.Length = 0
                    stbScripting.Append("<html><body onload=""window.top.dv_Status" & dv.ref.ToString & ".innerHTML=unescape('")
                    stbScripting.Append(Escape(stbStatus.ToString))
                    stbScripting.Append("');")

                    stbScripting.Append("window.top.dv_Time" & dv.ref.ToString & ".innerHTML=unescape('")
                    stbScripting.Append(Escape(stbTime.ToString))
                    stbScripting.Append("');")

                    stbScripting.Append("window.top.dv_Control" & dv.ref.ToString & ".innerHTML=unescape('")
                    stbScripting.Append(Escape(stbControl.ToString))
                    stbScripting.Append("');")

                    stbScripting.Append(" window.top.dv" & dv.ref.ToString & ".className='" & StatusPrefix & "'; ")

                    stbScripting.Append("window.top.CTime.innerHTML = '" & Now.ToString & "'; " & vbCrLf)

                    stbScripting.Append("""></body></html>")

                    Return stbScripting.ToString

                Else

                    stbScripting.Length = 0
                    stbScripting.Append("<html><body onload=""window.top.CTime.innerHTML = '" & Now.ToString & "'; " & vbCrLf)
                    stbScripting.Append("""></body></html>")

                    Return stbScripting.ToString

                End If

            End If
        Next

        ' The combined reply for several devices: onload sets the clock, then runs every collected
        ' update call, and the collected update functions are placed in the body.
        If IFrameReturn Then
            stbScripting.Length = 0
            stbScripting.Append("<html><body onload=""")
            stbScripting.Append("window.top.clock.innerHTML = '" & Now() & "'; " & vbCrLf)
            stbScripting.Append(stbUpdateCalls.ToString)
            stbScripting.Append(""">")
            stbScripting.Append(stbUpdateScripts.ToString)
            stbScripting.Append("</body></html>")
            Return stbScripting.ToString
        End If

        ' This form is what UpdateAllStatus submits. It sends every shown reference, so the timed
        ' refresh covers the whole list in batches on the iframe path.
        stb.Append("<form method=""post"" name=""refreshform"" target=""deviceframe"" action=""/stif"">" & vbCrLf)
        stb.Append(AddHidden("IFrameRef", DevListString))
        stb.Append(AddHidden("ref_page", "stif"))
        stb.Append("</form>" & vbCrLf)

        ' The zero-size frame that receives every /stif post from this page, so their replies
        ' never replace the page.
        stb.Append("<iframe height=""0"" width=""0"" src=""/blan"" name=""deviceframe"" id=""dvframe""></iframe>")

        Dim LocCtr As Integer
        Dim LinkList3() As Global_Enums.pair

        ' When that flag is True, the move and copy lists combine FixedLocations with the current
        ' location names into one sorted, duplicate-free list. Otherwise they reuse the drop-down
        ' list as is.
        If Cooper_Controller_Exchange = True Then

            SL = New SortedList
            Dim Zone As Global_Enums.pair
            Dim CI As Integer

            If Not FixedLocations Is Nothing Then

                For LocCtr = 0 To UBound(FixedLocations)

                    Zone = Nothing
                    Zone.Name = FixedLocations(LocCtr)
                    Zone.Value = Zone.Name

                    ' A repeated fixed name makes Add fail, and under Resume Next that entry is
                    ' skipped. Names from NewLinklist are checked with Contains before they are
                    ' added.
                    SL.Add(Zone.Name, Zone)

                Next
            End If

            For LocCtr = 0 To UBound(NewLinklist)

                If Not SL.Contains(NewLinklist(LocCtr).Name) Then
                    SL.Add(NewLinklist(LocCtr).Name, NewLinklist(LocCtr))
                End If

            Next

            ' Sized to exactly SL.Count entries, with upper bound SL.Count - 1, unlike the +1
            ' sizing used for the drop-down lists.
            ReDim LinkList3(SL.Count - 1)

            For CI = 0 To SL.Count - 1
                LinkList3(CI) = SL.GetByIndex(CI)
            Next

        Else

            ReDim LinkList3(UBound(NewLinklist))

            For LocCtr = 0 To UBound(NewLinklist)
                LinkList3(LocCtr) = NewLinklist(LocCtr)
            Next

        End If

        ' The bulk-operation row spans the full table width using the ColSpan worked out at the
        ' start.
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""left"" class=""tableroweven"" colspan=""" & ColSpan.ToString & """>" & vbCrLf)
        stb.Append("<form method=""post"" name=""statform"">" & vbCrLf)

        ' Picking an operation passes its code and the devoplinklist value to selOpBox.
        stb.Append("<SELECT class=""formdropdown"" name=""devoplinks"" onChange=""selOpBox(document.statform.devoplinks[document.statform.devoplinks.selectedIndex].value, document.statform.devoplinklist.value);"">" & vbNewLine)

        stb.Append("<OPTION SELECTED value="" "" >" & vbNewLine)
        stb.Append("<OPTION value=""MOVE"" >Change selected device(s) " & gLocLabel & vbNewLine)
        If bUseLocation2 Then
            stb.Append("<OPTION value=""MOVE2"" >Change selected device(s) " & gLocLabel2 & vbNewLine)
        End If
        stb.Append("<OPTION value=""HIDE"" >Hide selected devices (when 'Hide Marked' is used)" & vbNewLine)
        stb.Append("<OPTION value=""UNHIDE"" >UnHide selected devices" & vbNewLine)
        stb.Append("<OPTION value=""COPY"" >Copy selected devices" & vbNewLine)
        stb.Append("<OPTION value=""EXPORT"" >Export selected devices" & vbNewLine)
        stb.Append("<OPTION value=""DVREF"" >View event references for a device." & vbNewLine)
        stb.Append("<OPTION value=""DELETE"" >Delete selected devices" & vbNewLine)

        stb.Append("</select>" & vbNewLine)

        stb.Append(AddHidden("ref_page", "stat") & vbNewLine)

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("dvRef", "") & vbNewLine)

        ' Carries the full list of shown references with the operation form.
        stb.Append(AddHidden("fulldevlist", DevListString) & vbNewLine)

        stb.Append("</td>" & vbCrLf)
        stb.Append("</form>" & vbCrLf & vbCrLf)
        stb.Append("</tr>" & vbCrLf)

        stb.Append("</table>" & vbCrLf)

        stb.Append(vbCrLf)
        ' Each operation has a hidden panel with its own form. The devop field names the operation
        ' and ref_page names the handler, while devoplinklist is sent empty from here.
        stb.Append("<span style=""display:none;"" id=""opactionmove"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablemove"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopmove"">" & vbCrLf)
        ' Chooses "an" when the location label starts with a vowel. Example: "Area" gives "Pick an
        ' Area".
        If InStr("aeiou", Left(gLocLabel.Trim.ToLower, 1)) > 0 Then
            stb.Append("<B>Pick an ")
        Else
            stb.Append("<B>Pick a ")
        End If

        stb.Append(gLocLabel & " to change the selected devices to,<br>or enter a new " & gLocLabel & " in the input box.</B><br>" & vbCrLf)

        stb.Append("<SELECT class=""formdropdown"" name=""moveloc"">")
        ' "All" is never offered as a move target. The option whose index equals LocationIndex is
        ' pre-selected, and names are HTML-encoded both in the value and in the text.
        For ZoneCtr = 0 To UBound(LinkList3)
            If LinkList3(ZoneCtr).Name <> "All" Then
                If ZoneCtr = LocationIndex Then
                    stb.Append("<OPTION SELECTED value=""" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name))
                Else
                    stb.Append("<OPTION value=""" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name))
                End If
            End If
        Next
        stb.Append("</select>" & vbCrLf)
        stb.Append("<input type=""text"" name=""newlocation"" size=""20"">" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imghidec"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactionmove.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "MOVE") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvopmove") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)
        stb.Append(vbCrLf)

        ' The outer span is written even when the second level is off, and then it holds nothing.
        stb.Append("<span style=""display:none;"" id=""opactionmove2"">" & vbCrLf)
        If bUseLocation2 Then
            stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablemove2"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
            stb.Append("<tr>" & vbCrLf)
            stb.Append("<td align=""center"">" & vbCrLf)
            stb.Append("<form method=""POST"" name=""dvopmove2"">" & vbCrLf)
            If InStr("aeiou", Left(gLocLabel2.Trim.ToLower, 1)) > 0 Then
                stb.Append("<B>Pick an ")
            Else
                stb.Append("<B>Pick a ")
            End If

            stb.Append(gLocLabel2 & " to change the selected devices to,<br>or enter a new " & gLocLabel2 & " in the input box.</B><br>" & vbCrLf)

            stb.Append("<SELECT class=""formdropdown"" name=""moveloc2"">")
            ' Same rules as the first-level move list: "All" is skipped and the option at
            ' Location2Index is pre-selected.
            For ZoneCtr = 0 To UBound(LinkList2)
                If LinkList2(ZoneCtr).Name <> "All" Then
                    If ZoneCtr = Location2Index Then
                        stb.Append("<OPTION SELECTED value=""" & HttpUtility.HtmlEncode(LinkList2(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList2(ZoneCtr).Name))
                    Else
                        stb.Append("<OPTION value=""" & HttpUtility.HtmlEncode(LinkList2(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList2(ZoneCtr).Name))
                    End If
                End If
            Next
            stb.Append("</select>" & vbCrLf)
            stb.Append("<input type=""text"" name=""newlocation2"" size=""20"">" & vbCrLf)

            stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
            stb.Append("<img border=""0"" id=""imghidec"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactionmove2.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

            stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

            stb.Append(AddHidden("devop", "MOVE2") & vbNewLine)

            stb.Append(AddHidden("ref_page", "dvopmove2") & vbNewLine)

            stb.Append("</form>" & vbCrLf)
            stb.Append("</td></tr></table>" & vbCrLf)
        End If
        stb.Append("</span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' The hide panel only asks for confirmation and posts devop=HIDE to dvophide.
        stb.Append("<span style=""display:none;"" id=""opactionhide"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablehide"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvophide"">" & vbCrLf)

        stb.Append("<B>Confirm the 'Mark Hidden' operation for the selected device(s).</B><br>" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imghidec"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactionhide.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "HIDE") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvophide") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' The unhide panel mirrors hide and posts devop=UNHIDE to dvopunhide.
        stb.Append("<span style=""display:none;"" id=""opactionunhide"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablehide"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopunhide"">" & vbCrLf)

        stb.Append("<B>Confirm the 'Mark Unhidden' operation for the selected device(s).</B><br>" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imghidec"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactionunhide.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "UNHIDE") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvopunhide") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' This panel sends a single device reference in dvRef to the evdr handler instead of a
        ' device list.
        stb.Append("<span style=""display:none;"" id=""opactiondvref"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablehide"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopdvref"">" & vbCrLf)

        stb.Append("<B>View event references for a device.</B><br>" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imgdvrefc"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactiondvref.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("dvRef", "") & vbNewLine)

        stb.Append(AddHidden("ref_page", "evdr") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' The copy panel reuses the merged location list and the same pre-selection as move, and
        ' posts devop=COPY to dvopcopy.
        stb.Append("<span style=""display:none;"" id=""opactioncopy"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tablecopy"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopcopy"">" & vbCrLf)

        stb.Append("<B>Pick a location to copy the selected devices to,<br>leave the location unchanged,<br>or enter a new location in the input box.</B><br>" & vbCrLf)
        stb.Append("<SELECT class=""formdropdown"" name=""copyloc"">")
        For ZoneCtr = 0 To UBound(LinkList3)
            If LinkList3(ZoneCtr).Name <> "All" Then
                If ZoneCtr = LocationIndex Then
                    stb.Append("<OPTION SELECTED value=""" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name))
                Else
                    stb.Append("<OPTION value=""" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name) & """>" & HttpUtility.HtmlEncode(LinkList3(ZoneCtr).Name))
                End If
            End If
        Next
        stb.Append("</select>" & vbCrLf)
        stb.Append("<input type=""text"" name=""newlocation"" size=""20"">" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imgcopyc"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactioncopy.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "COPY") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvopcopy") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' The export panel takes a file name and a "create new" checkbox, and posts devop=EXPORT
        ' to dvopexport.
        stb.Append("<span style=""display:none;"" id=""opactionexport"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tableexport"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopexport"">" & vbCrLf)

        stb.Append("<B>Enter a database filename (relative to the BravoBex <br>directory) for the exported devices to be written to.</B><br>" & vbCrLf)
        stb.Append("<input type=""text"" name=""exportfile"" size=""60""><br>" & vbCrLf)
        stb.Append("<input type=""checkbox"" name=""exportover"" value=""ON"">Create New (Appends to an existing database if unchecked.)<br>" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imgexportc"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactionexport.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "EXPORT") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvopexport") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table>" & vbCrLf)
        stb.Append("</span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append(vbCrLf)
        ' The delete panel only asks for confirmation and posts devop=DELETE to dvopdelete.
        stb.Append("<span style=""display:none;"" id=""opactiondelete"">" & vbCrLf)
        stb.Append("<table border=""3"" cellpadding=""0"" cellspacing=""0"" id=""tabledelete"" style=""border-style: solid; padding: 1px"" bordercolor=""#000080"">" & vbCrLf)
        stb.Append("<tr>" & vbCrLf)
        stb.Append("<td align=""center"">" & vbCrLf)
        stb.Append("<form method=""POST"" name=""dvopdelete"">" & vbCrLf)

        stb.Append("<B>Confirm DELETE for the selected device(s).</B><br>" & vbCrLf)

        stb.Append(FormGraphicInputButton("doit", "/images/BravoBex/button_go.gif", "go", "Go", "") & vbNewLine)
        stb.Append("<img border=""0"" id=""imgdeletec"" src=""/images/BravoBex/button_cancel.gif"" alt=""Cancel"" onClick=""opactiondelete.style.display='none'; statform.devoplinks.selectedIndex = 0;"" ></p>")

        stb.Append(AddHidden("devoplinklist", "") & vbNewLine)

        stb.Append(AddHidden("devop", "DELETE") & vbNewLine)

        stb.Append(AddHidden("ref_page", "dvopdelete") & vbNewLine)

        stb.Append("</form>" & vbCrLf)
        stb.Append("</td></tr></table></span>" & vbCrLf)
        stb.Append(vbCrLf)

        stb.Append("<img border=""0"" src=""/images/BravoBex/5-x-5_trans_spacer.gif"">")
        stb.Append("<br>")
        stb.Append(AddFuncLink("#statTop", "Top", False))

        stb.Append("<a name=""statBottom""></a>")

        ' Two hidden forms with empty fields post into deviceframe. One carries a selectdim field
        ' and the other a selectvalue field, each with control_device, bookmark and IFrameRef.
        stb.Append("<form method=""post"" name=""dimform"" target=""deviceframe"" action=""/stif"">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""ref_page"" value=""stif"">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""control_device"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""bookmark"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""selectdim"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""IFrameRef"" value="""">" & vbCrLf)
        stb.Append("</form>" & vbCrLf)
        stb.Append("<form method=""post"" name=""dimformvalue"" target=""deviceframe"" action=""/stif"">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""ref_page"" value=""stif"">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""control_device"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""bookmark"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""selectvalue"" value="""">" & vbCrLf)
        stb.Append("<input type=""hidden"" name=""IFrameRef"" value="""">" & vbCrLf)
        stb.Append("</form>" & vbCrLf)

        stb.Append("</body>" & vbCrLf)
        stb.Append("</html>" & vbCrLf)

        ' The body is closed before the footer markup is added. This string is the part of the
        ' page not already streamed, which the caller receives.
        stb.Append(PageFooter(False))

        Return stb.ToString

    End Function

End Module
