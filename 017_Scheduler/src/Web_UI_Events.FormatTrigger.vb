' Renders one scheduler event's trigger as an HTML table fragment for the web UI. It first builds
' a WHEN block from the selected weekdays and an optional "Last ran" line. It then picks a branch
' on ev.ev_abs_time to write the trigger description row, and most branches call
' FormatTriggerAddConditions and append the WHEN block. The condition-only trigger instead walks
' ev.ev_conditions itself, grouping rows by OR index. It reads shared state such as DeviceListSL,
' gHSPI and gPhoneApp. Two branches write defaults back onto the event: an empty ev_date and an
' empty condition list.
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports System.Web.HttpUtility
Imports Scheduler.Classes

Partial Module Web_UI_Events
    ''' <summary>
    ''' Returns the complete table markup. A non-empty link wraps only the trigger description in an
    ''' anchor, and NoLastRan suppresses the last-ran line even when the display setting enables it.
    ''' </summary>
    Public Function FormatTrigger(ByRef ev As EventClass, Optional ByVal link As String = "", Optional ByVal NoLastRan As Boolean = False) As String

        ' Stays empty except in the phone branch, where it carries the phone event name into
        ' FormatTriggerAddConditions.
        Dim sAction As String = ""
        Dim Trigger As String = ""
        Dim TriggerWhen As String = ""
        Dim TriggerLeft, TriggerRight, Days As String
        Dim AllDays As Boolean
        Dim iCond As EventConditionClass
        Dim Day As DayOfWeek
        Dim DayAbbr As String

        Dim dev As DeviceClass
        Dim cond_color As String
        Dim LastRan As String
        Dim n, CondCount As Integer
        Dim FoundOneOr As Boolean
        Dim myGEventNames As Collection
        Dim TTtarget, sOffset, TempStr, AValue, sDevice As String

        TriggerLeft = ""
        TriggerRight = ""
        sOffset = ""
        dev = Nothing
        sDevice = ""
        Days = ""
        TempStr = ""
        cond_color = ""
        LastRan = ""

        ' From here on, any runtime error, such as CDbl on non-numeric text, moves on to the next
        ' statement, so the caller gets whatever markup was built instead of an exception.
        On Error Resume Next

        ' The setting is read as text and converted with CBool, defaulting to "False", so last-ran
        ' text appears only when display is switched on and the caller did not pass NoLastRan.
        If CBool(GetConfigSetting("AutoHome", "Display", "DisplayEventLastRan", "False")) Then 'check to see if event last ran is displayed
            If NoLastRan = True Then
                LastRan = ""
            Else
                LastRan = "Last ran: " & FormatDate(ev.last_trigger_time, False)
            End If

        Else
            LastRan = ""
        End If

        'calculate security delay
        If (ev.misc And 4096) Then
            ' Val then CStr then Trim reduce security_offset to plain number text, so 15 gives "
            ' (Sec: 15)" and non-numeric text gives " (Sec: 0)". sOffset is later appended to
            ' time, sunrise/sunset and type-0 condition text.
            sOffset = " (Sec: " & Trim(CStr(Val(CStr(ev.security_offset)))) & ")"
        Else
            sOffset = ""
        End If

        'build output...

        TriggerWhen = TriggerWhen & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 3, False, 0) & "WHEN</td></tr>" & vbCrLf
        ' The days cell opened here stays open until the day list and last-ran text are added
        ' below.
        TriggerWhen = TriggerWhen & "<tr>" & HTML_StartCell("tablecelldays", 1, 0, False, 0)

        ' show all days if all seven are selected
        If ((ev.ev_days = 127) Or (ev.ev_days = 0)) Then
            ' 127 has all seven low bits set, and 0 (no day chosen) is shown the same way as every
            ' day.
            Days = Days & "Everyday"
        Else
            DayAbbr = ""
            Day = System.DayOfWeek.Sunday
            ' Walks Sunday (0) through Saturday (6). Each selected day's abbreviation loses its
            ' last character, so if the abbreviations are "Mon." and "Wed." the result is
            ' "Mon,Wed".
            For Day = Day To 6
                If CheckDay(ev.ev_days, CShort(Day)) Then
                    DayAbbr = DayOfWeekAbbreviation(Day)

                    If Days = "" Then
                        Days = Days & Left(DayAbbr, Len(DayAbbr) - 1) ' chop off the period after the day abreviation
                    Else
                        Days = Days & "," & Left(DayAbbr, Len(DayAbbr) - 1) ' chop off the period after the day abreviation
                    End If
                End If
            Next

        End If

        TriggerWhen = TriggerWhen & Days & "<br>" & vbCrLf & LastRan & "</td></tr>" & vbCrLf

        ' Trigger is restarted as the table opening. Every branch only appends rows, and the table
        ' is closed once after the Select.
        Trigger = HTML_StartTable(0, 0, 100)

        ' show trigger target

        If link <> "" Then 'show trigger with a link to either security settings page or device page
            ' TriggerRight closes the anchor and is also handed to FormatTriggerAddConditions, so
            ' both must change together.
            TriggerLeft = "<a href=""" & link & """>"
            TriggerRight = "</a>"
        End If

        AllDays = True
        TTtarget = ""
        AValue = ""

        Select Case ev.ev_abs_time

            Case EventTriggers.EVENTPLUGIN
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' The plugin interface supplies the description, and an empty reply is shown as
                ' "Unknown".
                TTtarget = gHSPI.TriggerUIFormat(ev.pi_trigger)
                If TTtarget = "" Then
                    TTtarget = "Unknown"
                End If
                Trigger = Trigger & TTtarget
                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                ' Conditions are added after the trigger row is closed and before the WHEN block.
                ' This is the same order used by the other conditional branches.
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & " " & TriggerWhen
            Case EventTriggers.ETTIME
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' The default is written back onto the event so the Trim below always has a string
                ' to work on.
                If ev.ev_date Is Nothing Then
                    ev.ev_date = ""
                End If
                If (ev.ev_date.Trim <> "") Then
                    ' With a specific date the row shows date, time and offset. Without one it
                    ' shows only the time, which then repeats on the WHEN days.
                    Trigger = Trigger & DateStringDisplayFormat(ev.ev_date, False) & " " & ToShortTimeString(ev.ev_time) & sOffset
                    'don't do anything with days to trigger
                    AllDays = False
                Else
                    Trigger = Trigger & ToShortTimeString(ev.ev_time) & " " & sOffset
                End If
                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen
            Case EventTriggers.ETSUNRISE

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft

                ' Only the exact text "0:00", after trimming, counts as at sunrise. Any other
                ' offset is shown HTML-encoded with a before/after wording chosen by
                ' ev_offset_before.
                If (Trim(ev.ev_offset) = "0:00") Then
                    Trigger = Trigger & SunriseFix(ev) & " (At Sunrise) " & sOffset & " "
                Else
                    If (ev.ev_offset_before) Then
                        Trigger = Trigger & SunriseFix(ev) & " (" & HttpUtility.HtmlEncode(ev.ev_offset) & " hr/min before Sunrise) " & sOffset & " "
                    Else
                        Trigger = Trigger & SunriseFix(ev) & " (" & HttpUtility.HtmlEncode(ev.ev_offset) & " hr/min after Sunrise) " & sOffset & " "
                    End If

                End If

                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETSUNSET

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft

                ' Same rules as sunrise: "0:00" means at sunset, otherwise the encoded offset is
                ' shown before or after.
                If (Trim(ev.ev_offset) = "0:00") Then
                    Trigger = Trigger & SunsetFix(ev) & " (At Sunset) " & sOffset & " "
                Else

                    If (ev.ev_offset_before) Then
                        Trigger = Trigger & SunsetFix(ev) & " (" & HttpUtility.HtmlEncode(ev.ev_offset) & " hr/min before Sunset) " & sOffset & " "
                    Else
                        Trigger = Trigger & SunsetFix(ev) & " (" & HttpUtility.HtmlEncode(ev.ev_offset) & " hr/min after Sunset) " & sOffset & " "
                    End If

                End If


                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETX10

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' ev_trig_dc "17" shows " Any" in place of a unit. Function codes 0, 1 and 6 omit
                ' the unit. Otherwise the unit text is shown as stored.
                If (ev.ev_trig_dc = "17") Then
                    TempStr = " Any"
                ElseIf (ev.ev_trig_func = 0 Or ev.ev_trig_func = 6 Or ev.ev_trig_func = 1) Then
                    TempStr = ""
                Else
                    TempStr = ev.ev_trig_dc
                End If


                ' For example, house code "A", unit "5" and a function outside 0/1/6 give "X10
                ' Command A5  " followed by the gCodeStr text for that function.
                Trigger = Trigger & "X10 Command " & ev.ev_trig_hc & TempStr & "  " & gCodeStr(ev.ev_trig_func) & " "
                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETHTTPCHANGE

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' Codes 17, 18 and 21 to 23 have fixed wordings. Any other code is shown through
                ' gCodeStr between asterisks.
                If ev.ev_trig_dc = 17 Then
                    TempStr = " changed to status Unknown "
                ElseIf (ev.ev_trig_dc = 18) Then
                    TempStr = " changed to status *Any* "
                ElseIf ev.ev_trig_dc = 21 Then
                    TempStr = " is set to *ON* "
                ElseIf ev.ev_trig_dc = 22 Then
                    TempStr = " is set to *OFF* "
                ElseIf ev.ev_trig_dc = 23 Then
                    TempStr = " is set to any status "
                Else
                    TempStr = " changed to status *" & gCodeStr(ev.ev_trig_dc) & "* "
                End If

                ' "0" means any device. Otherwise the device is looked up under "K" plus the
                ' trimmed code, e.g. "12" gives key "K12". "Unknown device" remains when the list
                ' is empty or no device is found.
                If ev.ev_trig_hc = "0" Then
                    sDevice = "Any device"
                Else
                    sDevice = "Unknown device"
                    If DeviceListSL.Count <> 0 Then
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc.Trim), DeviceClass)
                        If Not dev Is Nothing Then
                            sDevice = "Device " & HttpUtility.HtmlEncode(DeviceName(dev))
                        End If
                    End If
                End If

                Trigger = Trigger & sDevice & TempStr
                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETVALUE

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' In this branch ev_time holds the compared value as text, and ev_trig_dc selects
                ' the comparison wording.
                Select Case ev.ev_trig_dc
                    Case 7
                        TempStr = " value is within the range " & HttpUtility.HtmlEncode(ev.ev_time)
                        ' When the device has named values, the range text is replaced by the
                        ' names GetNameForValue returns for it.
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc), DeviceClass)
                        If Not dev Is Nothing Then
                            If dev.values <> "" Then
                                AValue = HttpUtility.HtmlEncode(GetNameForValue(ev.ev_time, dev.values))
                                TempStr = " value is in the range " & AValue
                            End If
                        End If

                    Case 0
                        ' Str adds a leading space to non-negative numbers, so "5" renders as "
                        ' value is equal to  5". A device with named values switches to the
                        ' "becomes equal to" wording.
                        TempStr = " value is equal to " & Str(CDbl(ev.ev_time))
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc), DeviceClass)
                        If Not dev Is Nothing Then
                            If dev.values <> "" Then
                                ' The text "-999" is displayed as Any Value rather than being
                                ' looked up by name.
                                If ev.ev_time = "-999" Then
                                    TempStr = " value becomes equal to Any Value"
                                Else
                                    AValue = HttpUtility.HtmlEncode(GetNameForValue(ev.ev_time, dev.values))
                                    TempStr = " value becomes equal to " & AValue
                                End If
                            End If
                        End If

                    Case 1
                        ' An ev_time containing "..." is treated as a range and shown as trimmed,
                        ' encoded text. Anything else is shown as a single number.
                        If ev.ev_time.Contains("...") Then
                            TempStr = " value is not in the range " & HttpUtility.HtmlEncode(ev.ev_time.Trim)
                        Else
                            TempStr = " value is not equal to " & Str(CDbl(ev.ev_time))
                        End If

                    Case 2
                        TempStr = " value is greater than " & Str(CDbl(ev.ev_time))
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc), DeviceClass)
                        If Not dev Is Nothing Then
                            If dev.values <> "" Then
                                ' For a device with named values, the greater-than wording is
                                ' replaced by a duration form built from dev_value_time. A result
                                ' without a colon, such as "45", gets " seconds" appended, while
                                ' one with a colon, such as "1:30", is shown as is.
                                TempStr = SecondsToTimeString(ev.dev_value_time)
                                If ev.ev_time = "-999" Then
                                    If TempStr.Contains(":") Then
                                        TempStr = " has been Any Value for at least " & TempStr
                                    Else
                                        TempStr = " has been Any Value for at least " & TempStr & " seconds"
                                    End If
                                Else
                                    AValue = HttpUtility.HtmlEncode(GetNameForValue(ev.ev_time, dev.values))
                                    If TempStr.Contains(":") Then
                                        TempStr = " has been " & AValue & " for at least " & TempStr
                                    Else
                                        TempStr = " has been " & AValue & " for at least " & TempStr & " seconds"
                                    End If
                                End If
                            End If
                        End If

                    Case 3
                        TempStr = " value is less than " & Str(CDbl(ev.ev_time))

                    Case 4
                        TempStr = " value changes to any  "

                    Case 5
                        ' Same duration handling as the greater-than case, but worded "for
                        ' exactly" instead of "for at least".
                        TempStr = " value is set to " & Str(CDbl(ev.ev_time))
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc), DeviceClass)
                        If Not dev Is Nothing Then
                            If dev.values <> "" Then
                                TempStr = SecondsToTimeString(ev.dev_value_time)
                                If ev.ev_time = "-999" Then
                                    If TempStr.Contains(":") Then
                                        TempStr = " has been Any Value for exactly " & TempStr
                                    Else
                                        TempStr = " has been Any Value for exactly " & TempStr & " seconds"
                                    End If
                                Else
                                    AValue = HttpUtility.HtmlEncode(GetNameForValue(ev.ev_time, dev.values))
                                    If TempStr.Contains(":") Then
                                        TempStr = " has been " & AValue & " for exactly " & TempStr
                                    Else
                                        TempStr = " has been " & AValue & " for exactly " & TempStr & " seconds"
                                    End If
                                End If
                            End If
                        End If

                    Case 6
                        TempStr = " value is set to any value "


                End Select

                ' The device label follows the same rules as the HTTP branch and goes before the
                ' comparison text built above.
                If ev.ev_trig_hc = "0" Then
                    sDevice = "Any device"
                Else
                    sDevice = "Unknown device"
                    If DeviceListSL.Count <> 0 Then
                        dev = CType(DeviceListSL.Item("K" & ev.ev_trig_hc.Trim), DeviceClass)
                        If Not dev Is Nothing Then
                            sDevice = "Device " & HttpUtility.HtmlEncode(DeviceName(dev))
                        End If
                    End If
                End If


                Trigger = Trigger & sDevice & TempStr & " "


                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETCONDITION

                ' A condition-only trigger does not call FormatTriggerAddConditions. It renders
                ' ev.ev_conditions itself, one pass per OR index.
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0)
                Trigger = Trigger & TriggerLeft & "Condition " 'show condition links as conditions, without showing trigger text
                Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                'For the event trigger condition do not show the add condition option

                n = 0
                CondCount = 0
                FoundOneOr = False
                cond_color = "tablecellcondition"
                ' The empty list is assigned to the event itself, so later Count checks work both
                ' here and for any other reader of the event.
                If ev.ev_conditions Is Nothing Then ev.ev_conditions = New ArrayListSync()

                If ev.ev_conditions.Count > 0 Then
' Each pass over the list renders only conditions whose orindex equals n. For orindex values 0, 0,
' 1, pass 0 writes two rows joined by AND, an OR row follows, and pass 1 writes the third.
EventTriggerConditionsLoop:

                    Dim colEV As ArrayList = ev.ev_conditions.Synchronized
                    For Each iCond In colEV

                        If iCond Is Nothing Then
                            GoTo ContinueNextCondition
                        End If

                        ' Any condition in a later group marks that another pass is needed after
                        ' this one.
                        If iCond.orindex > n Then FoundOneOr = True 'if the OR value is greater than the last then there are more conditions
                        If iCond.orindex = n Then

                            If CondCount > 0 Then

                                ' Each condition row leaves its cell open, so that cell is closed
                                ' here before the AND row is written.
                                Trigger = Trigger & "</td></tr>" & vbCrLf
                                Trigger = Trigger & "<tr>" & HTML_StartCell(cond_color, 1, 3, False, 0) & "AND</td></tr>" & vbCrLf

                            End If

                            ' The cell opened here is closed by the next AND or OR row, or by the
                            ' final close after the loop.
                            Trigger = Trigger & "<tr>" & HTML_StartCell(cond_color, 1, 0, False, 0) & FormatCondition(iCond)
                            ' Only conditions of type 0 get the security offset appended.
                            If iCond.cond_type = 0 Then Trigger = Trigger & " " & sOffset


                            CondCount = CondCount + 1


                        End If
ContinueNextCondition:
                    Next

                    ' Resets the AND counter so the next group's first condition does not get an
                    ' AND row in front of it.
                    CondCount = 0
                    n = n + 1 'inc the OR condition
                    'If there are more OR conditions
                    If n > 0 And FoundOneOr = True Then

                        Trigger = Trigger & "</td></tr>" & vbCrLf
                        ' Written only when a later group exists. The color then alternates so
                        ' neighbouring OR groups are styled differently.
                        Trigger = Trigger & "<tr>" & HTML_StartCell("", 1, 3, False, 0) & "OR"
                        Trigger = Trigger & "</td></tr>" & vbCrLf
                        Trigger = Trigger & "<tr>" & HTML_StartCell(cond_color, 1, 3, False, 0)

                    End If
                    ' Ends the passes once no condition with a higher orindex was seen during this
                    ' one.
                    If FoundOneOr = False Then
                        GoTo MSTriggerConditionalLoopEnd
                    End If 'stop after we go through all of the different OR conditions


                    If cond_color = "tablecellcondition" Then
                        cond_color = "tablecellconditionor"
                    Else
                        cond_color = "tablecellcondition"
                    End If

                    ' Cleared before jumping back so the next pass can detect whether yet another
                    ' group follows.
                    FoundOneOr = False
                    GoTo EventTriggerConditionsLoop

                End If

MSTriggerConditionalLoopEnd:
                ' With no conditions the loop was skipped, so a placeholder row is written.
                ' Otherwise only the last open cell needs closing.
                If ev.ev_conditions.Count = 0 Then 'nothing set yet

                    Trigger = Trigger & "<tr>" & HTML_StartCell("tablecellcondition", 1, 0, False, 0) & ""
                    Trigger = Trigger & "Conditions: none set"
                    Trigger = Trigger & "</td></tr>" & vbCrLf

                Else
                    Trigger = Trigger & "</td></tr>" & vbCrLf

                End If

                ' The WHEN block is appended after the condition rows, as in the other branches.
                Trigger = Trigger & " " & TriggerWhen

            Case EventTriggers.ETEMAIL

                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft
                ' Bit value 4 of ev.misc shows any sender. Otherwise popfrom is shown
                ' HTML-encoded.
                If (ev.misc And 4) <> 0 Then
                    Trigger = Trigger & "EMAIL from anyone"
                Else
                    Trigger = Trigger & "EMAIL from " & HttpUtility.HtmlEncode(ev.popfrom)
                End If

                ' Unlike other branches, the anchor is closed but the row is not closed until
                ' after FormatTriggerAddConditions.
                Trigger = Trigger & TriggerRight
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & "</td></tr>" & vbCrLf

                ' Email triggers show no day list, only the last-ran line in the days cell.
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelldays", 1, 0, False, 0) & LastRan & "</td></tr>" & vbCrLf

            Case EventTriggers.ETRECUR

                ' IIf evaluates all its arguments, but only non-zero parts are shown. For example,
                ' 5 minutes and 30 seconds gives "Recurring every  5 minute(s) and  30 second(s)",
                ' with Str's leading spaces.
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft & "Recurring every " _
                       & IIf(ev.rec_mins <> 0, Str(ev.rec_mins) & " minute(s)", "") _
                       & IIf(((ev.rec_mins <> 0) And (ev.rec_secs <> 0)), " and ", "") _
                       & IIf(ev.rec_secs <> 0, Str(ev.rec_secs) & " second(s) ", "") _
                       & " " & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETMANUAL

                ' Manual triggers get neither conditions nor a day list, only the last-ran line.
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft & "Manual Only" & TriggerRight & "</td></tr>" & vbCrLf
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelldays", 1, 0, False, 0) & LastRan & "</td></tr>" & vbCrLf

            Case EventTriggers.ETMANUALC


                ' Unlike plain manual triggers, this one adds conditions and the full WHEN block.
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft & "Manual with Conditions" & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen

            Case EventTriggers.ETMATCHIR

                ' Shows both the command name and its number, e.g. "Match IR <name> (12) ".
                Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft _
                    & "Match IR " & GetCommandName(ev.irmatch) & " (" & Trim(Str(ev.irmatch)) & ") " & TriggerRight & "</td></tr>" & vbCrLf
                FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                Trigger = Trigger & TriggerWhen
            ' No rows are added, so this type produces an empty table.
            Case EventTriggers.ETDEVICERESET 'this one is seldom used now because these events are created automatically

            Case EventTriggers.ETPHONE
                ' Without the phone application a placeholder row is written, and no conditions or
                ' WHEN block are added.
                If Not gPhoneApp Is Nothing Then
                    Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0)
                    Trigger = Trigger & TriggerLeft

                    myGEventNames = gPhoneApp.gEventNames
                    ' A VB Collection is indexed from 1, so the zero-based phone_event is shifted
                    ' by one.
                    sAction = CStr(myGEventNames.Item(ev.phone_event + 1))
                    Trigger = Trigger & "Phone event: " & sAction & " Line " & Trim(Str(ev.phone_line))
                    Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                    FormatTriggerAddConditions(ev, Trigger, sAction, TriggerRight, sOffset)
                    Trigger = Trigger & TriggerWhen
                Else
                    Trigger = Trigger & "<tr>" & HTML_StartCell("tablecelltrigger", 1, 0, False, 0) & TriggerLeft & "(Phone Interface is Disabled)"
                    Trigger = Trigger & TriggerRight & "</td></tr>" & vbCrLf
                End If

        End Select
        ' Every branch, including the empty one, ends with the table closed here.
        Trigger = Trigger & "</table>" & vbCrLf
        Return Trigger

    End Function


End Module
