' Turns a spoken reminder command into a scheduled reminder. VoiceCommandReminder first pulls out
' the reminder text and an optional person from an "IND:" token. It then rewrites time, month and
' day words into tagged tokens ("HR::", "MN::", "mnth:", "day:") and reads them back. It combines
' them with a relative delay ("in 5 minutes"), day words and weekday names into one absolute Date,
' which goes to CreateDelayedVoiceRemindAction. VoiceCommandGetReminderText repeats only the text
' extraction and returns it, so keyword handling changed in one must be matched in the other.
Imports System.Management
Imports HomeSeerAPI

Partial Module VR_Utilities

    ''' <summary>
    ''' Works in four passes over the same command: text and person extraction, token rewriting,
    ''' date/time reading, then day resolution and scheduling. Failures in each pass are logged
    ''' through WriteMon. Only a missing reminder text or an unresolved person ends the method
    ''' early.
    ''' </summary>
    Public Sub VoiceCommandReminder(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "")
        '** Process reminder voice commands (e.g. "remind me that {reminder}" / "reminder in {time} that {reminder}" / "create reminder in {time} that {reminder}")

        Dim VR_AbsoluteTime As Date = Date.MinValue
        ' Stays Date.MinValue unless both a month and a valid day of month are parsed; the test
        ' above the date merge relies on that.
        Dim VR_DayMonth As Date = Date.MinValue
        Dim VR_DelayTime As TimeSpan = New TimeSpan(0, 0, 0)
        Dim VR_RelativeTime As New TimeSpan(0, 0, 0)
        ' Matched against lower-cased words and indexed by Now.DayOfWeek when counting days ahead.
        Dim Weekdays() As String = GetDayNameArray(True, False)
        Dim VR_ReminderDay As String = ""
        Dim VR_ReminderMin As Integer = 0
        Dim VR_ReminderHours As Integer
        Dim VR_AMPM As String = ""
        Dim VR_ComponentString As String = ""
        Dim VR_Phrase_Low As String = VCommand.ToLower
        Dim VR_Phrase_Pos As Integer
        Dim VR_ExtractedPhrase As String = ""
        Dim VR_ReminderPerson As String
        Dim VR_Reminder_Person As Reminder_People = Nothing
        Dim VR_ReminderIndividual As Boolean = False
        Dim VR_IndividualIndex As Integer
        Dim VR_NextWeekdayFound As Boolean = False

        ' Split the command into words and isolate the reminder by looking for 'reminder' or 'remind me' keywords
        Dim VR_WordArray As String() = Split(VCommand, " ")
        Try
            ' Every "IND:" token is handled, so when several appear the last one sets the person
            ' and the text.
            For i = 0 To UBound(VR_WordArray) 'Search for the person before the reminder

                If VR_WordArray(i) Is Nothing Then VR_WordArray(i) = ""
                If VR_WordArray(i).Trim.ToUpper.StartsWith("IND:") Then 'Remove any reminder person
                    VR_ReminderIndividual = True
                    ' Mid from 5 drops the four characters "IND:", so "IND:3" gives "3".
                    VR_ReminderPerson = Mid(VR_WordArray(i).Trim, 5)
                    VR_Phrase_Pos = InStr(VCommand, VR_WordArray(i).Trim)
                    ' The text is everything after the token, including any time words, e.g.
                    ' "IND:3 take pills at 5 pm" gives "take pills at 5 pm".
                    VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + Len(VR_WordArray(i).Trim)).Trim
                    ' Val reads leading digits only; a non-numeric label gives index 0.
                    VR_IndividualIndex = CInt(Val(VR_ReminderPerson.Trim))
                    Try
                        ' A failed lookup leaves the person Nothing, which stops the method with a
                        ' warning below.
                        VR_Reminder_Person = gReminders.GetByIndex(VR_IndividualIndex)
                    Catch ex As Exception
                        VR_Reminder_Person = Nothing
                    End Try
                End If
            Next

            If VR_ReminderIndividual = False Then
                VR_Phrase_Pos = InStr(VR_Phrase_Low, "reminder")
                If VR_Phrase_Pos Then
                    ' InStr is 1-based, and +9 skips the eight letters of "reminder" plus the
                    ' following space. In "set reminder to call", "reminder" is at 5, so Mid from
                    ' 14 gives "to call".
                    VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + 9)
                Else
                    VR_Phrase_Pos = InStr(VR_Phrase_Low, "remind me")
                    If VR_Phrase_Pos Then
                        ' "remind me" is nine characters, so +10 also skips the space after it.
                        VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + 10)
                    End If
                End If
            End If

            ' With neither keyword nor "IND:" token the text is empty and nothing is scheduled.
            If VR_ExtractedPhrase.Trim = "" Then
                WriteMon("Warning", "Could not get reminder from """ & VCommand, "", 0, "HomeSeer", 0, True)
                Return
            End If

            If VR_ReminderIndividual = True And VR_Reminder_Person Is Nothing Then
                WriteMon("Warning", "Could not get reminder person label from """ & VCommand, "", 0, "HomeSeer", 0, True)
                Return
            End If
            ' Starting construction of output
            VR_ExtractedPhrase = VR_ExtractedPhrase.Trim
            ' One leading "to " is removed, then one leading "that ", so "to call" becomes "call"
            ' and "that the oven is on" becomes "the oven is on".
            If VR_ExtractedPhrase.ToLower.StartsWith("to ") Then VR_ExtractedPhrase = Mid(VR_ExtractedPhrase, 4)
            If VR_ExtractedPhrase.ToLower.StartsWith("that ") Then VR_ExtractedPhrase = Mid(VR_ExtractedPhrase, 6)
        Catch ex As Exception
            ' An exception here is only logged; the time parsing below still runs.
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        '***** Retrieve time and day information from the voice command
        Dim CommandWords() As String = VCommand.Split(" "c)

        ' Index of the last word; the month branch checks i+1 to i+3 against it before looking
        ' ahead.
        Dim NoOfElements As Integer = CommandWords.Count - 1
        For i = 0 To NoOfElements
            Select Case CommandWords(i).ToLower
                Case "one" : CommandWords(i) = "1"
                Case "a.m.", "am"
                    ' The previous word was already visited in this loop, so a "7:30" there is
                    ' already "HR::7 MN::30" and contains ":", which keeps it from being tagged
                    ' again.
                    If Not CommandWords(i - 1).Contains(":") Then CommandWords(i - 1) = "HR::" & WordToNumber(CommandWords(i - 1), False)
                    CommandWords(i) = "AM"
                Case "p.m.", "pm"
                    If Not CommandWords(i - 1).Contains(":") Then CommandWords(i - 1) = "HR::" & WordToNumber(CommandWords(i - 1), False)
                    CommandWords(i) = "PM"
                Case "o'clock"
                    Try
                        ' Errors, such as "o'clock" as the first word, are swallowed and the words
                        ' are left as they were.
                        CommandWords(i - 1) = "HR::" & WordToNumber(CommandWords(i - 1), False)
                        CommandWords(i) = ""
                    Catch ex As Exception
                    End Try
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                    ' The month word becomes "mnth:" plus the numeric value of the matching eMonth
                    ' member.
                    CommandWords(i) = "mnth:" & CInt(DirectCast([Enum].Parse(GetType(eMonth), CommandWords(i)), eMonth))
                    ' Handles "march the twenty first": the "the" slot is overwritten with the day
                    ' tag and the used words are blanked.
                    If i + 2 <= NoOfElements AndAlso CommandWords(i + 1) = "the" Then
                        If i + 3 <= NoOfElements AndAlso IsANumber(CommandWords(i + 3), True) Then
                            ' When two number words follow, their WordToNumber values are added;
                            ' if they yield 20 and 1 the tag reads "day:21".
                            CommandWords(i + 1) = "day:" & (WordToNumber(CommandWords(i + 2), False) + WordToNumber(CommandWords(i + 3), True))
                            CommandWords(i + 2) = ""
                            CommandWords(i + 3) = ""
                        Else
                            CommandWords(i + 1) = "day:" & WordToNumber(CommandWords(i + 2), True)
                            CommandWords(i + 2) = ""
                        End If
                    Else
                        ' Same day parsing without "the", e.g. "march fifth", where the word right
                        ' after the month becomes the day tag.
                        If i + 2 <= NoOfElements AndAlso IsANumber(CommandWords(i + 2), True) Then
                            CommandWords(i + 1) = "day:" & (WordToNumber(CommandWords(i + 1), False) + WordToNumber(CommandWords(i + 2), True))
                            CommandWords(i + 2) = ""
                        ElseIf i + 1 <= NoOfElements Then
                            CommandWords(i + 1) = "day:" & WordToNumber(CommandWords(i + 1), True)
                        End If
                    End If
                Case Else
                    'Change any "10:15" into "HR::10 MN::15" to make the parsing simpler
                    If CommandWords(i).Contains(":") AndAlso Not (CommandWords(i).Contains("IND:") Or CommandWords(i).Contains("day:") Or CommandWords(i).Contains("mnth:")) Then
                        Try
                            Dim hrmn() As String = Split(CommandWords(i), ":")
                            ' "10:15" becomes "HR::" and "MN::" followed by the values of "10" and
                            ' "15". The embedded space turns one element into two words after the
                            ' join.
                            CommandWords(i) = "HR::" & WordToNumber(hrmn(0), False) & " MN::" & WordToNumber(hrmn(1), False)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
        Next
        ' Blanked elements leave runs of spaces; the two replaces below shrink runs of up to four
        ' spaces to one.
        VCommand = String.Join(" ", CommandWords)
        VCommand = VCommand.Replace("   ", " ") 'No more than one space at a time
        VCommand = VCommand.Replace("  ", " ") 'No more than one space at a time
        VCommand = VCommand.Trim

        ' Tag searches below run on this lower-cased copy, which is why "HR::" is found as "hr::".
        VR_Phrase_Low = VCommand.ToLower

        'Now get future month and day of the month if any
        Try
            ' -1 marks "not given"; both month and day must be set before a date is built.
            Dim VR_ReminderMonth As Integer = -1
            Dim VR_ReminderDayOfMonth As Integer = -1
            Dim VR_ReminderYear As Integer = Year(Now)
            If VR_Phrase_Low.Contains("mnth:") Then
                ' Only the two characters after the tag are read, so "mnth:3 day:5" gives "3 ",
                ' which Trim and Val turn into 3.
                VR_ComponentString = Mid(VCommand, InStr(VR_Phrase_Low, "mnth:") + 5, 2)
                If Left(VR_ComponentString, 1) = "+" Then VR_ReminderMonth = Month(Now()) + 1 'Month modifier: add a month
                If VR_ReminderMonth = 13 Then
                    VR_ReminderMonth = 1
                    VR_ReminderYear += 1
                End If
                If Left(VR_ComponentString, 1) = "0" Then VR_ReminderMonth = Month(Now()) 'Month modifier: Now
                If VR_ReminderMonth = -1 Then 'check that all the above modifiers were not present
                    VR_ReminderMonth = CInt(Val(VR_ComponentString.Trim))
                    ' A month earlier than the current one rolls to next year, e.g. asking for
                    ' March in November. The current month stays this year, and the day check
                    ' below decides.
                    If Month(Now()) > VR_ReminderMonth Then VR_ReminderYear += 1
                End If
                If VR_ReminderMonth = -1 Then
                    WriteMon("Warning", "Could not get month from """ & VR_ComponentString & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                    Exit Try
                End If
            End If

            If VR_Phrase_Low.Contains("day:") Then
                VR_ComponentString = Mid(VCommand, InStr(VR_Phrase_Low, "day:") + 4, 2)
                VR_ReminderDayOfMonth = CInt(Val(VR_ComponentString.Trim))
                If VR_ReminderDayOfMonth < 1 Or VR_ReminderDayOfMonth > 31 Then
                    WriteMon("Warning", "Could not get day of the month from """ & VR_ComponentString & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                    Exit Try
                End If
                ' Within the current month, a day already past moves to next year, e.g. "may 10"
                ' said on 20 May.
                If Month(Now()) = VR_ReminderMonth And Year(Now()) = VR_ReminderYear And Now.Day > VR_ReminderDayOfMonth Then VR_ReminderYear += 1 'Check for future year item
            End If
            ' A month without a day, or a day without a month, leaves the reminder undated.
            If VR_ReminderMonth = -1 Or VR_ReminderDayOfMonth = -1 Then Exit Try
            ' Rejects impossible dates such as "february 30" before the Date constructor can
            ' throw.
            If Date.DaysInMonth(VR_ReminderYear, VR_ReminderMonth) < VR_ReminderDayOfMonth Then
                WriteMon("Warning", "There is no day " & VR_ReminderDayOfMonth.ToString() & " in the month of " & MonthName(VR_ReminderMonth) & " of " & VR_ReminderYear.ToString(), "", 0, "HomeSeer", 0, True)
                Exit Try
            End If
            VR_DayMonth = New Date(VR_ReminderYear, VR_ReminderMonth, VR_ReminderDayOfMonth)

        Catch ex As Exception
            WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try
        Try
            If VCommand.ToLower.Contains("mn::") Then
                ' Reads the two characters after the first "mn::" only. Hours stay 0 when no
                ' "hr::" tag exists.
                VR_ComponentString = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                VR_ReminderMin = CInt(Val(VR_ComponentString.Trim))
            End If
            If VCommand.ToLower.Contains("hr::") Then
                VR_ComponentString = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                VR_ReminderHours = CInt(Val(VR_ComponentString.Trim))
            End If
        Catch ex As Exception
        End Try

        ' Check to see if the command contains any day of the week or Tomorrow and retrieve it
        VR_NextWeekdayFound = False
        ' Walks the original split words, not the rewritten ones, so numbers must be digits and
        ' "a.m."/"p.m." still have their dots.
        For i = 0 To UBound(VR_WordArray)

            ' 1) Look for a time period delay - "in {x} {seconds|minutes|hours|days}"
            Try
                ' When "in" is the last word, reading i+1 throws; the empty Catch swallows it and
                ' the day check below still runs for that word.
                If VR_WordArray(i).Trim.ToLower = "in" And VR_WordArray(i + 1).Trim.ToLower <> "the" Then
                    If UBound(VR_WordArray) < i + 2 Then Continue For ' Stops "in hour" from being processed as "in 0 hours", "in minute" from being processed as "in 0 minutes", etc
                    ' Contains lets words such as "minutes," through, but the Select below needs
                    ' an exact unit word and skips anything else.
                    If IsNumeric(VR_WordArray(i + 1).Trim) And _
                        (VR_WordArray(i + 2).ToLower.Contains("seconds") Or _
                         VR_WordArray(i + 2).ToLower.Contains("minute") Or _
                         VR_WordArray(i + 2).ToLower.Contains("hour") Or _
                         VR_WordArray(i + 2).ToLower.Contains("day")) Then
                        Dim VR_ComponentInt As Integer = CInt(Val(VR_WordArray(i + 1).Trim))
                        If VR_ComponentInt < 1 Then Continue For

                        Select Case VR_WordArray(i + 2).Trim.ToLower
                            Case "seconds"
                                VR_DelayTime = New TimeSpan(0, 0, VR_ComponentInt)
                                ' The delay is measured from Now at parse time. A later "tomorrow"
                                ' or weekday word still shifts this result by whole days.
                                VR_AbsoluteTime = Now.Add(VR_DelayTime)
                            Case "minutes", "minute"
                                VR_DelayTime = New TimeSpan(0, VR_ComponentInt, 0)
                                VR_AbsoluteTime = Now.Add(VR_DelayTime)
                            Case "hours", "hour"
                                VR_DelayTime = New TimeSpan(VR_ComponentInt, 0, 0)
                                VR_AbsoluteTime = Now.Add(VR_DelayTime)
                            Case "days", "day"
                                VR_DelayTime = New TimeSpan(VR_ComponentInt, 0, 0, 0)
                                VR_AbsoluteTime = Now.Add(VR_DelayTime)
                            Case Else
                                Continue For
                        End Select
                    End If
                End If
            Catch ex As Exception
            End Try

            ' 2) Look for a day
            Select Case VR_WordArray(i).Trim.ToLower
                Case "today", "tomorrow"
                    VR_ReminderDay = VR_WordArray(i).Trim.ToLower
                Case Weekdays(0), Weekdays(1), Weekdays(2), Weekdays(3), Weekdays(4), Weekdays(5), Weekdays(6)
                    VR_ReminderDay = VR_WordArray(i).Trim.ToLower
                    ' Records "next friday" style wording.
                    If i > 0 AndAlso VR_WordArray(i - 1).Trim.ToLower = "next" Then VR_NextWeekdayFound = True
                ' The spellings "am"/"pm" and "a.m."/"p.m." in the original words are recorded here.
                Case "am", "pm", "a.m.", "p.m."
                    ' "a.m." becomes "am"; it is upper-cased when the time string is built.
                    VR_AMPM = VR_WordArray(i).Trim.ToLower.Replace(".", "")
            End Select
        Next

        ' 3) Set up the reminder time and date strings and calculate time difference
        Dim VR_TimeString As String = ""
        Try
            ' A delay found above takes priority; otherwise the clock time is built from the hour
            ' and minute tags.
            If VR_AbsoluteTime = Date.MinValue Then
                ' Hours 7, minutes 5 and "pm" give " 7:05 PM", parsed onto today's date. Without
                ' an hour tag the hour is 0.
                VR_TimeString = " " & VR_ReminderHours.ToString & ":" & IIf(Len(VR_ReminderMin.ToString) = 1, "0" & VR_ReminderMin.ToString, VR_ReminderMin.ToString) & " " & VR_AMPM.ToUpper
                VR_AbsoluteTime = Date.Parse(Now.ToLongDateString & VR_TimeString)
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future time reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        Try
            ' With no day word the reminder is for today.
            If VR_ReminderDay.Trim = "" Then VR_ReminderDay = "today"
            If VR_ReminderDay <> "today" Then
                If VR_ReminderDay = "tomorrow" Then
                    VR_AbsoluteTime = DateAdd(DateInterval.Day, 1, VR_AbsoluteTime)
                Else
                    Dim NowDay As Integer
                    'Get the current day of week index
                    For NowDay = 0 To 6
                        If Weekdays(Now.DayOfWeek) = Weekdays(NowDay) Then Exit For
                    Next
                    ' Counting starts at tomorrow, so the result is 1 to 7 and today's weekday
                    ' name gives 7. From Wednesday, "friday" gives 2.
                    Dim DaysAfter As Integer = 1
                    Dim Nowindex = NowDay + 1
                    If Nowindex > 6 Then Nowindex = 0
                    Do
                        If Weekdays(Nowindex) = VR_ReminderDay Then
                            Exit Do
                        End If
                        DaysAfter += 1
                        Nowindex += 1
                        If Nowindex > 6 Then Nowindex = 0
                    Loop
                    If DaysAfter = 0 And VR_NextWeekdayFound = True Then DaysAfter = 7
                    Dim DayDifference As New TimeSpan(DaysAfter, 0, 0, 0)
                    ' Adds whole days, keeping the time of day already set.
                    VR_AbsoluteTime = DateAdd(DateInterval.Day, DaysAfter, VR_AbsoluteTime)
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing future day reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

        ' A clock time already gone today moves to tomorrow: "at 7 am" said at 9 am fires at 7 am
        ' the next day.
        If VR_AbsoluteTime < Now() Then 'the time has already passed so set it for tomorrow
            VR_AbsoluteTime = DateAdd(DateInterval.Day, 1, VR_AbsoluteTime)
        End If

        'Add the day month part to the Time
        If VR_DayMonth <> Nothing Then 'This should be a dated reminder
            ' Nothing for a Date equals Date.MinValue, so this runs only when a month and day were
            ' built. It replaces the date part and keeps the time of day, so the day shifts made
            ' above are dropped.
            VR_AbsoluteTime = Date.Parse(VR_DayMonth.ToLongDateString & " " & VR_AbsoluteTime.ToLongTimeString) 'Set the requested day/month if any
        End If

        '4) Create the delayed reminder action
        Try
            ' MinValue is left only if building the time failed, and then nothing is scheduled.
            If VR_AbsoluteTime > Date.MinValue Then
                ' The person is Nothing for reminders without an "IND:" token.
                CreateDelayedVoiceRemindAction(VR_AbsoluteTime, VR_ExtractedPhrase, VR_Reminder_Person)
            End If
        Catch ex As Exception
            WriteMon("Error", "Executing future period reminder voice command: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the same text VoiceCommandReminder schedules, but never looks up the person, so an
    ''' unknown "IND:" label still yields text. Returns "" when no keyword or token is found or
    ''' extraction throws.
    ''' </summary>
    Public Function VoiceCommandGetReminderText(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String) As String

        ' Get the Reminder text from it

        'Reminder Syntax remind me {Phrase}
        'This function extracts the reminder text
        'VoiceCommandReminder processes the time specifiers and creates the reminder

        Dim VR_Phrase_Low As String = VCommand.ToLower
        Dim VR_Phrase_Pos As Integer
        Dim VR_ExtractedPhrase As String = ""

        Dim VR_WordArray As String() = Split(VCommand, " ")
        Dim VR_ReminderPerson As String
        Dim VR_ReminderIndividual As Boolean = False

        Try
            ' As in VoiceCommandReminder, the last "IND:" token wins and the text is everything
            ' after it.
            For i = 0 To UBound(VR_WordArray)
                If VR_WordArray(i) Is Nothing Then VR_WordArray(i) = ""
                If VR_WordArray(i).Trim.ToUpper.StartsWith("IND:") Then
                    VR_ReminderIndividual = True
                    VR_ReminderPerson = Mid(VR_WordArray(i).Trim, 5)
                    VR_Phrase_Pos = InStr(VCommand, VR_WordArray(i).Trim)
                    VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + Len(VR_WordArray(i).Trim)).Trim
                End If
            Next
            If VR_ReminderIndividual = False Then
                VR_Phrase_Pos = InStr(VR_Phrase_Low, "reminder")
                If VR_Phrase_Pos Then
                    ' +9 skips "reminder" and its following space.
                    VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + 9)
                Else
                    VR_Phrase_Pos = InStr(VR_Phrase_Low, "remind me")
                    If VR_Phrase_Pos Then
                        ' +10 skips "remind me" and its following space.
                        VR_ExtractedPhrase = Mid(VCommand, VR_Phrase_Pos + 10)
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Processing reminder voice command reminder text: " & ex.Message & " at " & Erl().ToString, "", 0, "HomeSeer", 0, True)
            ' An empty result on failure keeps callers from receiving partial text.
            Return ""
        End Try
        VR_ExtractedPhrase = VR_ExtractedPhrase.Trim
        ' Strips one leading "to " and then one leading "that ", in the same order as in
        ' VoiceCommandReminder.
        If VR_ExtractedPhrase.ToLower.StartsWith("to ") Then VR_ExtractedPhrase = Mid(VR_ExtractedPhrase, 4)
        If VR_ExtractedPhrase.ToLower.StartsWith("that ") Then VR_ExtractedPhrase = Mid(VR_ExtractedPhrase, 6)
        Return VR_ExtractedPhrase

    End Function

End Module
