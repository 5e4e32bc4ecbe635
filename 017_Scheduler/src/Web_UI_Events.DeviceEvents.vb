' Builds the web page that lists the events referencing one device. The device is found in this
' order: a "dvRef" pair in the parsed request, then a "dvRef" value taken from the raw string,
' then the global gDVRef. A "group" pair only sets gSelectedGroupWeb. If no device is found, an
' error page is sent straight to the client and an empty string is returned. Otherwise the device
' goes to GetEventsPage.
Imports Scheduler.Classes
Imports HSCF
Imports HSCF.Scheduler
Imports HSCF.Scheduler.Jscript

Partial Module Web_UI_Events

    Friend Function GetDeviceReferenceEvents(ByRef state As StateObject, ByVal strdvRef As String) As String

        Dim tmp As String = ""
        Dim dvRef As Integer
        Dim dev As DeviceClass
        dev = Nothing
        Dim gFound As Boolean = False

        Dim actPTR As Integer

        On Error GoTo 0

        'Try parsing the url for the filter that might have been used to get here
        Dim sMsg As New clsString

        If state.tPair Is Nothing Then
            'nothing to worry about just displaying the events for the current device
        Else

            actPTR = state.tPair.Length

            'Check the group
            If actPTR > 0 Then
                For tIndex As Short = 0 To actPTR - 1
                    If state.tPair(tIndex).Name = "dvRef" Then
                        'device
                        dvRef = Val(Trim(state.tPair(tIndex).Value))
                        If dvRef > 0 Then
                            ' Devices are keyed by "K" plus the reference, so dvRef 42 looks up
                            ' "K42". A non-numeric value gives 0 from Val and skips the lookup.
                            dev = DeviceListSL("K" & dvRef.ToString)
                            If Not dev Is Nothing Then
                                gSelectedGroupWeb = "(Device Reference)"
                            End If
                        End If
                    ElseIf state.tPair(tIndex).Name = "group" Then
                        gSelectedGroupWeb = state.tPair(tIndex).Value
                        gFound = True
                    End If

                Next
            End If
        End If

        If dev Is Nothing Then
            If InStr(strdvRef.ToUpper, "DVREF") > 0 Then
                ' The +6 skips the five letters of DVREF and the "=" after them. For
                ' "x?dvRef=42&group=A", tmp is "42&group=A" and the value kept is "42".
                tmp = Mid(strdvRef, InStr(strdvRef.ToUpper, "DVREF") + 6)
                If InStr(tmp, "&") = 0 Then
                    strdvRef = Trim(tmp)
                Else
                    strdvRef = Left(tmp, InStr(tmp, "&") - 1)
                End If
                If IsNumeric(strdvRef) Then
                    If Val(strdvRef) > 0 Then
                        dev = DeviceListSL("K" & strdvRef)
                        If Not dev Is Nothing Then
                            gSelectedGroupWeb = "(Device Reference)"
                        End If
                    End If
                End If
            End If

        End If

        If dev Is Nothing Then
            'This should not happen unless the user manually enters a dvRef parameter
            If Not (gDVRef Is Nothing) Then
                ' This is the last fallback, used only when neither the request nor the raw string
                ' yields a device.
                dev = gDVRef
            End If
        End If

        'Return Events related to device myEventDevice
        If dev Is Nothing Then
            sMsg.Add(PageTitle("Events Referencing Device Error", state, "", " closespans(); ", False, False, False, False, False))
            sMsg.Add("<p><b>The device reference ID passed to this page was invalid.</b></p>")
            sMsg.Add(PageFooter(False))
            ' The error page is sent directly rather than returned.
            gWebServer.tcpsend_data(state, sMsg.value)
            Return ""
        End If

        If Not gFound Then 'group had not been found
        End If

        Return GetEventsPage(state, "", dev, True)

    End Function


End Module
