' Parses a spoken command that carries an "evref:" token and either queues that event right away
' or works out a future date and time to run it later. The first procedure finds the event,
' rewrites spoken numbers, months and clock times into marker tokens (HR::, MN::, mnth:, day:),
' and reads those markers back with fixed-width Mid calls. It then scans the original words for
' "in N units", day names and AM/PM. The id argument decides which of these results become the
' schedule passed to CreateDelayedVoiceEventAction. A second function resolves a "dvref:" token to
' a device from DeviceListSL.
Option Explicit On

Imports Scheduler.Classes

Partial Module VR_Utilities

    ''' <summary>
    ''' The id selects the mode: 92005 queues the event now, 92002 needs an "in N units" offset,
    ''' 92003 needs a month and day, 92004 needs an hour plus AM/PM and optionally a day word, and
    ''' 92001 takes an hour and minute for today.
    ''' </summary>
    Public Sub VoiceCommandEventComplex(VCommand As String, id As Integer, phrase As String, host As String, Phone_Line As Integer)

        Dim ScheduleTime As Date = Date.MinValue
        Dim ScheduleDay As Date = Date.MinValue
        Dim timout As TimeSpan = New TimeSpan(0, 0, 0)
        Dim days As TimeSpan = New TimeSpan(0, 0, 0)
        Dim TodayTomorrowDate As String = ""
        Dim Minute As Integer = 0
        Dim Hour As Integer
        Dim Meridian As String = ""
        Dim Event_Reference As String = ""
        Dim LowerCommand As String = VCommand.ToLower
        Dim VWord As String
        ' DayNames is indexed 0 to 6 and compared with lowercased words, and later indexed by
        ' Now.DayOfWeek to find today's position.
        Dim DayNames() As String = GetDayNameArray(True, False)
        Dim eve As EventClass = Nothing
        Dim NextDay As Boolean = False
        Dim eventNum As Integer
        Dim a As Integer

        ' Empty rather than Nothing so the string can be passed on to EventEnqueue.
        If host Is Nothing Then host = ""

        Dim varWords() As String = Split(VCommand, " ")
        Try
            ' Only the first "evref:" token counts, because of the Exit For. If no word has that
            ' prefix, eve stays Nothing and eventNum stays 0.
            For a = 0 To UBound(varWords)
                If varWords(a) IsNot Nothing Then
                    If varWords(a).Trim.ToLower.StartsWith("evref:") Then
                        Event_Reference = Replace(varWords(a).Trim.ToLower, "evref:", "")
                        Try
                            ' Val reads leading digits only, so "evref:12x" gives 12. A value too
                            ' large for Int32 throws, and the Catch turns it into 0, which the
                            ' check below rejects.
                            eventNum = Convert.ToInt32(Val(Event_Reference.Trim))
                        Catch
                            eventNum = 0
                        End Try
                        If eventNum < 1 Then
                            WriteMon("Warning", "Did not find event reference in voice command """ & VCommand, "", 0, "HomeSeer", 0, True)
                            Exit Sub
                        End If
                        Try
                            eve = EventManager.GetEvent(eventNum)
                        Catch
                            eve = Nothing
                        End Try
                        If eve Is Nothing Then
                            WriteMon("Warning", "Event reference " & eventNum.ToString & " did not find event in voice command """ & VCommand, "", 0, "HomeSeer", 0, True)
                            Exit Sub
                        End If
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
            WriteMon("Error", "Processing event voice command event reference: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        Try
            ' Uses the current time and the unmodified command. The Select near the end jumps
            ' straight to e1 for this id, so nothing is scheduled on top of this queue call.
            If id = 92005 Then Call Trigger.EventEnqueue(eve, "Voice Run Trigger (" & eve.Name & ")", Now, host, Phone_Line, phrase, False)


        Catch ex As Exception
            WriteMon("Error", "Processing event voice run command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        ' The tokens array is separate from varWords. Rewriting here changes only VCommand; the
        ' relative-offset and day-name scan below still reads the original words.
        Dim tokens() As String = VCommand.Split(New Char() {" "c})

        For a = 0 To tokens.Count - 1
            VWord = tokens(a).ToLower
            Select Case VWord
                Case "one"
                    tokens(a) = "1"
                Case "a.m."
                    ' A previous token that already holds ":" was turned into "HR::h MN::m" by the
                    ' Case Else on the earlier pass, so it is left alone.
                    If Not tokens(a - 1).Contains(":") Then tokens(a - 1) = "HR::" & WordToNumber(tokens(a - 1), False)
                    tokens(a) = "AM"
                Case "p.m."
                    If Not tokens(a - 1).Contains(":") Then tokens(a - 1) = "HR::" & WordToNumber(tokens(a - 1), False)
                    tokens(a) = "PM"
                Case "o'clock"
                    Try
                        ' The Try absorbs the index error when "o'clock" is the first word. The
                        ' word itself is blanked so only the HR:: marker remains.
                        tokens(a - 1) = "HR::" & WordToNumber(tokens(a - 1), False)
                        tokens(a) = ""
                    Catch _err As Exception
                    End Try

                ' Any token spelled like a month is matched, including "may" used as an ordinary
                ' word.
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october",
                     "november", "december"
                    ' The enum value is appended after "mnth:". Only the next two characters are
                    ' read back later, where "+" means next month, "0" means the current month and
                    ' 13 wraps to January.
                    tokens(a) = "mnth:" & CType([Enum].Parse(GetType(eMonth), tokens(a)), eMonth)
                    ' The "day:" marker is written in place of "the" or the word after the month,
                    ' and the consumed words are blanked. For example, in "june the twenty first"
                    ' the words "twenty" and "first" are summed into one day value.
                    If a + 2 < tokens.Count AndAlso tokens(a + 1) = "the" Then
                        If a + 3 < tokens.Count AndAlso IsANumber(tokens(a + 3), True) Then
                            tokens(a + 1) = "day:" & (WordToNumber(tokens(a + 2), False) + WordToNumber(tokens(a + 3), True))
                            tokens(a + 2) = ""
                            tokens(a + 3) = ""
                        Else
                            tokens(a + 1) = "day:" & WordToNumber(tokens(a + 2), True)
                            tokens(a + 2) = ""
                        End If
                    Else
                        If a + 2 < tokens.Count AndAlso IsANumber(tokens(a + 2), True) Then
                            tokens(a + 1) = "day:" & (WordToNumber(tokens(a + 1), False) + WordToNumber(tokens(a + 2), True))
                            tokens(a + 2) = ""
                        ElseIf a + 1 < tokens.Count Then
                            tokens(a + 1) = "day:" & WordToNumber(tokens(a + 1), True)
                        End If
                    End If
                Case Else
                    ' Turns a clock time like "3:45" into "HR::<3> MN::<45>" by splitting on ":"
                    ' and passing each part through WordToNumber. Evref and day markers are
                    ' skipped because they also contain ":".
                    If Not tokens(a).ToUpper.Contains("EVREF") And Not tokens(a).StartsWith("day:") And tokens(a).Contains(":") Then
                        Try
                            Dim st() As String = Split(tokens(a), ":")
                            tokens(a) = "HR::" & WordToNumber(st(0), False) & " MN::" & WordToNumber(st(1), False)
                        Catch _err As Exception
                        End Try
                    End If
            End Select
        Next


        VCommand = String.Join(" ", tokens) 'Now VCommand is tokenized
        ' Blanked tokens leave runs of two or three spaces after the Join, and these are collapsed
        ' so the markers stay single-space separated.
        VCommand = VCommand.Replace("   ", " ")
        VCommand = VCommand.Replace("  ", " ")
        VCommand = VCommand.Trim
        LowerCommand = VCommand.ToLower


        Try
            If id = 92003 Then
                Dim Month As Integer = -1
                Dim MonthDay As Integer = -1
                Dim Year As Integer = DateAndTime.Year(DateAndTime.Now)

                If LowerCommand.Contains("mnth:") Then
                    ' Takes the two characters after "mnth:", for example "6 " or "12", which Val
                    ' then reads as a number.
                    Event_Reference = Mid(VCommand, InStr(LowerCommand, "mnth:") + 5, 2)

                    If Left(Event_Reference, 1) = "+" Then
                        Month = DateAndTime.Month(DateAndTime.Now) + 1
                    End If

                    If Left(Event_Reference, 1) = "0" Then
                        Month = DateAndTime.Month(DateAndTime.Now)
                    End If

                    If Month = -1 Then Month = Convert.ToInt32(Val(Event_Reference.Trim))
                    If Month = -1 Then
                        WriteMon("Warning", "Could not get month from """ & Event_Reference & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                        GoTo e0
                    End If

                    ' Rolls the year so the date is never in the past. For example, on 15 March
                    ' "mnth:2" becomes February of next year, while "mnth:13" becomes January of
                    ' next year.
                    If Month = 13 Then
                        Month = 1
                        Year += 1
                    ElseIf DateAndTime.Month(DateAndTime.Now) > Month Then
                        Year += 1
                    End If
                End If

                If LowerCommand.Contains("day:") Then
                    ' Reads two characters after "day:", so "day:7 at" yields "7 ", which Val
                    ' reads as 7.
                    Event_Reference = Mid(VCommand, InStr(LowerCommand, "day:") + 4, 2)

                    MonthDay = Convert.ToInt32(Val(Event_Reference.Trim))
                    If MonthDay < 1 Or MonthDay > 31 Then
                        WriteMon("Warning", "Could not get day of the month from """ & Event_Reference & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                        GoTo e0
                    End If

                    ' A day already passed in the current month pushes the date a year ahead. For
                    ' example, on 15 March, "march 10" gives next year but "march 20" stays in
                    ' this year.
                    If DateAndTime.Month(DateAndTime.Now) = Month And DateAndTime.Year(DateAndTime.Now) = Year Then
                        If DateAndTime.Now.Day > MonthDay Then
                            Year += 1
                        End If
                    End If

                End If

                ' For example, "february 30" fails here. ScheduleDay then stays MinValue, so the
                ' 92003 check below exits without scheduling.
                If DateTime.DaysInMonth(Year, Month) < MonthDay Then
                    WriteMon("Warning", "There is no day " & MonthDay.ToString & " in the month of " & DateAndTime.MonthName(Month, False) & " of " & Year.ToString, "", 0, "HomeSeer", 0, True)
                    GoTo e0
                End If

                ScheduleDay = New Date(Year, Month, MonthDay)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future month event voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

' The month and day failures above jump here, so the time is still parsed, but the 92003 gate
' later stops the run.
e0:

        'get minute, hour from tokens
        Try

            ' InStr finds only the first marker. Two characters are read, so "MN::05" gives 5 and
            ' "HR::12" gives 12.
            If VCommand.ToLower.Contains("mn::") Then
                Event_Reference = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                Minute = Convert.ToInt32(Val(Event_Reference.Trim))
            End If

            If VCommand.ToLower.Contains("hr::") Then
                Event_Reference = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                Hour = Convert.ToInt32(Val(Event_Reference.Trim))
            End If
        Catch
        End Try


        NextDay = False
        For a = 0 To UBound(varWords)
            Try
                ' If "in" is the last word, the a + 1 index throws, and the empty Catch skips that
                ' word. "in the ..." is excluded so phrases like "in the morning" are not read as
                ' offsets.
                If varWords(a).Trim.ToLower = "in" And varWords(a + 1).Trim.ToLower <> "the" Then
                    If UBound(varWords) < a + 2 Then Continue For
                    ' The unit test uses Contains, but the Select below needs exact words, so
                    ' "second" in the singular never sets a time. For example, "in 10 minutes"
                    ' gives Now plus 10 minutes. A later "in" phrase overwrites an earlier one.
                    If IsANumber(varWords(a + 1).Trim, False) And (varWords(a + 2).ToLower.Contains("seconds") Or varWords(a + 2).ToLower.Contains("minute") Or varWords(a + 2).ToLower.Contains("hour") Or varWords(a + 2).ToLower.Contains("day")) Then
                        varWords(a + 1) = WordToNumber(varWords(a + 1), False)

                        Dim it As Integer = Convert.ToInt32(Val(varWords(a + 1).Trim))
                        If it < 1 Then
                            Continue For
                        End If

                        Select Case varWords(a + 2).Trim.ToLower
                            Case "seconds"
                                timout = New TimeSpan(0, 0, it)
                                ScheduleTime = Now.Add(timout)
                            Case "minutes", "minute"
                                timout = New TimeSpan(0, it, 0)
                                ScheduleTime = Now.Add(timout)
                            Case "hours", "hour"
                                timout = New TimeSpan(it, 0, 0)
                                ScheduleTime = Now.Add(timout)
                            Case "days", "day"
                                timout = New TimeSpan(it, 0, 0, 0)
                                ScheduleTime = Now.Add(timout)
                            Case Else
                                Continue For
                        End Select

                    End If
                End If

            Catch
            End Try

            Select Case varWords(a).Trim.ToLower
                Case "today", "tomorrow"
                    TodayTomorrowDate = varWords(a).Trim.ToLower
                ' The last day word in the command wins. "next" directly before a weekday sets
                ' NextDay.
                Case DayNames(0), DayNames(1), DayNames(2), DayNames(3), DayNames(4), DayNames(5), DayNames(6)
                    TodayTomorrowDate = varWords(a).Trim.ToLower
                    If a > 0 AndAlso varWords(a - 1).Trim.ToLower = "next" Then NextDay = True
                ' Meridian comes from the original words, which still hold "a.m."/"p.m." because
                ' only the tokens copy was rewritten.
                Case "am", "a.m."
                    Meridian = "AM"
                Case "pm", "p.m."
                    Meridian = "PM"
            End Select

        Next

        Dim days1 As TimeSpan = New TimeSpan(0, 0, 0)
        Dim doNow As Boolean = False

        Try
            If id = 92004 Then
                ' A time without AM/PM, or with hour 0, ends the call silently for this mode.
                If Meridian = "" Or Hour = 0 Then Exit Sub
                If TodayTomorrowDate.Trim = "" Then
                    doNow = True
                    TodayTomorrowDate = "today"
                End If

                ' Builds text like " 7:05 PM" with the minute zero-padded. It is appended to a
                ' long date string from the same culture so that Date.Parse can read the two back
                ' together.
                Dim theTime As String = " " & Hour.ToString & ":" & IIf(Len(Minute.ToString) = 1, "0" & Minute.ToString, Minute.ToString) & " " & Meridian.ToUpper
                If TodayTomorrowDate = "today" Then
                    ScheduleTime = Date.Parse(Now.ToLongDateString & theTime)
                    ' Only when no day word was spoken does a time already past today move to
                    ' tomorrow. An explicit "today" keeps the past time.
                    If doNow AndAlso ScheduleTime < Now Then
                        days1 = New TimeSpan(1, 0, 0, 0)
                        ScheduleTime = Date.Parse(Now.Add(days1).ToLongDateString & theTime)
                    End If
                ElseIf TodayTomorrowDate = "tomorrow" Then
                    days1 = New TimeSpan(1, 0, 0, 0)
                    ScheduleTime = Date.Parse(Now.Add(days1).ToLongDateString & theTime)
                Else
                    Dim dow As Integer
                    Dim i As Integer
                    For i = 0 To 6
                        If DayNames(Now.DayOfWeek) = DayNames(i) Then
                            dow = i
                            Exit For
                        End If
                    Next

                    ' Counting starts at the day after today. For example, if today is Wednesday
                    ' (index 3) and the word is "friday", i starts at 4 with i1 = 1 and stops at 5
                    ' with i1 = 2. Naming today's weekday wraps around to 7 days ahead.
                    Dim i1 As Integer = 1
                    i = CInt(dow + 1)
                    If i > 6 Then i = 0
                    While Not DayNames(i) = TodayTomorrowDate
                        i1 += 1
                        i += 1
                        If i > 6 Then i = 0
                    End While
                    If i1 = 0 And NextDay = True Then
                        i1 = 7
                    End If

                    days1 = New TimeSpan(i1, 0, 0, 0)
                    ScheduleTime = Date.Parse(Now.Add(days1).ToLongDateString & theTime)
                End If

            End If

        Catch ex As Exception
            WriteMon("Error", "Processing future day event voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        Try
            ' Uses today's date with the parsed hour and minute. If no AM/PM was heard, the time
            ' text is parsed without one.
            If id = 92001 Or id = 92003 Then ScheduleTime = Date.Parse(Now.ToLongDateString & " " & Hour.ToString & ":" & IIf(Len(Minute.ToString) = 1, "0" & Minute.ToString, Minute.ToString) & " " & Meridian.ToUpper)

        Catch ex As Exception
            WriteMon("Error", "Processing future time event voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try


        Select Case id
            Case 92001
                ' Modes 92001 and 92002 need a time set earlier, and 92003 needs a valid month
                ' day. Otherwise the command is dropped without scheduling.
                If ScheduleTime = Date.MinValue Then Exit Sub
            Case 92002
                If ScheduleTime = Date.MinValue Then Exit Sub
            Case 92003
                If ScheduleDay = Date.MinValue Then Exit Sub
            Case 92004
                If ScheduleTime = Date.MinValue Then GoTo e1

            Case 92005
                'already did trigger voice with new signature, other type of call, above
                GoTo e1
        End Select


        ' A missing time falls back to the current time of day.
        If ScheduleTime = Date.MinValue Then
            ScheduleTime = Now
        End If
        ' Merges the chosen calendar day with the time of day, so a 92003 request runs on that
        ' date at the parsed hour.
        If ScheduleDay <> Date.MinValue Then
            ScheduleTime = Date.Parse(ScheduleDay.ToLongDateString & " " & ScheduleTime.ToLongTimeString)
        End If

        Try
            If ScheduleTime > Date.MinValue Then
                ' Only eventNum is passed. The event object looked up above is used only for the
                ' immediate 92005 queue.
                CreateDelayedVoiceEventAction(ScheduleTime, eventNum)
            End If

        Catch ex As Exception
            WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

e1:
    End Sub

    ''' <summary>
    ''' Mirrors the event lookup: the first "dvref:" token is parsed with Val and looked up in
    ''' DeviceListSL. A missing, non-positive or unknown reference logs a warning and returns
    ''' Nothing.
    ''' </summary>
    Public Function VoiceCommandGetDevice(VCommand As String, id As Integer, phrase As String) As DeviceClass

        'Returns a single device based on "dvref:" include in the voice command

        Dim Device_Reference As String = ""
        Dim varWords() As String
        Dim result As Integer

        varWords = Split(VCommand, " ")
        Dim dev As DeviceClass = Nothing

        Try
            For a As Integer = 0 To UBound(varWords)
                If varWords(a) IsNot Nothing AndAlso varWords(a).Trim.ToLower.StartsWith("dvref:") Then
                    Device_Reference = Replace(varWords(a).Trim.ToLower, "dvref:", "")
                    Try
                        result = Convert.ToInt32(Val(Device_Reference.Trim))
                    Catch ex As Exception
                        result = 0
                    End Try
                    If result < 1 Then
                        WriteMon("Warning", "Did not find device reference in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True)
                        Return Nothing
                    End If
                    Try
                        ' Device keys carry a "K" prefix, so "dvref:42" looks up "K42". Any
                        ' exception from the lookup is treated as not found.
                        dev = DeviceListSL("K" & result.ToString)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        WriteMon("Warning", "Device reference " & result.ToString & " did not find device in voice command """ & VCommand & """", "", 0, "HomeSeer", 0, True)
                        Return Nothing
                    End If
                    Exit For
                End If
            Next

        Catch ex As Exception
            WriteMon("Error", "Processing device voice command device reference: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        If dev Is Nothing Then Return Nothing

        Return dev

    End Function

End Module
