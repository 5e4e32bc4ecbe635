' Three web page handlers for devices. ModDeviceStatus writes its own HTTP response straight to
' the client socket in pieces: it walks the device enumerator, keeps only devices in the selected
' location, skips devices whose node id is invalid or not listening, and polls the rest.
' Replace_Device reads the posted replace_delete and replace_keep refs and builds a form with two
' drop-downs listing every device, sorted by location and name. It returns that page as a string
' instead of sending it. ModDevice_Zwave_SyncSingle takes a device ref from the link, streams
' progress text, runs a single-node sync and then sends the result. All three look devices up in
' DeviceListSL by the key "K" plus the ref, and each streamed chunk except the closing one is
' preceded by incrementing state.disconnect.
#Region "Imports"
Imports System.Text
#End Region

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Each result line is sent as soon as its device is polled, so the browser shows progress
    ''' while slow devices are queried.
    ''' </summary>
    Friend Sub ModDeviceStatus(ByRef lnk As String, ByRef state As StateObject)


        Dim cnt As Integer
        Dim dvES As clsDeviceEnumeration
        Dim dv As Classes.DeviceClass
        Dim dvr As Integer
        Dim sSend As String

        sSend = ""
        dv = Nothing

        ' With On Error Resume Next, a failing statement is skipped and execution continues with
        ' the next one, so a failing call does not abort the page.
        On Error Resume Next

        ' The status line and headers end with two CRLFs, which closes the header block before the
        ' HTML that follows.
        sSend = "HTTP/1.0 200 OK" & vbCrLf
        sSend = sSend & "Server: BravoBex" & vbCrLf
        sSend = sSend & "Content-Type: text/html; charset=" & WebEncoding.WebName & vbCrLf & vbCrLf

        sSend = sSend & PageTitle("Polling Devices...", state, "", "", False, False, False, False, False)
        sSend = sSend & "<br>" & vbCrLf

        state.disconnect = state.disconnect + 1
        Send(state, sSend)

        ' While nodes are synchronizing, only the warning is shown, and the jump to endit still
        ' sends the footer.
        If gZwave.SyncingNodes Then
            sSend = HTML_StartFont("#FF0000") & "<b>" & vbCrLf
            sSend = sSend & "There is a Z-Wave node synchronization currently in progress - polling is currently disabled."
            sSend = sSend & "<br>" & vbCrLf & vbCrLf
            sSend = sSend & "Please try your request again later." & vbCrLf
            sSend = sSend & "</font></b><br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf

            state.disconnect = state.disconnect + 1
            Send(state, sSend)
            GoTo endit
        End If

        ' An empty device list jumps past the "no pollable devices" message, so the page holds
        ' only the title and the footer.
        If DeviceListSL.Count = 0 Then GoTo endit

        dvES = DV_Request(DeviceList_Request.Get_Enumerator)

        Do While Not dvES.Finished

            dv = dvES.GetNext
            ' Nothing entries are skipped, and the loop ends only when the enumerator reports
            ' Finished.
            If dv Is Nothing Then Continue Do

            ' With drill-down on, a device must match both the selected location and the selected
            ' location2, where "All" matches anything. The single-level check below is then
            ' applied as well.
            If bUseLocation2 And bUseLocDrillDown Then
                If Not dv.location = gSelectedLocationWeb And Not gSelectedLocationWeb = "All" Then GoTo skip1
                If Not dv.location2 = gSelectedLocation2Web And Not gSelectedLocation2Web = "All" Then GoTo skip1
            End If

            ' A gSelectedLocationUse of 0 filters on location; any other value filters on
            ' location2.
            If gSelectedLocationUse = 0 Then
                If Not dv.location = gSelectedLocationWeb And Not gSelectedLocationWeb = "All" Then GoTo skip1
            Else
                If Not dv.location2 = gSelectedLocation2Web And Not gSelectedLocation2Web = "All" Then GoTo skip1
            End If

            If dv.status_support Then

                ' A device with MISC bit 4096 or bit 262144 set is polled only if its node can be
                ' reached. Bit 262144 takes priority, so for MISC = 266240 (4096 + 262144) the
                ' parent's node id from Get_ZWave_Parent is used, not the device's own.
                If (dv.MISC And 4096) <> 0 OrElse _
                   (dv.MISC And 262144) <> 0 Then

                    If (dv.MISC And 262144) <> 0 Then
                        dvr = ZWave_Utils.Get_ZWave_Parent(dv).zwave_nodeid
                    Else
                        dvr = dv.zwave_nodeid
                    End If

                    ' A skipped device gets no output line and adds nothing to cnt.
                    If ZW_Constants.InvalidNode(dvr) Then Continue Do
                    If Not gZwave.zwave1.IsListening(dvr) Then Continue Do

                End If

                ' The node id in parentheses follows the same parent-or-own rule as the check
                ' above.
                sSend = "Polling: <b>" & DeviceName(dv) & "</b>"

                If (dv.MISC And 4096) <> 0 OrElse _
                   (dv.MISC And 262144) <> 0 Then
                    If (dv.MISC And 262144) <> 0 Then
                        sSend = sSend & " (" & ZWave_Utils.Get_ZWave_Parent(dv).zwave_nodeid.ToString & ")"
                    Else
                        sSend = sSend & " (" & dv.zwave_nodeid.ToString & ")"
                    End If
                End If

                ' If the client has disconnected, the sub returns at once, and no footer is sent.
                If state.workSocket.Connected = False Then Exit Sub

                ' Devices with a blank HSInterface are polled through CheckStatus; all others go
                ' to gHSPI.PollPluginDevice, and the result is shown as-is.
                If dv.HSInterface.Trim = "" Then

                    Dim sStatus As String
                    sStatus = CheckStatus(dv)

                    ' CheckStatus output is handled as follows: "true" reports ON when
                    ' gStatusCommand is 13 and OFF otherwise, "false" reports no response, and any
                    ' other non-empty text is shown verbatim. An empty result sends nothing and is
                    ' not counted.
                    If sStatus = "true" Then
                        cnt = cnt + 1

                        If gStatusCommand = 13 Then
                            sSend = sSend & " (Unit is ON)<br>" & vbCrLf
                            state.disconnect = state.disconnect + 1
                            Send(state, sSend)
                        Else
                            sSend = sSend & " (Unit is OFF)<br>" & vbCrLf
                            state.disconnect = state.disconnect + 1
                            Send(state, sSend)
                        End If

                    ElseIf sStatus = "false" Then
                        cnt = cnt + 1
                        sSend = sSend & " (No Response)<br>" & vbCrLf
                        state.disconnect = state.disconnect + 1
                        Send(state, sSend)

                    ElseIf sStatus <> "" Then
                        cnt = cnt + 1
                        sSend = sSend & " " & sStatus & "<br>" & vbCrLf
                        state.disconnect = state.disconnect + 1
                        Send(state, sSend)

                    End If

                Else

                    cnt = cnt + 1
                    sSend = sSend & " (Status is: " & gHSPI.PollPluginDevice(dv) & ")<br>" & vbCrLf
                    state.disconnect = state.disconnect + 1
                    Send(state, sSend)

                End If

            End If

