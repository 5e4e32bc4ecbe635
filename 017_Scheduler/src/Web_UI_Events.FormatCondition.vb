' Builds a readable sentence describing one stored event condition, used to show that condition in
' the web UI. The outer Select Case on cd.cond_type picks a wording family: time, device, plugin,
' date, days or weeks left, days between, nth weekday, even or odd day, moon phase, or days of the
' week. Each branch reads its own mix of condition, time, cond_parm1 to cond_parm3 and
' cond_value1/cond_value2. The device branch looks the device up in Lists.DeviceListSL under the
' key "K" plus dev_ref. The plugin branch hands all formatting to gHSPI.ConditionUIFormat.
Imports System.Web
Imports Scheduler.Classes

Partial Module Web_UI_Events
    Public Function FormatCondition(ByRef cd As EventConditionClass) As String
        Dim tmpStr() As String
        Dim tmpTime() As String
        Dim outstr As String = ""
        Dim name As String = ""
        Dim d As String
        Dim t As String

        ' From here a runtime error skips only the failing statement and carries on, so a bad
        ' date, a missing device key or a short Split array yields a partial sentence, or an empty
        ' one, rather than an exception. Only the plugin branch replaces this handler.
        On Error Resume Next
        Select Case cd.cond_type
            Case 9 ' days of the week
                ' cond_parm1 is a bit mask of selected days, so zero means no day can ever match.
                If cd.cond_parm1 = 0 Then
                    outstr = "The day is: (Nothing - Condition is never True)"
                Else
                    outstr = ""
                    ' Sunday sits on bit B6 but is tested first, so the list always starts with
                    ' Sunday; Monday to Saturday follow on bits B0 to B5. For example, B0 Or B4 Or
                    ' B6 gives the Sunday, Monday and Friday abbreviations joined by ", ".
                    If (cd.cond_parm1 And Bits.B6) = Bits.B6 Then
                        outstr = outstr & DayOfWeekAbbreviation(DayOfWeek.Sunday)
                    End If

                    If (cd.cond_parm1 And Bits.B0) = Bits.B0 Then
                        ' IIf evaluates both arguments, and the ", " separator is added only once
                        ' outstr already holds a day name after trimming.
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Monday), ", " & DayOfWeekAbbreviation(DayOfWeek.Monday))
                    End If
                    If (cd.cond_parm1 And Bits.B1) = Bits.B1 Then
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Tuesday), ", " & DayOfWeekAbbreviation(DayOfWeek.Tuesday))
                    End If
                    If (cd.cond_parm1 And Bits.B2) = Bits.B2 Then
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Wednesday), ", " & DayOfWeekAbbreviation(DayOfWeek.Wednesday))
                    End If
                    If (cd.cond_parm1 And Bits.B3) = Bits.B3 Then
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Thursday), ", " & DayOfWeekAbbreviation(DayOfWeek.Thursday))
                    End If
                    If (cd.cond_parm1 And Bits.B4) = Bits.B4 Then
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Friday), ", " & DayOfWeekAbbreviation(DayOfWeek.Friday))
                    End If
                    If (cd.cond_parm1 And Bits.B5) = Bits.B5 Then
                        outstr = outstr & IIf(outstr.Trim = "", DayOfWeekAbbreviation(DayOfWeek.Saturday), ", " & DayOfWeekAbbreviation(DayOfWeek.Saturday))
                    End If
                    ' The prefix is added after the list is built, so the emptiness tests above
                    ' see only the day names.
                    outstr = "The day is: " & outstr
                End If
            Case 3 ' date is
                ' cd.time holds the date text and is shown exactly as stored; a condition value
                ' other than 0 to 2 leaves outstr empty.
                Select Case cd.condition
                    Case 0  ''''ccIs  = 0
                        outstr = "Date is " & cd.time
                    Case 1  ''''ccIsAfter  = 1
                        outstr = "Date is after " & cd.time
                    Case 2  ''''ccIsBefore  = 2
                        outstr = "Date is before " & cd.time
                End Select
            Case 4 ' days/weeks left
                Dim tmp As String = ""
                'cd.cond_parm1 = DayWeekLeft
                'cd.cond_parm2 = DayWeekLeft_Condition
                'cd.cond_value1 = DayOfMonth

                Dim dw As Global_Enums.CD_D_W_LEFT = cd.cond_parm1
                Dim cond As Global_Enums.COND_DATE = cd.cond_parm2
                ' Val reads the leading number of the text and CInt rounds it, so "12abc" gives 12
                ' and text that is not numeric gives 0.
                Dim day As Integer = CInt(Val(cd.cond_value1))

                ' The comparison word comes first and the number follows; an unmatched comparison
                ' adds no word but still keeps the number.
                Select Case cond
                    Case Global_Enums.COND_DATE.a_GREATERTHAN
                        tmp = tmp & "more than "
                    Case Global_Enums.COND_DATE.EQUALTO
                        tmp = tmp & "exactly "
                    Case Global_Enums.COND_DATE.b_LESSTHAN
                        tmp = tmp & "less than "
                End Select
                tmp = tmp & day.ToString & " "

                ' The subject is put in front of the comparison and number already built. For
                ' example, DAYOFMONTH, EQUALTO and 15 give "The day of the month is exactly 15 ",
                ' keeping the trailing space, while the "left" kinds also add a closing unit
                ' phrase.
                Select Case dw
                    Case Global_Enums.CD_D_W_LEFT.DAYSLEFTYEAR
                        tmp = "There are " & tmp
                        tmp = tmp & "days left in the year."
                    Case Global_Enums.CD_D_W_LEFT.DAYSLEFTMONTH
                        tmp = "There are " & tmp
                        tmp = tmp & "days left in the month."
                    Case Global_Enums.CD_D_W_LEFT.WEEKSLEFTMONTH
                        tmp = "There are " & tmp
                        tmp = tmp & "weeks left in the year."
                    Case Global_Enums.CD_D_W_LEFT.DAYOFYEAR
                        tmp = "The day of the year is " & tmp
                    Case Global_Enums.CD_D_W_LEFT.DAYOFMONTH
                        tmp = "The day of the month is " & tmp
                    Case Global_Enums.CD_D_W_LEFT.WEEKOFYEAR
                        tmp = "The week of the year is " & tmp
                End Select
                outstr = tmp

            Case 5 ' days between
                Dim outBetween As String = "There are "
                Dim dt As Global_Enums.CD_DAYS_BETWEEN = cd.cond_parm1
                Dim cond As Global_Enums.COND_DATE = cd.cond_parm2
                ' The count is held in cond_parm3, while cond_value1 and cond_value2 carry the two
                ' dates.
                Dim num As Integer = cd.cond_parm3
                ' Each stored date goes through DateStringDisplayFormat and is then parsed with
                ' Date.Parse in the current culture. If parsing fails, the error handler skips the
                ' statement and the variable keeps the default DateTime value.
                Dim StartDate As System.DateTime = Date.Parse(Global_Utils.DateStringDisplayFormat(cd.cond_value1, True))
                Dim EndDate As System.DateTime = Date.Parse(Global_Utils.DateStringDisplayFormat(cd.cond_value2, True))

                ' For example, WEEKDAYS_BETWEEN, b_LESSTHAN and 5 produce "There are less than 5
                ' weekdays between " followed by the two short dates joined by " and ".
                Select Case cond
                    Case Global_Enums.COND_DATE.a_GREATERTHAN
                        outBetween = outBetween & "more than "
                    Case Global_Enums.COND_DATE.EQUALTO
                        outBetween = outBetween & "exactly "
                    Case Global_Enums.COND_DATE.b_LESSTHAN
                        outBetween = outBetween & "less than "
                End Select
                outBetween = outBetween & num.ToString & " "

                Select Case dt
                    Case Global_Enums.CD_DAYS_BETWEEN.WEEKDAYS_BETWEEN
                        outBetween = outBetween & "weekdays between "
                    Case Global_Enums.CD_DAYS_BETWEEN.WEEKEND_BETWEEN
                        outBetween = outBetween & "weekend days between "
                End Select
                outBetween = outBetween & StartDate.ToShortDateString
                outBetween = outBetween & " and " & EndDate.ToShortDateString

                outstr = outBetween
            Case 6 ' day is
                Dim tmp As String = ""
                Dim Day_IS_Type As Global_Enums.CD_DAY_IS_TYPE = cd.cond_parm1
                ' Values below 1 are treated as FIRST. Only the local copy is changed and cd is
                ' left as stored.
                If Day_IS_Type < 1 Then Day_IS_Type = Global_Enums.CD_DAY_IS_TYPE.FIRST
                Dim Day_IS_DOW As Integer = cd.cond_parm2
                ' A negative day value becomes 0, which the range test below then treats as a real
                ' day when it falls between SUNDAY and SATURDAY.
                If Day_IS_DOW < 0 Then Day_IS_DOW = 0
                Dim Day_IS_Month As Integer = cd.cond_parm3
                ' A month below JANUARY falls back to JANUARY, so the month part is never blank
                ' for small or negative values.
                If Day_IS_Month < Global_Enums.CD_DAY_IS_DOW.JANUARY Then Day_IS_Month = Global_Enums.CD_DAY_IS_DOW.JANUARY

                tmp = "Today is the "

                Select Case Day_IS_Type
                    Case Global_Enums.CD_DAY_IS_TYPE.FIRST
                        tmp = tmp & "FIRST "
                    Case Global_Enums.CD_DAY_IS_TYPE.SECOND
                        tmp = tmp & "SECOND "
                    Case Global_Enums.CD_DAY_IS_TYPE.THIRD
                        tmp = tmp & "THIRD "
                    Case Global_Enums.CD_DAY_IS_TYPE.FOURTH
                        tmp = tmp & "FOURTH "
                    Case Global_Enums.CD_DAY_IS_TYPE.FIFTH
                        tmp = tmp & "FIFTH "
                    Case Global_Enums.CD_DAY_IS_TYPE.LAST
                        tmp = tmp & "LAST "
                End Select


                ' The stored number is cast straight to System.DayOfWeek, where 0 is Sunday, and
                ' the culture supplies the localised day name. The two special values give fixed
                ' English words instead.
                If Day_IS_DOW >= Global_Enums.CD_DAY_IS_DOW.SUNDAY And Day_IS_DOW <= Global_Enums.CD_DAY_IS_DOW.SATURDAY Then
                    tmp = tmp & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetDayName(CType(Day_IS_DOW, Global.System.DayOfWeek))
                ElseIf Day_IS_DOW = Global_Enums.CD_DAY_IS_DOW.DOW_WEEKDAY Then
                    tmp = tmp & "Weekday"
                ElseIf Day_IS_DOW = Global_Enums.CD_DAY_IS_DOW.DOW_WEEKEND Then
                    tmp = tmp & "Weekend Day"
                End If
                ' " of " is always appended, even when no day wording matched above.
                tmp = tmp & " of "
                If Day_IS_Month >= Global_Enums.CD_DAY_IS_DOW.JANUARY And Day_IS_Month <= Global_Enums.CD_DAY_IS_DOW.DECEMBER Then
                    ' GetMonthName receives the stored number directly, so the result is the
                    ' current culture's name for that month number.
                    tmp = tmp & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(Day_IS_Month)
                ElseIf Day_IS_Month = Global_Enums.CD_DAY_IS_DOW.ALLMONTHS Then
                    tmp = tmp & "Any Month"
                End If
                outstr = tmp

            Case 7 ' even / odd day
                Dim EvenOddType As Global_Enums.CD_DAY_EVENODD_TYPE = cd.cond_parm1
                ' Types below 1 fall back to MONTH_EVEN. "ERROR" is returned only when the value
                ' matches none of the four cases.
                If EvenOddType < 1 Then EvenOddType = Global_Enums.CD_DAY_EVENODD_TYPE.MONTH_EVEN
                outstr = "ERROR"
                Select Case EvenOddType
                    Case Global_Enums.CD_DAY_EVENODD_TYPE.MONTH_EVEN
                        outstr = "Today is an EVEN day of the MONTH"
                    Case Global_Enums.CD_DAY_EVENODD_TYPE.MONTH_ODD
                        outstr = "Today is an ODD day of the MONTH"
                    Case Global_Enums.CD_DAY_EVENODD_TYPE.YEAR_EVEN
                        outstr = "Today is an EVEN day of the YEAR"
                    Case Global_Enums.CD_DAY_EVENODD_TYPE.YEAR_ODD
                        outstr = "Today is an ODD day of the YEAR"
                End Select
            Case 8 ' moon phase
                Dim MoonPhase As Global_Enums.CD_MOON = cd.cond_parm1
                ' Phases below 1 fall back to waning crescent. Any other unmatched value leaves
                ' the text "ERROR".
                If MoonPhase < 1 Then MoonPhase = Global_Enums.CD_MOON.a_WANING_CRESCENT
                outstr = "ERROR"
                Select Case MoonPhase
                    Case Global_Enums.CD_MOON.a_WANING_CRESCENT
                        outstr = "The Moon is Waning Crescent"
                    Case Global_Enums.CD_MOON.b_LAST_QUARTER
                        outstr = "The Moon is Last Quarter"
                    Case Global_Enums.CD_MOON.c_WANING_GIBBOUS
                        outstr = "The Moon is Waning Gibbous"
                    Case Global_Enums.CD_MOON.d_FULL
                        outstr = "The Moon is Full"
                    Case Global_Enums.CD_MOON.e_WAXING_GIBBOUS
                        outstr = "The Moon is Waxing Gibbous"
                    Case Global_Enums.CD_MOON.f_FIRST_QUARTER
                        outstr = "The Moon is First Quarter"
                    Case Global_Enums.CD_MOON.g_WAXING_CRESCENT
                        outstr = "The Moon is Waxing Crescent"
                    Case Global_Enums.CD_MOON.h_NEW
                        outstr = "The Moon is New"
                End Select
            Case 0 ' time
                ' Every time sentence starts with "Time ", and an unmatched condition leaves just
                ' that word.
                outstr = "Time "
                Select Case cd.condition
                    Case 0  'ccSunset
                        outstr = outstr & "is anytime before sunset"
                    Case 1  'ccSunsetPlus
                        outstr = outstr & "is anytime after sunset"
                    Case 2  'ccSunrise
                        outstr = outstr & "is anytime before sunrise"
                    Case 3  'ccSunrisePlus
                        outstr = outstr & "is anytime after sunrise"
                    Case 4  'ccSunsetMinus
                        ' The offset in cd.time is either "h:mm" or a bare minute count. InStr
                        ' returns the position of ":", and any nonzero position counts as True.
                        ' For example, "1:30" gives "is 1 hours and 30 minutes before sunset",
                        ' "0:45" gives "is 45 minutes before sunset", and "20" gives "is 20
                        ' minutes before sunset".
                        If InStr(cd.time, ":") Then ' hh:mm
                            tmpTime = Split(cd.time, ":")
                            If Val(tmpTime(0)) = 0 Then
                                outstr = outstr & "is " & Val(tmpTime(1)) & " minutes before sunset"
                            Else
                                ' The hours part is shown as raw text while minutes go through
                                ' Val, so "01:05" reads "01 hours and 5 minutes".
                                outstr = outstr & "is " & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes before sunset"
                            End If
                        Else
                            outstr = outstr & "is " & cd.time & " minutes before sunset"
                        End If
                    Case 5  'ccSunsetPlusMinus 
                        ' Same hh:mm or minutes parsing as the sunset-minus case, with "after
                        ' sunset" wording.
                        If InStr(cd.time, ":") Then ' hh:mm
                            tmpTime = Split(cd.time, ":")
                            If Val(tmpTime(0)) = 0 Then
                                outstr = outstr & "is " & Val(tmpTime(1)) & " minutes after sunset"
                            Else
                                outstr = outstr & "is " & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes after sunset"
                            End If
                        Else
                            outstr = outstr & "is " & cd.time & " minutes after sunset"
                        End If
                    Case 6  'ccSunriseMinus
                        ' Same offset parsing, worded relative to sunrise.
                        If InStr(cd.time, ":") Then ' hh:mm
                            tmpTime = Split(cd.time, ":")
                            If Val(tmpTime(0)) = 0 Then
                                outstr = outstr & "is " & Val(tmpTime(1)) & " minutes before sunrise"
                            Else
                                outstr = outstr & "is " & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes before sunrise"
                            End If
                        Else
                            outstr = outstr & "is " & cd.time & " minutes before sunrise"
                        End If
                    Case 7  'ccSunrisePlusMinus
                        If InStr(cd.time, ":") Then ' hh:mm
                            tmpTime = Split(cd.time, ":")
                            If Val(tmpTime(0)) = 0 Then
                                outstr = outstr & "is " & Val(tmpTime(1)) & " minutes after sunrise"
                            Else
                                outstr = outstr & "is " & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes after sunrise"
                            End If
                        Else
                            outstr = outstr & "is " & cd.time & " minutes after sunrise"
                        End If
                    Case 8  'ccAt
                        ' CDate parses cd.time in the current culture. If it fails, the whole
                        ' assignment is skipped and the result stays "Time ".
                        outstr = outstr & "is at " & Global_Utils.ToShortTimeString(CDate(cd.time))
                    Case 9  'ccBefore
                        outstr = outstr & "is before " & Global_Utils.ToShortTimeString(CDate(cd.time))
                    Case 10 'ccAfter 
                        outstr = outstr & "is after " & Global_Utils.ToShortTimeString(CDate(cd.time))
                    Case 11 'ccDay
                        ' The trailing space is part of the returned text.
                        outstr = outstr & "is daytime "
                    Case 12 'ccNight 
                        outstr = outstr & "is nighttime "
                End Select
            Case 1  '''ecDevice = 1     
                ' The device key is "K" followed by dev_ref, and the same lookup is repeated
                ' wherever the device is needed. A missing key makes the statement fail, so the
                ' "Device: " text is not set by this line.
                outstr = "Device: " & Global_Utils.DeviceName(Lists.DeviceListSL(("K" & cd.dev_ref.ToString()))) & " "
                ' A non-empty values list means the device has named values, so the value wording
                ' below is used. Otherwise the plain ON and OFF wording in the Else branch
                ' applies.
                If CType(Lists.DeviceListSL(("K" & cd.dev_ref.ToString())), DeviceClass).values <> "" Then


                    ' Conditions 11, 12 and 13 all read a value, or a "low...high" range, from
                    ' cd.time and all produce the same "is <name>" text. The equals, not-equals
                    ' and range meanings are not told apart in this branch.
                    If cd.condition = 13 Or cd.condition = 11 Or cd.condition = 12 Then ' can be anything on the slider not just the labels
                        If InStr(cd.time, "...") > 0 Then
                            ' For a range such as "10...50", each end is mapped through
                            ' GetNameForValue and the two names are rejoined with "...".
                            tmpTime = Split(cd.time, "...")
                            d = tmpTime(0).Trim
                            t = tmpTime(1).Trim
                            name = GetNameForValue(tmpTime(0), CType(Lists.DeviceListSL(("K" & cd.dev_ref.ToString())), DeviceClass).values) & "..." & _
                            GetNameForValue(tmpTime(1), CType(Lists.DeviceListSL(("K" & cd.dev_ref.ToString())), DeviceClass).values)
                        Else
                            name = GetNameForValue(cd.time.Trim, CType(Lists.DeviceListSL(("K" & cd.dev_ref.ToString())), DeviceClass).values)
                        End If

                        ' A Nothing cond_value1 is replaced with an empty string on the passed
                        ' condition itself so that Trim does not fail. The caller's object
                        ' therefore sees the change.
                        If cd.cond_value1 Is Nothing Then
                            cd.cond_value1 = ""
                        End If
                        ' The check for "any" ignores case and surrounding spaces, and it
                        ' overrides the value name.
                        If cd.cond_value1.Trim.ToLower = "any" Then
                            outstr = outstr & "is Any Value"
                        Else
                            outstr = outstr & "is " & name
                        End If
                    Else
                        ' For the duration conditions the compared value comes from cond_parm1
                        ' rather than cd.time, which here holds the duration instead.
                        name = GetNameForValue(cd.cond_parm1.ToString, CType(Lists.DeviceListSL(("K" & cd.dev_ref.ToString())), DeviceClass).values)
                        ' Condition 14 means "at least" and 15 means "exactly". Any other
                        ' condition gets no verb phrase, but the duration text below is still
                        ' appended.
                        If cd.condition = 14 Then
                            If cd.cond_value1 Is Nothing Then
                                cd.cond_value1 = ""
                            End If
                            If cd.cond_value1.Trim.ToLower = "any" Then
                                outstr = outstr & "has been Any Value for at least "
                            Else
                                outstr = outstr & "has been " & name & " for at least "
                            End If
                        ElseIf cd.condition = 15 Then
                            If cd.cond_value1 Is Nothing Then
                                cd.cond_value1 = ""
                            End If
                            If cd.cond_value1.Trim.ToLower = "any" Then
                                outstr = outstr & "has been Any Value for exactly "
                            Else
                                outstr = outstr & "has been " & name & " for exactly "
                            End If
                        End If

                        ' Duration parsing matches the time branch: "h:mm" or a bare minute count.
                        If InStr(cd.time, ":") Then ' hh:mm
                            tmpTime = Split(cd.time, ":")
                            If Val(tmpTime(0)) = 0 Then
                                outstr = outstr & Val(tmpTime(1)) & " minutes"
                            Else
                                outstr = outstr & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes"
                            End If
                        Else
                            outstr = outstr & cd.time & " minutes"
                        End If
                    End If
                Else
                    ' Devices without a values list are described as on or off. Conditions outside
                    ' 0 to 13 leave only "Device: <name> ".
                    Select Case cd.condition
                        Case 0  ''''''ccIs  = 0
                            outstr = outstr & "is ON"
                        Case 1  '''''''ccIsNot  = 1
                            outstr = outstr & "is OFF"
                        Case 2  ''''''ccIsForExactly  = 2
                            outstr = outstr & "has been ON for exactly "
                            ' "2:15" gives "has been ON for exactly 2 hours and 15 minutes", and
                            ' "0:15" gives "has been ON for exactly 15 minutes".
                            If InStr(cd.time, ":") Then ' hh:mm
                                tmpTime = Split(cd.time, ":")
                                If Val(tmpTime(0)) = 0 Then
                                    outstr = outstr & Val(tmpTime(1)) & " minutes"
                                Else
                                    outstr = outstr & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes"
                                End If
                            Else
                                outstr = outstr & cd.time & " minutes"
                            End If
                        Case 3  '''''''ccIsNotForExactly  = 3
                            outstr = outstr & "has been OFF for exactly "
                            If InStr(cd.time, ":") Then ' hh:mm
                                tmpTime = Split(cd.time, ":")
                                If Val(tmpTime(0)) = 0 Then
                                    outstr = outstr & Val(tmpTime(1)) & " minutes"
                                Else
                                    outstr = outstr & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes"
                                End If
                            Else
                                outstr = outstr & cd.time & " minutes"
                            End If
                        Case 4  '''''''ccToOn  = 4
                            outstr = outstr & "changed to ON"
                        Case 5  '''''''  ccToOff  = 5
                            outstr = outstr & "changed to OFF"
                        Case 6  '''''''  ccToDim  = 6
                            outstr = outstr & "changed to DIM"
                        Case 7  '''''''   ccToBright  = 7
                            outstr = outstr & "changed to BRIGHT"
                        Case 8  '''''''ccIsForAtLeast  = 8
                            outstr = outstr & "has been ON for at least "
                            If InStr(cd.time, ":") Then ' hh:mm
                                tmpTime = Split(cd.time, ":")
                                If Val(tmpTime(0)) = 0 Then
                                    outstr = outstr & Val(tmpTime(1)) & " minutes"
                                Else
                                    outstr = outstr & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes"
                                End If
                            Else
                                outstr = outstr & cd.time & " minutes"
                            End If
                        Case 9  '''''''   ccIsNotForAtLeast  = 9
                            outstr = outstr & "has been OFF for at least "
                            If InStr(cd.time, ":") Then ' hh:mm
                                tmpTime = Split(cd.time, ":")
                                If Val(tmpTime(0)) = 0 Then
                                    outstr = outstr & Val(tmpTime(1)) & " minutes"
                                Else
                                    outstr = outstr & tmpTime(0) & " hours and " & Val(tmpTime(1)) & " minutes"
                                End If
                            Else
                                outstr = outstr & cd.time & " minutes"
                            End If
                        Case 10  ' '''''''    ccToAny  = 10
                            outstr = outstr & "changed to any status"
                        Case 11  '''''''' v3.0.13.0
                            ' For these value conditions cd.time is shown raw, with no name
                            ' lookup, because this device has no values list.
                            outstr = outstr & "value equals " & cd.time
                        Case 12  '''''''' v3.0.13.0
                            outstr = outstr & "value does not equal " & cd.time
                        Case 13  '''''''' v3.0.13.0
                            outstr = outstr & "value is in the range " & cd.time

                    End Select
                End If
            Case 2  ' ecPlugIn = 2 
                '   cd.plugin = plugin name & chr(2) & parameters
                '   cd.cond_value1 contains the event name
                On Error GoTo trap
                ' From here on, errors jump to trap instead of being skipped, so a failing plugin
                ' call is logged.
                If cd.plugin Is Nothing Then cd.plugin = ""
                ' An empty or blank plugin string leaves outstr empty.
                If cd.plugin.Trim = "" Then
                Else
                    ' The text before the first Chr(2) is the plugin name. The full plugin string
                    ' and Save_String are passed on unchanged for the plugin to format.
                    tmpStr = Split(cd.plugin, Chr(2))
                    outstr = gHSPI.ConditionUIFormat(tmpStr(0).Trim, cd.plugin, cd.Save_String)
                End If
                ' Restores skip-on-error for the rest of the function.
                On Error Resume Next
        End Select
        ' A cond_type not handled above returns an empty string.
        FormatCondition = outstr
        Exit Function
trap:
        ' Logs the error number and description through WriteMon. Control then reaches End
        ' Function without going through the assignment above.
        WriteMon("FormatCondition", "Error " & Err.Number & ", " & Err.Description, "")
    End Function
End Module
