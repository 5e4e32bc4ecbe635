' Builds the HTML for a Z-Wave device's configuration page in one StringBuilder, for the device
' reference parsed from the link. It first shows and clears the pending global status messages. It
' then offers location selectors for applying changes to similar devices, and appends one form per
' section that applies: scene-controller buttons, at most one manufacturer- or product-specific
' renderer chosen by an ElseIf chain, and sections for supported command classes (climate
' schedule, all on/off, wake-up interval, generic options). The shared bFailedToSend flag and lev
' value flow into the helper renderers, and a handled flag decides whether a ZWCONFIG marker is
' emitted. When Rube is True, the all on/off and wake-up sections use fixed values instead of
' querying the node.
Option Strict Off
Option Explicit On

Imports System.Text

Imports Scheduler.Classes


Partial Module Web_UI_Devices

    ''' <summary>
    ''' Returns the whole page for the device named in lnk: the text after the first '=' is read
    ''' with Val as the numeric device reference, and Rube is passed to every renderer that takes
    ''' it.
    ''' </summary>
    Friend Function ModDevice_Zwave(ByVal lnk As String, ByRef state As StateObject, Optional ByVal Rube As Boolean = False) As String
        Dim i, inc As Integer
        Dim lev As Integer
        Dim ans As Integer
        Dim devRef As Integer
        Dim DV As DeviceClass
        Dim handled As Boolean
        Dim vt As Integer
        Dim vl As Integer
        ' Set only when a previous configuration error is being reported; the renderers receive
        ' it, and the wake-up section turns it into the queued-command notice.
        Dim bFailedToSend As Boolean
        Dim wTime As TimeSpan
        Dim vs As String
        Dim arr() As pair
        Dim sb As New StringBuilder()
        ' DV is cleared before On Error Resume Next, so a lookup that raises leaves it Nothing and
        ' the invalid-device branch catches it.
        DV = Nothing
        ' From here on a runtime error skips to the next statement, so a failing helper leaves its
        ' part of the page out instead of aborting the response.
        On Error Resume Next

        ' If lnk has no '=', InStr returns 0 and Mid(lnk, 1) is the whole link; Val then gives 0
        ' unless the link starts with digits.
        i = InStr(lnk, "=")

        devRef = CType(Val(Mid(lnk, i + 1)), Integer)

        ' Devices are keyed by "K" plus the reference, e.g. reference 42 looks up "K42".
        DV = Global_Lists.DeviceListSL("K" & devRef.ToString)

        Dim sPageTitle As String = "Z-Wave Device Options"
        ' An unknown reference still returns a full page with title and footer.
        If DV Is Nothing Then
            sb.Append(PageTitle(sPageTitle, state))
            sb.Append("<br>Invalid device")
            sb.Append(PageFooter())
            Return sb.ToString()
        End If

        sb.Append(PageTitle(sPageTitle & ": Device " & DV.Name, state))

        sb.Append("<br><br>")

        ' Results of the last configuration attempt are global and shown once, then cleared so a
        ' refresh drops them. An error takes precedence, and a message waiting beside an error is
        ' not cleared, so it shows on a later render.
        If gLastConfigError <> String.Empty Then
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartFont("#FF0000") & vbNewLine)
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append("<b>Error setting/getting configuration to/from device, may not be responding</b>" & vbNewLine)
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append(gLastConfigError & vbNewLine)
            sb.Append("</font>" & vbNewLine)
            sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)
            gLastConfigError = String.Empty
            ' Marks this render as following a failed send; the wake-up section later shows the
            ' queued-command notice because of it.
            bFailedToSend = True
        Else
            If gLastConfigMessage <> "" Then
                sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)
                sb.Append(HTML_StartFont("#000080") & vbNewLine)
                sb.Append(gLastConfigMessage & vbNewLine)
                sb.Append("</font>" & vbNewLine)
                sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)
                gLastConfigMessage = String.Empty
            End If
        End If

        ' Nothing is normalised to empty so Trim can be called safely on the next line.
        If gMultiConfigResult Is Nothing Then gMultiConfigResult = String.Empty
        If gMultiConfigResult.Trim() <> String.Empty Then
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartFont("#000080") & vbNewLine)
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append("<b>Result of configuration change being applied to multiple devices:</b>" & vbNewLine)
            sb.Append("<br>" & vbNewLine & vbNewLine)
            sb.Append(gMultiConfigResult & vbNewLine)
            sb.Append("</font>" & vbNewLine)
            sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)
            gMultiConfigResult = String.Empty
        End If

        handled = False

        ' Scene-controller buttons get no location-selector table; every other device gets one
        ' before the main table.
        If Not clsZwave.IsSceneControllerButton(DV) Then
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartTable(, 2, 0))
            sb.Append("<tr>")
            sb.Append(HTML_StartCell("", 2, 3) & "Apply Configuration Changes to Similar Devices in the " & If(bUseLocation2, "Locations", "Location") & " Below</td>")
            sb.Append(HTML_StartCell("", 2, 0) & "&nbsp;</td></tr>" & vbNewLine & vbNewLine)

            sb.Append("<tr>")
            sb.Append(HTML_StartForm(""))

            Dim lTemp As Integer
            Dim rTemp As Integer
            Dim i2 As Integer
            Dim ir2 As Integer

            Dim LocArr() As pair = LocationList_ZWave(All_None_Nothing.Add_Blank_and_All)


            Dim LocArr2() As pair = Location2List_ZWave(All_None_Nothing.Add_Blank_and_All)

            ' The selected index is found by matching trimmed list values against the saved
            ' ZConfig_Location and ZConfig_Location2; when nothing matches the index stays 0.
            For i2 = 0 To LocArr.Length - 1
                If LocArr(i2).Value.Trim = ZConfig_Location Then
                    lTemp = i2
                    Exit For
                End If
            Next
            For ir2 = 0 To LocArr2.Length - 1
                If LocArr2(ir2).Value.Trim = ZConfig_Location2 Then
                    rTemp = ir2
                    Exit For
                End If
            Next

            ' With a second location in use, bLocationFirst only swaps the order of the two
            ' dropdowns; otherwise a single location dropdown is shown.
            If bUseLocation2 Then
                If bLocationFirst Then
                    sb.Append(HTML_StartCell("", 1, 2) & FormDropDown(gLocLabel, "Config_Location", LocArr, LocArr.Length, lTemp, True) & "</td>")
                    sb.Append(HTML_StartCell("", 1, 2) & FormDropDown(gLocLabel2, "Config_Location2", LocArr2, LocArr2.Length, rTemp, True) & "</td>")
                    sb.Append(HTML_StartCell("", 2, 0) & "&nbsp;</td>" & vbNewLine)
                Else
                    sb.Append(HTML_StartCell("", 1, 2) & FormDropDown(gLocLabel2, "Config_Location2", LocArr2, LocArr2.Length, rTemp, True) & "</td>")
                    sb.Append(HTML_StartCell("", 1, 2) & FormDropDown(gLocLabel, "Config_Location", LocArr, LocArr.Length, lTemp, True) & "</td>")
                    sb.Append(HTML_StartCell("", 2, 0) & "&nbsp;</td>" & vbNewLine)
                End If

            Else
                sb.Append(HTML_StartCell("", 4, 2) & FormDropDown(gLocLabel, "Config_Location", LocArr, LocArr.Length, lTemp, True) & "</td>")
            End If

            ' ref_page is lnk without its first character; each section form on the page carries
            ' the same value.
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))


            sb.Append("</form>" & vbNewLine & vbNewLine)
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr>" & vbNewLine)
            sb.Append(HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & vbNewLine)
            sb.Append("</td>" & vbNewLine)
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("</table>" & vbNewLine & vbNewLine)
        End If

        ' Main table: each section below adds a full-width separator row and then its own form
        ' rows.
        sb.Append(HTML_StartTable(, 2, 0))
        ' This is separate from the manufacturer chain below, so a scene-controller button can
        ' also get a manufacturer-specific section.
        If clsZwave.IsSceneControllerButton(DV) Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            handled = True
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_SceneController(DV, sb, lev, bFailedToSend)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        End If

        ' Only the first matching branch of this ElseIf chain renders, so a device gets at most
        ' one manufacturer-specific section. Branches that pass handled ByRef leave it to their
        ' renderer to decide whether the page counts as handled.
        If DV.zwave_MFG_ID = 26 And (DV.zwave_MFG_Prod_Type = 17481 Or DV.zwave_MFG_Prod_Type = 21324 Or DV.zwave_MFG_Prod_Type = 21332 _
            Or DV.zwave_MFG_Prod_Type = 21060 Or DV.zwave_MFG_Prod_Type = 21330 Or DV.zwave_MFG_Prod_Type = 17473 Or DV.zwave_MFG_Prod_Type = 17491 _
            Or DV.zwave_MFG_Prod_Type = 21331) Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_Cooper(DV, sb, lev, bFailedToSend, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
            handled = True

        ElseIf DV.zwave_MFG_ID = 30 And (DV.zwave_MFG_Prod_ID = 1 Or DV.zwave_MFG_Prod_ID = 2) And DV.zwave_MFG_Prod_Type = 2 Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_HSM100(DV, sb, lev, bFailedToSend, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
            handled = True
        ElseIf DV.zwave_MFG_ID = 113 And DV.zwave_MFG_Prod_ID = 861 Then
            If DV.zwave_MFG_Prod_Type = 2 Or DV.zwave_MFG_Prod_Type = 4 Or DV.zwave_MFG_Prod_Type = 5 Then
                sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
                sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
                sb.Append("</td></tr>" & vbNewLine & vbNewLine)
                sb.Append(HTML_StartForm(""))
                If DV.zwave_MFG_Prod_Type = 2 Then
                    ModDevice_ZWave_LS861_Temp(DV, sb, lev, bFailedToSend, Rube)
                ElseIf DV.zwave_MFG_Prod_Type = 4 Then
                    ModDevice_ZWave_LS861_Humidity(DV, sb, lev, bFailedToSend, Rube)
                ElseIf DV.zwave_MFG_Prod_Type = 5 Then
                    ModDevice_ZWave_LS861_VariControl(DV, sb, lev, bFailedToSend, Rube)
                End If
                sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
                sb.Append("</form>" & vbNewLine)
                handled = True
            End If

        ElseIf DV.zwave_MFG_ID = 134 Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_AeonLabs(DV, sb, lev, bFailedToSend, handled, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        ElseIf DV.zwave_MFG_ID = 96 Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_Hawking(DV, sb, lev, bFailedToSend, handled, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        ElseIf DV.zwave_MFG_ID = 278 Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            ' Unlike the other branches, this renderer gets lnk and is not wrapped in a form here.
            ModDevice_ZWave_Chromatic(DV, sb, lev, bFailedToSend, handled, lnk, Rube)
        ElseIf DV.zwave_MFG_ID = 132 Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_FortrezZ(DV, sb, lev, bFailedToSend, handled, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        ElseIf DV.zwave_MFG_ID = 265 And (DV.zwave_MFG_Prod_Type > 0 And DV.zwave_MFG_Prod_Type < 5) Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_Yale(DV, sb, lev, bFailedToSend, handled, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)

        ElseIf DV.zwave_MFG_Prod_ID = 12336 And DV.zwave_MFG_Prod_Type = 18770 Or DV.zwave_MFG_Prod_Type = 17495 Or DV.zwave_MFG_Prod_Type = 21079 Or DV.zwave_MFG_Prod_Type = 21591 Or DV.zwave_MFG_Prod_Type = 17488 Or DV.zwave_MFG_Prod_Type = 21074 Or (DV.zwave_MFG_Prod_Type = 21072 And DV.zwave_MFG_Prod_ID = 12336) Or DV.zwave_MFG_ID = &H113& Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_ACT_Evolve(DV, sb, lev, bFailedToSend, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
            handled = True


        End If


        ' The command-class sections below are separate Ifs, so a device can show several of them
        ' after its manufacturer section.
        If DV.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ClimateControlSchedule) Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            handled = True

            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_Climate_Control(DV, sb, bFailedToSend, Rube)
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        End If

        If gZwave.NodeSupportsClass(DV, Zensys.ZWave.CommandClasses.Types.SwitchAll) Then
            handled = True

            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))

            ' With Rube set no query is made and 256 is passed as the dropdown selection.
            If Rube Then
                lev = 256
            Else
                lev = gZwave.Get_SwitchAll_Level_Real(DV.zwave_nodeid)
            End If
            ' The device reports "both" as 255, but the dropdown selection is an index. Values 0,
            ' 1 and 2 already equal their indices, so only 255 is remapped, to index 3.
            If lev = 255 Then lev = 3
            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(iTR), 4, 0))
            sb.Append("Set how this device responds to the ALL ON and ALL OFF commands.")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine & vbNewLine)
            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(iTR), 1))
            sb.Append(FormButton("set_all_on_off", "Set"))
            sb.Append("</td>")
            sb.Append(HTML_StartCell(trclass(iTR), 3))
            ' ReDim arr(3) gives four entries, matching the count of 4 passed to FormDropDown.
            ReDim arr(3)
            arr(0).Name = "Not Included"
            arr(0).Value = 0
            arr(1).Name = "All Off Only"
            arr(1).Value = 1
            arr(2).Name = "All On Only"
            arr(2).Value = 2
            arr(3).Name = "Both All On and All Off"
            arr(3).Value = 255

            sb.Append(FormDropDown("All On/All Off Mode:", "all_on_off", arr, 4, lev))
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine)
            ' Flips the low bit of iTR so the next section's rows use the alternate trclass style.
            iTR = iTR Xor 1
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)

        End If
        If gZwave.NodeSupportsClass(DV, Zensys.ZWave.CommandClasses.Types.WakeUp) Then
            handled = True

            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)
            sb.Append(HTML_StartForm(""))

            ' With Rube set no query is made and the interval is taken as 0.
            If Rube Then
                lev = 0
            Else
                lev = gZwave.Get_WakeUp_Interval_Real(DV.zwave_nodeid)
            End If
            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(iTR), 4, 0))
            sb.Append("The device periodically sends notifications for its sensors. <br>Please note that shorter intervals will reduce battery life.")
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine)
            sb.Append("<tr>")
            sb.Append(HTML_StartCell(trclass(iTR), 1))
            sb.Append(FormButton("set_wakeup_interval_1E", "Set"))
            sb.Append("</td>")
            sb.Append(HTML_StartCell(trclass(iTR), 3))
            ' The range-based pickers are used only when the device reported valid
            ' supported-interval data with nonzero minimum and maximum and a maximum above the
            ' minimum; otherwise the fixed 6-minute list further down is shown.
            Dim useV2WakeupIntervals As Boolean = False
            If Not String.IsNullOrEmpty(DV.ZWave_WakeUp_Supported_String) Then
                If DV.ZWave_WakeUp_Supported.ValidData Then
                    If Not (DV.ZWave_WakeUp_Supported.Minimum_Time = 0) Then
                        If Not (DV.ZWave_WakeUp_Supported.Maximum_Time = 0) Then
                            If DV.ZWave_WakeUp_Supported.Maximum_Time > DV.ZWave_WakeUp_Supported.Minimum_Time Then
                                useV2WakeupIntervals = True
                            End If
                        End If
                    End If
                End If

            End If


            ' The fixed list is in minutes, so lev is divided by 60. Integer assignment under
            ' Option Strict Off rounds, e.g. 3600 becomes 60 and 90 becomes 2.
            If Not useV2WakeupIntervals Then
                If lev > 0 Then
                    lev = lev / 60
                End If
            End If
            If useV2WakeupIntervals Then
                Dim bDefaultIntervalTooNoisy As Boolean = False
                Dim bHitMaxPossibleLoops As Boolean = False
                Dim inc2 As Integer
                Dim MaxIterations As Integer
                ' A range wider than 40000 seconds skips the list entirely and falls through to
                ' the DD:HH:MM:SS dropdowns.
                If DV.ZWave_WakeUp_Supported.Maximum_Time - DV.ZWave_WakeUp_Supported.Minimum_Time > 40000 Then
                    bDefaultIntervalTooNoisy = True
                    bHitMaxPossibleLoops = True
                Else
                    ' First estimate of the list length: step by the device's interval (60 if it
                    ' reports none), forced to 60 when the maximum is above 20000 seconds.
                    If DV.ZWave_WakeUp_Supported.Interval_Time < 1 Then
                        inc = 60
                    Else
                        inc = DV.ZWave_WakeUp_Supported.Interval_Time
                    End If

                    If DV.ZWave_WakeUp_Supported.Maximum_Time > 20000 Then inc = 60

                    Dim x As Integer

                    ' Example: minimum 300, maximum 3600 and interval 60 count (3600-300)/60+1 =
                    ' 56 entries, which is too few to need thinning and ends in the DD:HH:MM:SS
                    ' dropdowns.
                    For x = DV.ZWave_WakeUp_Supported.Minimum_Time To DV.ZWave_WakeUp_Supported.Maximum_Time Step inc
                        ans += 1

                    Next
                    Dim testMin As Integer = DV.ZWave_WakeUp_Supported.Minimum_Time
                    Dim testMax As Integer = DV.ZWave_WakeUp_Supported.Maximum_Time


                    inc2 = 0
                    MaxIterations = 0

                    ' Only a long estimate taken at a 60-second step is thinned. Shorter estimates
                    ' leave bHitMaxPossibleLoops False, which also sends them to the DD:HH:MM:SS
                    ' dropdowns.
                    If ans > 254 And inc = 60 Then
                        ' Each pass counts the first minute from the minimum at the device step (1
                        ' if none). It then counts the rest of the range, at the device step (60
                        ' if none) on pass one and at 300, 600, 900... seconds on later passes.
                        ' Example: minimum 60, maximum 30000, interval 1: pass one counts 60 +
                        ' 29881, and pass two at 300 counts 60 + 100 = 160, which ends the loop.
                        Do
                            ans = 0

                            MaxIterations += 1
                            If MaxIterations > 1 Then inc2 += 300
                            If DV.ZWave_WakeUp_Supported.Interval_Time < 1 Then
                                inc = 1
                            Else
                                inc = DV.ZWave_WakeUp_Supported.Interval_Time
                            End If

                            For x = DV.ZWave_WakeUp_Supported.Minimum_Time To DV.ZWave_WakeUp_Supported.Minimum_Time + 59 Step inc
                                ans += 1
                            Next

                            inc = DV.ZWave_WakeUp_Supported.Interval_Time
                            If MaxIterations < 2 Then
                                If inc < 1 Then inc = 60
                            Else
                                inc = inc2
                            End If

                            For x = DV.ZWave_WakeUp_Supported.Minimum_Time + 60 To DV.ZWave_WakeUp_Supported.Maximum_Time Step inc
                                ans += 1
                            Next
                            ' On pass five and later (step 1200 seconds or more), a count still at
                            ' 256 or above marks the range too noisy. This ends the loop and
                            ' selects the DD:HH:MM:SS dropdowns instead.
                            If ans > 255 And MaxIterations > 4 Then

                                bDefaultIntervalTooNoisy = True
                            End If
                        Loop While ans >= 256 AndAlso Not bDefaultIntervalTooNoisy

                        ' Set even when the loop gave up, so the check below needs both flags to
                        ' pick the list.
                        bHitMaxPossibleLoops = True
                    End If
                End If

                vs = ""

                If bHitMaxPossibleLoops And Not bDefaultIntervalTooNoisy Then
                    ' Sized from the final pass count, which the fill below reproduces with the
                    ' same steps; ReDim's one extra slot is trimmed afterwards.
                    ReDim arr(ans)
                    vt = 0
                    If DV.ZWave_WakeUp_Supported.Interval_Time < 1 Then
                        inc = 1
                    Else
                        inc = DV.ZWave_WakeUp_Supported.Interval_Time
                    End If

                    For i = DV.ZWave_WakeUp_Supported.Minimum_Time To DV.ZWave_WakeUp_Supported.Minimum_Time + 59 Step inc

                        wTime = New TimeSpan(0, 0, i)

                        ' Labels are H:MM:SS built from TimeSpan parts, e.g. 5400 seconds gives
                        ' 1:30:00; Hours excludes whole days.
                        vs = wTime.Hours.ToString & ":" & Format(wTime.Minutes, "00") & ":" & Format(wTime.Seconds, "00")

                        arr(vt).Name = vs
                        arr(vt).Value = i.ToString
                        ' vl ends on the last entry whose value is at or below the current
                        ' interval, e.g. with entries 720 and 1020 a current interval of 900
                        ' selects 720.
                        If i <= lev Then
                            vl = vt


                        End If

                        vt += 1


                    Next

                    ' Same step choice as the counting loop's final pass, so the fill produces
                    ' exactly ans entries.
                    inc = DV.ZWave_WakeUp_Supported.Interval_Time
                    If MaxIterations < 2 Then
                        If inc < 1 Then inc = 60
                    Else
                        inc = inc2
                    End If


                    For i = DV.ZWave_WakeUp_Supported.Minimum_Time + 60 To DV.ZWave_WakeUp_Supported.Maximum_Time Step inc

                        wTime = New TimeSpan(0, 0, i)

                        vs = wTime.Hours.ToString & ":" & Format(wTime.Minutes, "00") & ":" & Format(wTime.Seconds, "00")


                        arr(vt).Name = vs
                        arr(vt).Value = i.ToString
                        If i <= lev Then
                            vl = vt
                        End If

                        vt += 1


                    Next

                    ' vt now holds the last filled index, ans-1, so the array shrinks from ans+1
                    ' slots to exactly ans.
                    vt -= 1

                    If vt < ans Then
                        ReDim Preserve arr(vt)
                    End If

                    sb.Append(FormDropDown("Wake Up Interval(H:MM:SS):", "wakeup_interval_V2_1E", arr, arr.Length, vl))

                Else
                    ' Fallback picker: four dropdowns for days, hours, minutes and seconds, preset
                    ' from lev as raw seconds. Nothing is rendered unless the reported minimum is
                    ' positive.
                    vs = ""
                    wTime = New TimeSpan(0, 0, lev)

                    If DV.ZWave_WakeUp_Supported.Minimum_Time > 0 Then


                        ' The minimum is shown as H:MM:SS, while the maximum below also includes
                        ' days.
                        vs = New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Minimum_Time).Hours.ToString & ":" & Format(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Minimum_Time).Minutes, "00") & ":" & Format(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Minimum_Time).Seconds, "00")

                        sb.Append("Select a wakeup interval in Days, Hours, Minutes, and Seconds (DD:HH:MM:SS) that is greater than or equal to " & vs)
                        sb.Append(" and is less than or equal to ")
                        vs = New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Days.ToString & ":" & Format(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Hours, "00") & ":" & Format(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Minutes, "00") & ":" & Format(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Seconds, "00")
                        sb.Append(vs & "." & vbNewLine)
                        sb.Append("<br>" & vbNewLine & vbNewLine)

                        ' Day choices run from 0 to the whole days in the maximum, e.g. a maximum
                        ' of 200000 seconds gives days 0 to 2.
                        ReDim arr(New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Days)
                        vt = 0
                        For i = 0 To New TimeSpan(0, 0, DV.ZWave_WakeUp_Supported.Maximum_Time).Days
                            ' Each component list starts at 0, so the selected index equals the
                            ' matching component value.
                            If wTime.Days = i Then vt = i
                            arr(i).Name = i.ToString
                            arr(i).Value = i.ToString
                        Next
                        sb.Append(FormDropDown("", "wakeup_interval_V2_DD", arr, arr.Length, vt) & vbNewLine)

                        sb.Append(":")

                        ReDim arr(23)

                        vt = 0
                        For i = 0 To 23
                            If wTime.Hours = i Then vt = i
                            arr(i).Name = i.ToString
                            arr(i).Value = i.ToString
                        Next
                        sb.Append(FormDropDown("", "wakeup_interval_V2_HH", arr, arr.Length, vt) & vbNewLine)

                        sb.Append(":")


                        ReDim arr(59)

                        vt = 0
                        For i = 0 To 59
                            If wTime.Minutes = i Then vt = i
                            arr(i).Name = i.ToString
                            arr(i).Value = i.ToString
                        Next
                        sb.Append(FormDropDown("", "wakeup_interval_V2_MM", arr, arr.Length, vt) & vbNewLine)

                        sb.Append(":")

                        ReDim arr(59)

                        vt = 0
                        For i = 0 To 59
                            If wTime.Seconds = i Then vt = i
                            arr(i).Name = i.ToString
                            arr(i).Value = i.ToString
                        Next
                        sb.Append(FormDropDown("", "wakeup_interval_V2_SS", arr, arr.Length, vt) & vbNewLine)
                        sb.Append(AddHidden("wakeup_interval_V2_TIMESPAN", "Hello World") & vbNewLine)
                    End If


                End If

            Else
                ' Fixed list: 255 entries from 6 to 1530 minutes in 6-minute steps, of which only
                ' the first 254 go to FormDropDown. When lev matches an entry it becomes that
                ' entry's index, e.g. 60 minutes becomes index 9.
                ReDim arr(255)

                inc = 6

                For i = 0 To 254
                    arr(i).Name = inc.ToString
                    arr(i).Value = inc.ToString
                    If inc = lev Then lev = i
                    inc += 6
                Next

                sb.Append(FormDropDown("Wake Up Interval(minutes):", "wakeup_interval_1E", arr, 254, lev))
            End If
            sb.Append("</td>")
            sb.Append("</tr>" & vbNewLine)
            ' A lev of -1 reports no response. After a failed send, the queued-command notice is
            ' shown instead and takes precedence.
            If lev = -1 Or bFailedToSend Then
                sb.Append("<tr>")
                sb.Append(HTML_StartCell(trclass(iTR), 4, 0))
                If bFailedToSend Then
                    sb.Append("<font color=""#FF0000"">" & "The command failed to be sent, the sensor might not be awake." & " The command has been queued and will be sent when the sensor wakes up." & " This could take up to several hours to complete.")
                    sb.Append("</font>")
                Else
                    sb.Append("<font color=""#FF0000"">" & "No response from the sensor, wake up the device and try again." & "</font>")
                End If
                sb.Append("</td>")
                sb.Append("</tr>" & vbNewLine)
            End If
            iTR = iTR Xor 1
            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
        End If
        ' Generic options render for any device supporting this class, after any manufacturer
        ' section.
        If gZwave.NodeSupportsClass(DV, Zensys.ZWave.CommandClasses.Types.ManufacturerSpecific) Then
            sb.Append("<tr>" & HTML_StartCell("", 4, 0) & vbNewLine)
            sb.Append("<hr noshade><br>" & vbNewLine & vbNewLine)
            sb.Append("</td></tr>" & vbNewLine & vbNewLine)

            ' This extra block goes in before the form opens, and only for manufacturer 96 with
            ' product type 6.
            If DV.zwave_MFG_ID = 96 And DV.zwave_MFG_Prod_Type = 6 Then
                ModDevice_ZWave_HomeManageables_ST814_2(sb)
            End If

            sb.Append(HTML_StartForm(""))
            ModDevice_ZWave_GENERIC(DV, sb, lev, bFailedToSend, Rube)

            sb.Append(AddHidden("ref_page", Mid(lnk, 2)))
            sb.Append("</form>" & vbNewLine)
            handled = True
        End If

        ' The ZWCONFIG marker is added once, after all section forms, and only when a section ran
        ' or a renderer reported handling.
        If handled = True Then
            sb.Append(AddHidden("ZWCONFIG", "TRUE"))
        End If

        sb.Append("<tr>")
        sb.Append(HTML_StartCell("", 4, 0))
        sb.Append("<br>" & vbNewLine & "<br>" & vbNewLine & "<br>" & vbNewLine)
        sb.Append("</td>")
        sb.Append("</tr>" & vbNewLine & vbNewLine)
        sb.Append("</table>" & vbNewLine)

        ' A last ref_page follows the table, outside every form.
        sb.Append(AddHidden("ref_page", Mid(lnk, 2)))


        If Not DV Is Nothing Then
            sb.Append("<br>" & vbNewLine & vbNewLine)
            ' The way back to the device's edit page is built from DV.ref, not from the parsed
            ' devRef.
            sb.Append(FormLinkButton("/deva" & DV.ref.ToString & "&edit=1", "Back to Device Properties", True))
            sb.Append("<br>" & vbNewLine & vbNewLine)
        End If


        sb.Append(PageFooter())

        Return sb.ToString()


    End Function

End Module