skip1:
        Loop

        ' cnt counts only devices that produced an output line, so the message also appears when
        ' every device was filtered out or skipped.
        If cnt = 0 Then
            sSend = "<br>" & vbCrLf & "<b>There were no devices in this location that were pollable.</b><br>" & vbCrLf
            state.disconnect = state.disconnect + 1
            Send(state, sSend)
        End If

' endit is reached after the sync warning, after an empty device list, and at the normal end of
' the loop. The final send closes the h3 and adds the footer without incrementing
' state.disconnect.
endit:

        sSend = "<br>" & vbCrLf & "</h3>"
        sSend = sSend & PageFooter(False)

        Send(state, sSend)

    End Sub

    ''' <summary>
    ''' A non-empty Status is shown in red above the form, and the explanatory text further down
    ''' appears only when Status is blank.
    ''' </summary>
    Friend Function Replace_Device(ByRef state As StateObject, Optional ByVal Status As String = "") As String

        Dim dv As Classes.DeviceClass
        Dim dTo As Classes.DeviceClass = Nothing
        Dim dFrom As Classes.DeviceClass = Nothing
        Dim index As Integer = -1
        Dim fKeep As Integer = -1
        Dim c As Integer = 0
        Dim didKeep As Integer = 0
        Dim Devices As SortedList
        Dim i As Integer
        Dim cnt As Integer
        Dim tSearch As RDC
        Dim Delete As Global_Enums.pair()
        Dim KeepPair As Global_Enums.pair()
        Dim lCnt As String
        Dim b As New StringBuilder

        b.Append(PageTitle("Device Replacement", state, "", "", False, False, False, False, False))
        b.Append("<br><br>")

        If Status <> "" Then
            b.Append("<br>" & vbCrLf & "<H2>")
            b.Append(HTML_StartFont("#FF0000"))
            b.Append(Status)
            b.Append("</font>")
            b.Append("</H2><br>" & vbCrLf & "<br>" & vbCrLf)
        End If

        Try

            ' Val returns 0 for non-numeric text, and the scan stops early once both values are
            ' positive. Any exception leaves whatever values were found so far.
            For i = 0 To state.lPairs - 1

                If state.tPair(i).Name.ToLower = "replace_delete" Then
                    index = Val(state.tPair(i).Value.Trim)
                ElseIf state.tPair(i).Name.ToLower = "replace_keep" Then
                    fKeep = Val(state.tPair(i).Value.Trim)
                End If

                If index > 0 And fKeep > 0 Then Exit For

            Next

        Catch ex As Exception

        End Try

        ' For example, replace_delete=57 looks up key "K57". If no device is found, index becomes
        ' 0, so no entry is preselected or blanked below.
        If index > 0 Then

            Try
                dTo = DeviceListSL.Item("K" & index.ToString)
            Catch ex As Exception
                dTo = Nothing
            End Try

            If dTo Is Nothing Then index = 0

        End If

        If fKeep > 0 Then

            Try
                dFrom = DeviceListSL.Item("K" & fKeep.ToString)
            Catch ex As Exception
                dFrom = Nothing
            End Try

            If dFrom Is Nothing Then fKeep = 0

        End If

        Devices = New SortedList

        lCnt = ""

        ' Each label is built from the location parts and then the name. With bUseLocation2 and
        ' bLocationFirst, location "Kitchen", location2 "Upstairs" and name "Lamp" give "Kitchen
        ' Upstairs Lamp". A blank first part becomes eight spaces, but a blank second part adds
        ' only a single space.
        For cnt = 0 To DeviceListSL.Count - 1

            dv = DeviceListSL.GetByIndex(cnt)

            If Not dv Is Nothing Then

                lCnt = ""

                ' Nothing fields are replaced with "" on the device object itself, so the Trim
                ' calls below cannot fail on them.
                If dv.location Is Nothing Then dv.location = ""
                If dv.location2 Is Nothing Then dv.location2 = ""
                If dv.Name Is Nothing Then dv.Name = ""

                If bUseLocation2 Then
                    If bLocationFirst Then
                        If dv.location.Trim = "" Then
                            lCnt = lCnt & "        "
                        Else
                            lCnt = lCnt & dv.location.Trim & " "
                        End If
                        lCnt = lCnt & dv.location2.Trim & " "
                    Else
                        If dv.location2.Trim = "" Then
                            lCnt = lCnt & "        "
                        Else
                            lCnt = lCnt & dv.location2.Trim & " "
                        End If
                        lCnt = lCnt & dv.location.Trim & " "
                    End If
                Else
                    If dv.location.Trim = "" Then
                        lCnt = lCnt & "        "
                    Else
                        lCnt = lCnt & dv.location.Trim & " "
                    End If
                End If

                If dv.Name.Trim = "" Then
                    lCnt = lCnt & "        "
                Else
                    lCnt = lCnt & dv.Name
                End If

                tSearch = New RDC
                tSearch.dvRef = dv.ref
                tSearch.key = lCnt

                Try
                    ' The key is the label plus "-" plus the ref, so entries sort by label and
                    ' ties sort by ref as text (for example, "-10" comes before "-9"). A failed
                    ' Add, such as a duplicate key, is ignored, and that device is left out of
                    ' both lists.
                    Devices.Add(lCnt & "-" & dv.ref.ToString, tSearch)
                Catch ex As Exception

                End Try

            End If

        Next

        ' Both lists hold Count+1 slots: slot 0 is the blank "0" choice and slots 1..Count come
        ' from the sorted devices.
        ReDim Delete(0 To Devices.Count)
        ReDim KeepPair(0 To Devices.Count)

        Delete(0).Name = ""
        Delete(0).Value = "0"

        KeepPair(0).Name = ""
        KeepPair(0).Value = "0"

        ' Slot i + 1 mirrors the sorted entry i. The device picked for deletion is replaced in the
        ' keep list by a dashed entry with value -1, and the kept device is likewise replaced in
        ' the delete list. This stops one device from being chosen on both sides, and c and
        ' didKeep record which slots to preselect.
        For i = 0 To Devices.Count - 1

            tSearch = Devices.GetByIndex(i)

            If Not tSearch Is Nothing Then

                Delete(i + 1).Name = tSearch.key
                Delete(i + 1).Value = tSearch.dvRef.ToString

                KeepPair(i + 1).Name = tSearch.key
                KeepPair(i + 1).Value = tSearch.dvRef.ToString

                If index = tSearch.dvRef Then
                    c = i + 1
                    KeepPair(i + 1).Name = "-------------------------"
                    KeepPair(i + 1).Value = "-1"
                End If

                If fKeep = tSearch.dvRef Then
                    didKeep = i + 1
                    Delete(i + 1).Name = "-------------------------"
                    Delete(i + 1).Value = "-1"
                End If

            End If

        Next

        b.Append(HTML_StartForm(""))

        b.Append(HTML_StartTable(1, 2, 75))

        If Status.Trim = "" Then

            b.Append("<tr>")
            b.Append(HTML_StartCell("tablecelleven", 2, 2, False, 0))
            b.Append(HTML_StartFont("#000080") & "<H4>")
            b.Append("This tool allows you to replace or upgrade an existing device with another existing device in the system.")
            b.Append("&nbsp;In BravoBex, the unique device reference ID is used in events to indicate devices referenced in event ")
            b.Append("triggers, conditions, and actions.  If you (for example) replace an X-10 device with a new Z-Wave device, ")
            b.Append("it is a lot of work to edit all of the events referencing the old device and replace them with the new one.")
            b.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
            b.Append("That problem is solved with this tool.  Choose the device to be removed (the old device), then choose the new ")
            b.Append("device (to take its place) and this tool will remove the old device and give it's unique device reference ID ")
            b.Append("to the new device so that it will take the old device's place in all of your event references.")
            b.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
            b.Append("After you have made the change with this tool, you can rename the new device to be the same as the old one that ")
            b.Append("you replaced.")
            b.Append("</H4></font>")
            b.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
            b.Append(HTML_StartFont("#FF0000") & "<H3>")
            b.Append("PLEASE NOTE: This tool gives the unique device reference ID of one device to another device.  The unique ")
            b.Append("device reference ID is used by BravoBex in BravoBex's built-in event actions and triggers, but it MAY NOT ")
            b.Append("be what a plug-in or script uses to identify a device.  You ARE NOT guaranteed the results you expect by ")
            b.Append("using this tool with plug-in controlled devices, or if you replace a device of type 'A' with a device of ")
            b.Append("type 'B'.  USE THIS TOOL AT YOUR OWN RISK.")
            b.Append("</H3></font>")
            b.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
            b.Append("</td>")
            b.Append("</tr>" & vbCrLf)

        End If

        b.Append("<tr>")
        b.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0))
        b.Append("Device To Be Deleted")
        b.Append("</td>")
        b.Append(HTML_StartCell("tablecolumn", 1, 0, False, 0))
        b.Append("Device To Take Its Place")
        b.Append("</td>")
        b.Append("</tr>" & vbCrLf)

        b.Append("<tr>")
        b.Append(HTML_StartCell("", 1, 3, False, 0))
        ' The entry count passed is UBound + 1, which is Devices.Count + 1 and includes the blank
        ' "0" slot. c selects the device chosen for deletion, or slot 0 if none was chosen.
        b.Append(FormDropDown("", "replace_delete", Delete, UBound(Delete) + 1, c, True, False))
        b.Append("</td>")
        b.Append(HTML_StartCell("", 1, 3, False, 0))
        b.Append(FormDropDown("", "replace_keep", KeepPair, UBound(KeepPair) + 1, didKeep, True, False))
        b.Append("</td>")
        b.Append("</tr>" & vbCrLf)

        b.Append("<tr>")
        b.Append(HTML_StartCell("", 2, 3, False, 0))
        b.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
        b.Append(FormButton("replace_submit", "Make The Replacement", "Go ahead with the replacement.", "", "formbutton", True, -1))
        b.Append("</td>")
        b.Append("</tr>" & vbCrLf)

        b.Append("</table>" & vbCrLf)
        b.Append(AddHidden("ref_page", "repl"))
        b.Append("</form>" & vbCrLf)

        b.Append(PageFooter(False))

        Return b.ToString

    End Function

    ''' <summary>
    ''' The result page is normally sent over the socket as it is built. The returned string holds
    ''' only text that was not sent because the client was no longer connected.
    ''' </summary>
    Friend Function ModDevice_Zwave_SyncSingle(ByVal lnk As String, ByRef state As StateObject) As String

        Dim success As Boolean
        Dim sref As Integer
        Dim dv As Classes.DeviceClass = Nothing
        Dim pos As Integer
        Dim b As New StringBuilder

        ' If the lookup below throws, dv stays Nothing and the invalid-device page is returned.
        On Error Resume Next

        ' The ref is the text after the first "=". For "/x?ref=42", Mid gives "42" and the key
        ' becomes "K42". With no "=", InStr returns 0 and Val reads the whole link.
        pos = InStr(lnk, "=")
        sref = Val(Mid(lnk, pos + 1))

        dv = DeviceListSL.Item("K" & sref.ToString)

        If dv Is Nothing Then
            b.Append(PageTitle("Z-Wave Device Synchronization", state, "", "", False, False, False, False, False))
            b.Append("<br>Invalid device specified.")
            b.Append(PageFooter(False))
            Return b.ToString
        End If

        b.Append(PageTitle("Z-Wave Device Re-Sync: Device " & dv.Name, state, "", "", False, False, False, False, False))
        b.Append("<br><br>")

        b.Append("Querying node for it's capabilities... Please wait...<br>")
        b.Append(HTML_StartFont("#000080") & "This may take anywhere from a few seconds to several minutes depending upon the device and your network size.</font><br>")

        ' The waiting message is sent before the sync starts, because SyncSingleNode can take
        ' minutes to finish.
        If state.workSocket.Connected Then

            state.disconnect = state.disconnect + 1
            Send(state, b.ToString)

            b.Length = 0

        End If


        If state.workSocket.Connected Then

            state.disconnect = state.disconnect + 1
            Send(state, b.ToString)

            b.Length = 0

        End If

        success = False

        ' This call blocks until the node query finishes, and its Boolean result chooses the
        ' message below.
        success = gZwave.SyncSingleNode(dv, False)

        If success Then
            b.Append("Finished (" & HTML_StartFont("#008000") & "Success</font>)<br>")
        Else
            b.Append("Finished (" & HTML_StartFont("#FF0000") & "Error, could not complete synchronization process.</font>)<br>")
        End If

        b.Append("<br>" & vbCrLf)

        ' The link goes back to the device's properties page with edit=1.
        If dv Is Nothing = False Then
            b.Append("<br>" & vbCrLf & vbCrLf)
            b.Append(FormLinkButton("/deva" & dv.ref.ToString & "&edit=1", "Back to Device Properties", -1))
            b.Append("<br>" & vbCrLf & vbCrLf)
        End If

        b.Append(PageFooter(False))

        ' After a successful send the buffer is cleared, so the function returns an empty string.
        ' If the client has gone, the whole result page is returned to the caller instead.
        If state.workSocket.Connected Then

            Send(state, b.ToString)

            b.Length = 0

        End If

        ModDevice_Zwave_SyncSingle = b.ToString

    End Function
    
End Module
