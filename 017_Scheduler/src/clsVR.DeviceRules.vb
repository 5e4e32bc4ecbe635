' Builds speech-recognition grammar text for every enumerated device whose Misc flags include bit
' 512, and returns it as one string. A single pass over the device enumerator fills two list rules
' (all such devices, and those that can dim), with one phrase per device that maps back to its
' device reference. The same pass fills sorted lists of location phrases. Afterwards, top-level
' command rules are appended only when the on/off list got an entry, and they refer to the list
' rules by name. The shared list counter VR_Utilities.mLastListNum advances by two on each call,
' and gGotVRDevices and gGotVRDimDevices are left set for other code.
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO
Imports Scheduler.Classes
Imports Scheduler.Methods
Imports Scheduler.VR_Utilities
Imports Scheduler.clsScreenScraper.methodReturnPage

Partial Public Class clsVR

#Region "VR - DEVICES"
    '=============================================================================================================
    ' BuildDeviceRules() - DEVICE RULES
    '=============================================================================================================
    '   Builds voice recognition data for devices
    '
    Function BuildDeviceRules() As String
        Dim dv As DeviceClass = Nothing
        Dim DeviceRootName As String = ""
        Dim DeviceDimRootName As String = ""
        Dim DeviceList As New System.Text.StringBuilder
        Dim DeviceDimList As New System.Text.StringBuilder
        Dim DeviceName As String = ""
        Dim DeviceLoc As String = ""
        Dim DeviceLoc2 As String = ""
        Dim dvEnumerator As clsDeviceEnumeration
        Dim MsgTemp1 As String = ""
        Dim MsgTemp2 As String = ""
        Dim sTempName As String = ""
        ' locationSL1 gathers each distinct first location and locationSL2A each distinct second
        ' location, keyed in lower case with the trimmed text as value. They later feed
        ' Location1Rule and Location2Rule.
        Dim locationSL1 As New SortedList
        Dim locationSL2A As New SortedList
        ' Location12SL holds combined "loc1 loc2" phrases and Location21SL holds "loc2 loc1"
        ' phrases, both without optional-word markers. They feed Location12Rule and
        ' Location21Rule.
        Dim Location12SL As New SortedList
        Dim Location21SL As New SortedList
        Dim GrammarString As New StringBuilder
        Dim taskStr As String = ""
        Dim taskStr1 As String = ""
        Dim taskStr2 As String = ""
        ' locationSLCombo serves only as a duplicate detector. SortedList.Add throws on an
        ' existing key, and that exception is what marks a spoken phrase as already taken. When
        ' two devices share a phrase, only the first device enumerated is listed.
        Dim locationSLCombo As New SortedList
        Dim RuleLocationVal As String = ""
        ' bDupRule is cleared for each device. Once set, it also keeps that device out of the dim
        ' list.
        Dim bDupRule As Boolean = False

        '=================================================================================================		
        ' ALL DEVICES WITH VR DATA
        '=================================================================================================		
        mGrammarRules.Length = 0
        ' Both grammar members are reset here. The result itself is assembled in the local
        ' GrammarString.
        mGrammarRuleNames = ""
        ' Rule names come from the shared counter. For example, if mLastListNum is 7 on entry, the
        ' on/off list is "lisths7", the dim list is "lisths8", and the counter is left at 9. Each
        ' build therefore gets list names distinct from earlier builds.
        DeviceRootName = "lisths" & VR_Utilities.mLastListNum.ToString
        DeviceList.Length = 0
        ' Each list rule opens a RULE with an L list of alternatives here. Both rules are closed
        ' after the loop whether or not any device was added.
        DeviceList.Append("<RULE NAME=""" & DeviceRootName & """>" & vbCrLf)
        DeviceList.Append("<L>" & vbCrLf)
        VR_Utilities.mLastListNum += 1

        DeviceDimRootName = "lisths" & VR_Utilities.mLastListNum.ToString
        DeviceDimList.Length = 0
        DeviceDimList.Append("<RULE NAME=""" & DeviceDimRootName & """>" & vbCrLf)
        DeviceDimList.Append("<L>" & vbCrLf)
        VR_Utilities.mLastListNum += 1

        ' These flags decide which command rules are emitted below. A dim rule must never be
        ' emitted without its list, or its rule reference would point at nothing.
        gGotVRDevices = False
        gGotVRDimDevices = False

        ' The count only gates the scan; the devices themselves come from the enumerator. When the
        ' count is zero both flags stay False and the function returns an empty string.
        If DeviceListSL.Count <> 0 Then
            Try

                ' The enumerator is read with GetNext until Finished. Nothing entries are skipped
                ' rather than ending the loop.
                dvEnumerator = DV_Request(DeviceList_Request.Get_Enumerator, "")
                Do While Not dvEnumerator.Finished
                    dv = dvEnumerator.GetNext
                    If dv Is Nothing Then Continue Do
                    ' Nothing name or location values are replaced with empty strings, so the
                    ' comparisons and CleanText calls below never receive Nothing.
                    If dv.HSName Is Nothing Then dv.HSName = ""
                    If dv.HSLocation Is Nothing Then dv.HSLocation = ""
                    If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
                    ' Only devices with bit 512 set in Misc get any grammar entry; all others are
                    ' passed over entirely.
                    If (dv.Misc And 512UI) <> 0UI Then
                        DeviceName = VR_Utilities.CleanText(dv.HSName)
                        If dv.HSLocation <> "" Then
                            DeviceLoc = VR_Utilities.CleanText(dv.HSLocation).Trim
                            ' A "?" is put before every word of the location, the same marker the
                            ' command rules place before "the", so each location word may be left
                            ' out when spoken. Example: "Living Room" becomes "?Living ?Room".
                            DeviceLoc = Replace(DeviceLoc, " ", " ?")
                            DeviceLoc = "?" & DeviceLoc
                        Else
                            DeviceLoc = ""
                        End If
                        If DeviceLoc.Trim <> "" Then
                            Try
                                ' The markers are stripped to recover the plain location, e.g.
                                ' "?Living ?Room" becomes "Living Room" with key "living room".
                                ' Locations that differ only in case are therefore stored once.
                                sTempName = Replace(DeviceLoc, "?", "")
                                If locationSL1.ContainsKey(sTempName.Trim.ToLower) = False Then
                                    locationSL1.Add(sTempName.Trim.ToLower, sTempName.Trim)
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        If dv.HSLocation2 <> "" Then
                            DeviceLoc2 = VR_Utilities.CleanText(dv.HSLocation2).Trim
                            DeviceLoc2 = Replace(DeviceLoc2, " ", " ?")
                            DeviceLoc2 = "?" & DeviceLoc2
                        Else
                            DeviceLoc2 = ""
                        End If
                        If DeviceLoc2.Trim <> "" Then
                            Try
                                sTempName = Replace(DeviceLoc2, "?", "")
                                If locationSL2A.ContainsKey(sTempName.Trim.ToLower) = False Then
                                    locationSL2A.Add(sTempName.Trim.ToLower, sTempName.Trim)
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        'devlist location rule
                        bDupRule = False 'set to TRUE if we can not add a location based rule
                        ' There are three phrase modes. Without bUseLocation2, the phrase is
                        ' location plus name. With drill-down, it uses one order of both
                        ' locations, chosen by bLocationFirst. Without drill-down, both orders are
                        ' listed.
                        If bUseLocation2 Then
                            If bUseLocDrillDown Then
                                'drill down
                                If bLocationFirst = True Then
                                    ' The IIf calls add a separating space only after a non-empty
                                    ' part. Example: "?Living ?Room", "?Upstairs" and "Lamp" give
                                    ' "?Living ?Room ?Upstairs Lamp". With an empty second
                                    ' location, the result is "?Living ?Room Lamp".
                                    RuleLocationVal = DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceName

                                    'use only the spoken val for the syth rule!
                                    Try
                                        ' The duplicate key keeps the "?" markers and is
                                        ' lower-cased. Phrases therefore collide only when their
                                        ' full spoken text matches apart from case.
                                        locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                    Catch ex As Exception
                                        'an error usually means there is a dup rule.
                                        bDupRule = True
                                    End Try

                                    If Not bDupRule Then
                                        ' VALSTR carries "DVREF:" plus the device reference, so a
                                        ' recognized phrase can be traced back to its device.
                                        DeviceList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & RuleLocationVal & "</P>" & vbCrLf)
                                        gGotVRDevices = True

                                        'store the location only val
                                        sTempName = (DeviceLoc & " " & DeviceLoc2).Trim
                                        sTempName = Replace(sTempName, "?", "")
                                        Try
                                            If sTempName.Trim <> "" Then Location12SL.Add(sTempName.Trim.ToLower, sTempName.Trim)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                Else
                                    ' This is the reverse drill-down order. For example,
                                    ' "?Upstairs ?Living ?Room Lamp" is built from the same parts
                                    ' as above.
                                    RuleLocationVal = DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName

                                    'use only the spoken val for the syth rule!
                                    Try
                                        locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                    Catch ex As Exception
                                        'an error usually means there is a dup rule.
                                        bDupRule = True
                                    End Try

                                    If Not bDupRule Then
                                        DeviceList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & RuleLocationVal & "</P>" & vbCrLf)
                                        gGotVRDevices = True

                                        'store the location only val
                                        sTempName = (DeviceLoc2 & " " & DeviceLoc).Trim
                                        sTempName = Replace(sTempName, "?", "")
                                        Try
                                            If sTempName.Trim <> "" Then
                                                ' Unlike Location12SL above, this list checks for
                                                ' the key before adding, so no exception is expected
                                                ' on repeats.
                                                If Location21SL.ContainsKey(sTempName.Trim.ToLower) = False Then
                                                    Location21SL.Add(sTempName.Trim.ToLower, sTempName.Trim)
                                                End If
                                            End If

                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Else
                                'all combos
                                RuleLocationVal = DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName

                                ' Both candidate entries are built in full so they can be compared
                                ' as whole strings before anything is appended.
                                MsgTemp1 = "<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName & "</P>" & vbCrLf
                                MsgTemp2 = "<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceName & "</P>" & vbCrLf

                                'can not have dups
                                If MsgTemp1 = MsgTemp2 Then
                                    Try
                                        locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                        DeviceList.Append(MsgTemp1)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        'an error usually means there is a dup rule.
                                        bDupRule = True
                                    End Try
                                Else
                                    Try
                                        ' Each order is tried on its own. If either order
                                        ' collides, bDupRule ends up True even when the other
                                        ' order was added, and the device then gets no dim entry.
                                        locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                        DeviceList.Append(MsgTemp1)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        'an error usually means there is a dup rule.
                                        bDupRule = True
                                    End Try

                                    RuleLocationVal = DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceName
                                    Try
                                        locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                        DeviceList.Append(MsgTemp2)
                                        gGotVRDevices = True
                                    Catch ex As Exception
                                        'an error usually means there is a dup rule.
                                        bDupRule = True
                                    End Try
                                End If
                                ' Location-only phrases are built for both orders, with markers
                                ' removed. When one location is empty both reduce to the same
                                ' text, and it is stored only in Location12SL.
                                MsgTemp1 = (DeviceLoc & " " & DeviceLoc2).Trim
                                MsgTemp2 = (DeviceLoc2 & " " & DeviceLoc).Trim

                                MsgTemp1 = Replace(MsgTemp1, "?", "")
                                MsgTemp2 = Replace(MsgTemp2, "?", "")

                                'special case
                                If MsgTemp1.Trim.ToLower = MsgTemp2.Trim.ToLower Then
                                    Try
                                        If MsgTemp1.Trim <> "" Then Location12SL.Add(MsgTemp1.Trim.ToLower, MsgTemp1.Trim)
                                    Catch ex As Exception

                                    End Try
                                Else
                                    Try
                                        If MsgTemp1.Trim <> "" Then Location12SL.Add(MsgTemp1.Trim.ToLower, MsgTemp1.Trim)
                                    Catch ex As Exception

                                    End Try
                                    Try
                                        If MsgTemp2.Trim <> "" Then Location21SL.Add(MsgTemp2.Trim.ToLower, MsgTemp2.Trim)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Else
                            ' This is single-location mode; the second location is ignored for the
                            ' phrase. For example, "?Kitchen" and "Light" give "?Kitchen Light".
                            RuleLocationVal = DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName

                            Try
                                locationSLCombo.Add(RuleLocationVal.Trim.ToLower, RuleLocationVal)
                                DeviceList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & RuleLocationVal & "</P>" & vbCrLf)
                                gGotVRDevices = True
                            Catch ex As Exception
                                'an error usually means there is a dup rule.
                                bDupRule = True
                            End Try
                        End If

                        ' Dim entries repeat the on/off phrase text for the active mode. They are
                        ' added only when no collision was met for this device, so the dim list is
                        ' not checked for duplicates itself.
                        If dv.HSCan_Dim And Not bDupRule Then
                            If bUseLocation2 Then
                                If bUseLocDrillDown Then
                                    'drill down
                                    If bLocationFirst = True Then
                                        DeviceDimList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceName & "</P>" & vbCrLf)
                                        gGotVRDimDevices = True
                                    Else
                                        DeviceDimList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName & "</P>" & vbCrLf)
                                        gGotVRDimDevices = True
                                    End If
                                Else
                                    'all combos
                                    MsgTemp1 = "<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName & "</P>" & vbCrLf
                                    MsgTemp2 = "<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceLoc2 & IIf(DeviceLoc2 = "", "", " ") & DeviceName & "</P>" & vbCrLf

                                    'can not have dups
                                    If MsgTemp1 = MsgTemp2 Then
                                        DeviceDimList.Append(MsgTemp1)
                                        gGotVRDimDevices = True
                                    Else
                                        DeviceDimList.Append(MsgTemp1)
                                        DeviceDimList.Append(MsgTemp2)
                                        gGotVRDimDevices = True
                                    End If
                                End If
                            Else
                                DeviceDimList.Append("<P PROPNAME=""TYPE_STRING"" " & "VALSTR=""DVREF:" & dv.HSRef.ToString & """>" & DeviceLoc & IIf(DeviceLoc = "", "", " ") & DeviceName & "</P>" & vbCrLf)
                                gGotVRDimDevices = True
                            End If
                        End If
                    End If
                Loop
            Catch ex As Exception
                ' Any exception ends the whole scan. Entries appended so far are kept, and the
                ' list rules are still closed and used below.
                Console.WriteLine("Error in BuildDeviceVoiceCommands error (1), " & ex.Message & ", " & ex.Source)
            End Try
        End If

        ' Both list rules are always closed so that their XML stays well formed, even when they
        ' hold no entries.
        DeviceList.Append("</L>" & vbCrLf)
        DeviceList.Append("</RULE>" & vbCrLf)

        DeviceDimList.Append("</L>" & vbCrLf)
        DeviceDimList.Append("</RULE>" & vbCrLf)

        'now append the rule stub
        If gGotVRDevices Then

            ' The list rule is written just before rule 90000, which refers to it. Rule 90000
            ' accepts three phrasings, such as "turn on the kitchen lamp", "turn the kitchen lamp
            ' off" and "kitchen lamp on".
            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - ON AND OFF RULE -->" & vbCrLf)
            GrammarString.Append(DeviceList.ToString)
            GrammarString.Append("<RULE ID=""" & 90000.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<L>" & vbCrLf)
            GrammarString.Append("<P>" & "<L><P>turn on</P> <P>turn off</P> <P>shut off</P></L> ?the " & VR_Utilities.RuleRef(DeviceRootName) & "</P>" & vbCrLf)
            GrammarString.Append("<P>" & "<L><P>turn</P> <P>shut</P></L> ?the " & VR_Utilities.RuleRef(DeviceRootName) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)
            GrammarString.Append("<P>" & VR_Utilities.RuleRef(DeviceRootName) & " <L><P>on</P> <P>off</P></L> </P>" & vbCrLf)
            GrammarString.Append("</L>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

        End If

        If gGotVRDimDevices Then
            ' A dim entry is only added when the same device got an on/off entry, so
            ' gGotVRDimDevices implies gGotVRDevices. The dim list rule is written just before
            ' the rule that refers to DeviceDimRootName.
            GrammarString.Append(DeviceDimList.ToString)
            ' Rule 90001 is the dim command. It takes an optional verb from DimBrightList, an
            ' optional "the", and a dimmable device. These are followed by optional by/to and
            ' plus/minus words, up to two Num190List items, "percent", an optional more/less word,
            ' and the BASE_TimeForRule(True) tail.
            GrammarString.Append("<RULE ID=""" & 90001.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            ' In this rule the DimBrightList verb is optional. In the later dim rules the same
            ' string is rebuilt with the verb required.
            taskStr2 = "<OPT>" & VR_Utilities.RuleRef("DimBrightList") & " </OPT> " & vbCrLf
            taskStr2 &= "<OPT>the </OPT> " & vbCrLf
            taskStr2 &= VR_Utilities.RuleRef(DeviceDimRootName) & " " & vbCrLf
            taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("ByToList") & " </OPT> " & vbCrLf
            taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
            taskStr2 &= "<OPT MAX=""2""> " & VR_Utilities.RuleRef("Num190List") & "</OPT> " & vbCrLf
            taskStr2 &= "percent " & vbCrLf
            taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("MoreLessList") & " </OPT>" & vbCrLf
            GrammarString.Append(taskStr2)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)
        End If

        If gGotVRDevices Then

            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - STATUS RULES -->" & vbCrLf)
            ' Rules 90061 to 90063 form the status queries. Examples are "get the status of the
            ' lamp", "whats status of lamp" and "check the lamp status".
            GrammarString.Append("<RULE ID=""" & 90061.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>")
            GrammarString.Append("get <OPT>the</OPT> status of <OPT>the</OPT>")
            GrammarString.Append(VR_Utilities.RuleRef(DeviceRootName))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)
            GrammarString.Append("<RULE ID=""" & 90062.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>")
            GrammarString.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> status of <OPT>the</OPT>")
            GrammarString.Append(VR_Utilities.RuleRef(DeviceRootName))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)
            GrammarString.Append("<RULE ID=""" & 90063.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>")
            GrammarString.Append("<L><P>check</P><P>what is</P><P>whats</P></L> <OPT>the</OPT> ")
            GrammarString.Append(VR_Utilities.RuleRef(DeviceRootName))
            GrammarString.Append(" <L><P>at</P><P>status</P></L>")
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            GrammarString.Append(vbCrLf & "<!-- ALL LOCATION RULES -->" & vbCrLf)
            ' The four location collections are passed to BuildLocationsRule under rule IDs 90051
            ' to 90057, stepping by two. Because the SortedList keys are lower-cased, the entries
            ' reach it in alphabetical key order.
            GrammarString.Append(BuildLocationsRule(locationSL1, "Location1Rule", 90051))
            GrammarString.Append(BuildLocationsRule(locationSL2A, "Location2Rule", 90053))
            GrammarString.Append(BuildLocationsRule(Location12SL, "Location12Rule", 90055))
            GrammarString.Append(BuildLocationsRule(Location21SL, "Location21Rule", 90057))

            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - IN TIME RULES -->" & vbCrLf)
            ' The in-time rules put BASE_TimeInRule before the task. taskStr holds verb, on/off
            ' word and device, e.g. "turn on the lamp". It is kept for reuse by the base,
            ' day-of-week and date rules below, so it must be built here first.
            GrammarString.Append("<RULE ID=""" & 90011.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & BASE_TimeInRule() & vbCrLf)
            taskStr = VR_Utilities.RuleRef("TurnShutList") & vbCrLf
            taskStr &= VR_Utilities.RuleRef("OnOffList") & vbCrLf
            taskStr &= " <OPT>the </OPT>" & vbCrLf
            taskStr &= " " & VR_Utilities.RuleRef(DeviceRootName) & vbCrLf
            GrammarString.Append(taskStr)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            ' taskStr1 uses the other word order: verb, device, then on/off, e.g. "turn the lamp
            ' off". It is likewise reused by the later rules.
            GrammarString.Append("<RULE ID=""" & 90012.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & BASE_TimeInRule() & vbCrLf)
            taskStr1 = VR_Utilities.RuleRef("TurnShutList") & vbCrLf
            taskStr1 &= "<OPT>the </OPT> " & vbCrLf
            taskStr1 &= VR_Utilities.RuleRef(DeviceRootName) & " " & vbCrLf
            taskStr1 &= VR_Utilities.RuleRef("OnOffList") & " " & vbCrLf
            GrammarString.Append(taskStr1)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)
            ' The base rules reuse both task strings without a time prefix, and pass False to
            ' BASE_TimeForRule instead of True.
            GrammarString.Append("<RULE ID=""" & 90021.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(taskStr)
            GrammarString.Append(BASE_TimeForRule(False))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            GrammarString.Append("<RULE ID=""" & 90022.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(taskStr1)
            GrammarString.Append(BASE_TimeForRule(False))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            ' Dim rules are emitted only when the dim list rule was written above. Otherwise their
            ' reference to DeviceDimRootName would have no matching rule.
            If gGotVRDimDevices Then

                GrammarString.Append(vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - IN TIME DIM RULE -->" & vbCrLf)
                GrammarString.Append("<RULE ID=""" & 90013.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                GrammarString.Append("<P>" & BASE_TimeInRule() & vbCrLf)
                ' taskStr2 is rebuilt here with the DimBrightList verb required. This version is
                ' reused by rules 90023, 90033 and 90043.
                taskStr2 = VR_Utilities.RuleRef("DimBrightList") & vbCrLf
                taskStr2 &= "<OPT>the </OPT> " & vbCrLf
                taskStr2 &= VR_Utilities.RuleRef(DeviceDimRootName) & " " & vbCrLf
                taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("ByToList") & " </OPT> " & vbCrLf
                taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("PlusMinusList") & " </OPT> " & vbCrLf
                taskStr2 &= "<OPT MAX=""2""> " & VR_Utilities.RuleRef("Num190List") & "</OPT> " & vbCrLf
                taskStr2 &= "percent " & vbCrLf
                taskStr2 &= "<OPT>" & VR_Utilities.RuleRef("MoreLessList") & " </OPT>" & vbCrLf
                GrammarString.Append(taskStr2)
                GrammarString.Append(BASE_TimeForRule(True))
                GrammarString.Append("</P>" & vbCrLf)
                GrammarString.Append("</RULE>" & vbCrLf)

                GrammarString.Append(vbCrLf & "<!-- ALL DIMMABLE DEVICES MARKED FOR VR - BASE RULES -->" & vbCrLf)
                GrammarString.Append("<RULE ID=""" & 90023.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                GrammarString.Append("<P>" & vbCrLf)
                GrammarString.Append(taskStr2)
                GrammarString.Append(BASE_TimeForRule(False))
                GrammarString.Append("</P>" & vbCrLf)
                GrammarString.Append("</RULE>" & vbCrLf)

            End If

            ' The day-of-week rules put BASE_DOWRule and BASE_TimeRule before the same task
            ' strings. Each rule ends with BASE_TimeForRule(True).
            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DAY OF THE WEEK RULES -->" & vbCrLf)
            GrammarString.Append("<RULE ID=""" & 90031.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(BASE_DOWRule())
            GrammarString.Append(BASE_TimeRule())
            GrammarString.Append(taskStr)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            GrammarString.Append("<RULE ID=""" & 90032.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(BASE_DOWRule())
            GrammarString.Append(BASE_TimeRule())
            GrammarString.Append(taskStr1)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            ' Rule 90033 relies on taskStr2 as rebuilt in the dim block above. It is guarded by
            ' the same flag, so it always gets the required-verb version.
            If gGotVRDimDevices Then
                GrammarString.Append("<RULE ID=""" & 90033.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                GrammarString.Append("<P>" & vbCrLf)
                GrammarString.Append(BASE_DOWRule())
                GrammarString.Append(BASE_TimeRule())
                GrammarString.Append(taskStr2)
                GrammarString.Append(BASE_TimeForRule(True))
                GrammarString.Append("</P>" & vbCrLf)
                GrammarString.Append("</RULE>" & vbCrLf)
            End If

            ' The future-date rules follow the day-of-week pattern, with BASE_CalendarRule in
            ' place of BASE_DOWRule.
            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - FUTURE DATE RULES -->" & vbCrLf)
            GrammarString.Append("<RULE ID=""" & 90041.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(BASE_CalendarRule())
            GrammarString.Append(BASE_TimeRule())
            GrammarString.Append(taskStr)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            GrammarString.Append("<RULE ID=""" & 90042.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append(BASE_CalendarRule())
            GrammarString.Append(BASE_TimeRule())
            GrammarString.Append(taskStr1)
            GrammarString.Append(BASE_TimeForRule(True))
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

            If gGotVRDimDevices Then
                GrammarString.Append("<RULE ID=""" & 90043.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
                GrammarString.Append("<P>" & vbCrLf)
                GrammarString.Append(BASE_CalendarRule())
                GrammarString.Append(BASE_TimeRule())
                GrammarString.Append(taskStr2)
                GrammarString.Append(BASE_TimeForRule(True))
                GrammarString.Append("</P>" & vbCrLf)
                GrammarString.Append("</RULE>" & vbCrLf)
            End If

            GrammarString.Append(vbCrLf & "<!-- ALL DEVICES MARKED FOR VR - CANCEL FUTURE ACTION RULE -->" & vbCrLf)
            ' Every word before the device is optional in rule 93001. Both "cancel the delayed
            ' action for the kitchen lamp" and "cancel kitchen lamp" match.
            GrammarString.Append("<RULE ID=""" & 93001.ToString & """ TOPLEVEL=""ACTIVE"">" & vbCrLf)
            GrammarString.Append("<P>" & vbCrLf)
            GrammarString.Append("cancel <OPT>the</OPT> <OPT>delayed</OPT> <OPT>action</OPT> <OPT>for</OPT> <OPT>the</OPT> " & vbCrLf)
            GrammarString.Append(VR_Utilities.RuleRef(DeviceRootName) & " " & vbCrLf)
            GrammarString.Append("</P>" & vbCrLf)
            GrammarString.Append("</RULE>" & vbCrLf)

        End If

        ' The result is empty when no device was added to the on/off list. Both list rules and
        ' every command rule are appended only behind that flag.
        Return GrammarString.ToString
    End Function

#End Region


End Class
