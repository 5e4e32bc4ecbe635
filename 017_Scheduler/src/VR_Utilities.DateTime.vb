' Parses a spoken command into a device instruction plus optional start and end times.
' Build_Start_And_End_Data splits the command on spaces. It treats the words before the first
' device verb as a start phrase and the first "for" or "until" onward as an end phrase. It then
' records the pieces on the speech response and returns a DateTimeClass, or Nothing when no date
' came out. ProcessDate walks calendar words and hands clock and duration words to ProcessTime,
' and both read spoken numbers and ordinals through IsANumber, WordToNumber and
' ConvertDateToNumber. Weekdays and clock times already past are resolved against Now, and an
' unset Date (Nothing, i.e. Date.MinValue) serves as the "not given" marker throughout.
Partial Module VR_Utilities
#Region "Date and Time-Related Functions"
    ''' <summary>
    ''' Worked trace: "tomorrow at 5 p.m. turn on the lights for 2 hours" has "turn" at index 4, so
    ''' words 0–3 give tomorrow at 5:00 PM. "for 2 hours" adds two hours to that, and the command
    ''' phrase left over is "turn on the lights".
    ''' </summary>
    Private Function Build_Start_And_End_Data(VCommand As String) As DateTimeClass
        Dim parts() As String 'the split phrase
        Dim oDateTime As DateTimeClass = Nothing 'the parsed phrase of command modifiers
        Dim x As Integer = 0
        ' Stays -1 when no device verb is found; otherwise it holds the index of the word before
        ' the verb, which is also the last index of the start phrase.
        Dim FoundFirstDateTimeChangeWord As Integer = -1
        Dim StartingCommandPhraseIndex As Integer = -1
        Dim StartingDate As Date = Nothing
        Dim EndingDate As Date = Nothing
        Dim CommandForWordPart As String = ""
        Dim CommandResponse As SpeechResponse
        Dim isRecurring As Boolean = False

        CommandResponse = gSpeech.ResponseObject

        parts = Split(VCommand, " ")

        'Locate the boundrary from when a device command starts to the lead-in phrases
        For x = 0 To parts.GetUpperBound(0)
            Select Case parts(x)
                Case "cancel", "turn", "open", "close", "shut", "lock", "unlock", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"
                    ' A verb at index 4 stores 3, so the start phrase covers words 0 to 3.
                    FoundFirstDateTimeChangeWord = x - 1

                    Exit For
            End Select
        Next

        ' The start phrase is parsed only when at least two words precede the verb; a verb at
        ' index 0 or 1 leaves StartingDate unset. StartingDate goes in as Nothing, so ProcessDate
        ' starts from Date.MinValue.
        If FoundFirstDateTimeChangeWord > 0 Then
            StartingDate = ProcessDate(parts, StartingDate, 0, FoundFirstDateTimeChangeWord, isRecurring)
        End If

        'Start parsing the full command after the first regonized command modifier
        'Even though hours and minutes can be handled together in the utility countup routine, the timer is better suited when they are separated for audio feedback
        'Note, as devices may have names that contain date-related text (day, month, week, hour, second, etc.) and time words (on, at, for, until), device modifiers need to be found first

        For x = FoundFirstDateTimeChangeWord + 1 To parts.GetUpperBound(0)
            ' The search starts at the verb, or at word 0 when no verb was found, so a "for"
            ' inside the start phrase is never taken as the end phrase.
            Select Case parts(x)
                Case "for", "until"
                    ' "for" takes a duration added by ProcessTime, while "until" takes a calendar
                    ' phrase read by ProcessDate. Both scan from this keyword to the last word and
                    ' use Now as the base when no start date was parsed.
                    If parts(x) = "for" Then
                        If StartingDate = Nothing Then
                            EndingDate = ProcessTime(parts, Now, x, parts.GetUpperBound(0))
                        Else
                            EndingDate = ProcessTime(parts, StartingDate, x, parts.GetUpperBound(0))
                        End If
                    Else 'until
                        If StartingDate = Nothing Then
                            EndingDate = ProcessDate(parts, Now, x, parts.GetUpperBound(0), isRecurring)
                        Else
                            EndingDate = ProcessDate(parts, StartingDate, x, parts.GetUpperBound(0), isRecurring)
                        End If
                    End If
                    StartingCommandPhraseIndex = x 'adjust the starting point for the end phrase to the for/until index
                    Exit For 'only first instance of for or until is tracked.
            End Select
        Next

        ' Nothing for a Date is Date.MinValue, so these comparisons test whether each date was
        ' actually derived.
        If StartingDate <> Nothing Or EndingDate <> Nothing Then
            oDateTime = New DateTimeClass

            oDateTime.IsRecurring = isRecurring
            If StartingDate <> Nothing Then
                CommandForWordPart = ""
                ' The start phrase is rebuilt from word 0 through the word before the verb, joined
                ' with single spaces.
                For x = 0 To FoundFirstDateTimeChangeWord
                    CommandForWordPart &= parts(x) & " "
                Next
                oDateTime.StartingPhrase = CommandForWordPart.Trim
                oDateTime.StartingValue = StartingDate
            End If
            If EndingDate <> Nothing Then
                CommandForWordPart = ""

                ' The end phrase runs from the for/until keyword through the last word.
                For x = StartingCommandPhraseIndex To parts.GetUpperBound(0)
                    CommandForWordPart &= parts(x) & " "
                Next
                oDateTime.EndingPhrase = CommandForWordPart.Trim
                oDateTime.EndingValue = EndingDate
            End If
        End If

        CommandForWordPart = VCommand
        CommandResponse.InitialPhrase = CommandForWordPart
        If oDateTime IsNot Nothing Then
            CommandResponse.QualifyingPhrase_Pre = oDateTime.StartingPhrase
            CommandResponse.QualifyingPhrase_Post = oDateTime.EndingPhrase

            If oDateTime.StartingValue <> Nothing Then
                ' Each recognised phrase is cut out of the whole command with Replace, which
                ' removes every occurrence and compares case-sensitively by default. What remains
                ' becomes the command phrase, or the whole command when no date was found.
                CommandForWordPart = Replace(CommandForWordPart, oDateTime.StartingPhrase, "")
            End If
            If oDateTime.EndingValue <> Nothing Then
                CommandForWordPart = Replace(CommandForWordPart, oDateTime.EndingPhrase, "")
            End If
        End If
        CommandResponse.CommandPhrase = CommandForWordPart

        Return oDateTime
    End Function

    ''' <summary>
    ''' Returns DateVariable adjusted by each calendar word between StartIndex and EndIndex, applied
    ''' in word order; unrecognised words leave it unchanged. IsRecurring is only ever set to True
    ''' here, never cleared.
    ''' </summary>
    Private Function ProcessDate(parts() As String, DateVariable As Date, StartIndex As Integer, EndIndex As Integer, ByRef IsRecurring As Boolean) As Date
        Dim x As Integer
        Dim CurrentWeekDay As DayOfWeek
        Dim AdjustedDayOfWeek As DayOfWeek
        Dim WeekDayDifference As Integer = 0

        For x = StartIndex To EndIndex
            Select Case parts(x)
                Case "every", "each"
                    IsRecurring = True
                Case "at"
                    ' Clock words are handed to ProcessTime starting at index 1 and running
                    ' through EndIndex, not starting at the current word.
                    DateVariable = ProcessTime(parts, DateVariable, 1, EndIndex)
                Case "on", "day"
                Case "in"
                    'parse the next several sections as a date phrase
                    DateVariable = ProcessTime(parts, DateVariable, 1, EndIndex)
                    ' Everything after "in" is read as a duration by ProcessTime, so the date loop
                    ' stops here.
                    Exit For
                Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
                    ' The code treats eMonth values as month numbers 1 to 12, the same scale as
                    ' Date.Month, since it passes them straight to the Date constructor.
                    Dim CurrentMonth As eMonth = DateVariable.Month
                    Dim SelectedMonth As eMonth = [Enum].Parse(GetType(eMonth), parts(x))

                    'if the DateVariable is set, move it forward to the selected month
                    'if the DateVariable is Nothing, set it to Now
                    'then set the first day of the selected month in that year
                    If DateVariable > Nothing Then
                        ' Moving forward keeps the day and time. In October (10), "march" (3)
                        ' gives 3 + (12 - 10) = 5 months, landing in March of the next year;
                        ' naming the current month moves a full 12 months.
                        If SelectedMonth > CurrentMonth Then
                            DateVariable = DateAdd(DateInterval.Month, SelectedMonth - CurrentMonth, DateVariable)
                        Else
                            DateVariable = DateAdd(DateInterval.Month, SelectedMonth + (12 - CurrentMonth), DateVariable)
                        End If
                    Else
                        If DateVariable = Nothing Then
                            DateVariable = Now
                        End If
                        ' From an unset date the result is the 1st of the named month in the
                        ' current year, even when that month has already passed.
                        DateVariable = New Date(DateVariable.Year, SelectedMonth, 1)
                    End If
                Case "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
                    'if the next word is 'the', then ignore today.
                    If x + 1 <= EndIndex AndAlso parts(x + 1) = "the" Then
                        ' In phrases like "monday the fifth" the weekday is skipped so the
                        ' following number sets the day instead.
                        Continue For
                    End If
                    CurrentWeekDay = Now.DayOfWeek
                    AdjustedDayOfWeek = [Enum].Parse(GetType(DayOfWeek), ToProper(parts(x)))
                    ' Uses DayOfWeek numbering (Sunday = 0 to Saturday = 6), and the same weekday
                    ' yields 7 rather than 0. Today Wednesday (3) with "monday" (1) gives 7 - 3 +
                    ' 1 = 5 days. The offset comes from today's weekday but is added to
                    ' DateVariable.
                    If AdjustedDayOfWeek > CurrentWeekDay Then
                        WeekDayDifference = AdjustedDayOfWeek - CurrentWeekDay
                    Else
                        WeekDayDifference = 7 - CurrentWeekDay + AdjustedDayOfWeek
                    End If
                    If DateVariable = Nothing Then
                        DateVariable = Now
                    End If
                    DateVariable = DateAdd(DateInterval.Day, WeekDayDifference, DateVariable)
                Case "this"
                    CurrentWeekDay = Now.DayOfWeek
                    ' "this" and "next" resolve the same way, reading the weekday from the
                    ' following word. That word must exist and name a weekday or Enum.Parse
                    ' throws, and x += 1 then skips it.
                    AdjustedDayOfWeek = [Enum].Parse(GetType(DayOfWeek), ToProper(parts(x + 1)))
                    If AdjustedDayOfWeek > CurrentWeekDay Then
                        WeekDayDifference = AdjustedDayOfWeek - CurrentWeekDay
                    Else
                        WeekDayDifference = 7 - CurrentWeekDay + AdjustedDayOfWeek
                    End If
                    If DateVariable = Nothing Then
                        DateVariable = Now
                    End If
                    DateVariable = DateAdd(DateInterval.Day, WeekDayDifference, DateVariable)
                    x += 1
                Case "next"
                    CurrentWeekDay = Now.DayOfWeek
                    AdjustedDayOfWeek = [Enum].Parse(GetType(DayOfWeek), ToProper(parts(x + 1)))
                    If AdjustedDayOfWeek > CurrentWeekDay Then
                        WeekDayDifference = AdjustedDayOfWeek - CurrentWeekDay
                    Else
                        WeekDayDifference = 7 - CurrentWeekDay + AdjustedDayOfWeek
                    End If
                    If DateVariable = Nothing Then
                        DateVariable = Now
                    End If
                    DateVariable = DateAdd(DateInterval.Day, WeekDayDifference, DateVariable)
                    x += 1
                Case "today"
                Case "tomorrow"
                    ' "tomorrow" replaces any earlier value with midnight of the next day.
                    DateVariable = Now.Date.AddDays(1)
                Case Else
                    ' Ordinal day numbers such as "fifth" land here; IsANumber in date mode
                    ' rejects plain words that need no ordinal conversion.
                    If IsANumber(parts(x), True) Then
                        If x + 1 <= EndIndex AndAlso IsANumber(parts(x + 1), True) Then
                            ' When two number words are joined, the following word is placed first
                            ' and the current one second, and the extra word is then skipped.
                            WeekDayDifference = WordToNumber(parts(x + 1) & " " & parts(x), True)
                            x += 1
                        Else
                            WeekDayDifference = WordToNumber(parts(x), True)
                        End If
                        ' A following "of" puts the day in January; otherwise the day is set
                        ' within DateVariable's current month. The day must fit that month or the
                        ' Date constructor throws.
                        If x + 1 <= EndIndex AndAlso parts(x + 1) = "of" Then
                            DateVariable = New Date(DateVariable.Year, 1, WeekDayDifference)
                        Else
                            DateVariable = New Date(DateVariable.Year, DateVariable.Month, WeekDayDifference)
                        End If
                    End If
            End Select
        Next
        Return DateVariable
    End Function

    ''' <summary>
    ''' Starts from StartDate and applies each unit or clock word in order, so "1 hour 30 minutes"
    ''' adds both amounts. Each unit reads its count from the one or two words before it.
    ''' </summary>
    Private Function ProcessTime(parts() As String, StartDate As Date, StartIndex As Integer, EndIndex As Integer) As Date
        Dim x As Integer
        Dim EntryValue As Integer = 0
        ' -1 marks "no unit on this word". DateInterval values and the eTimeOfDay markers count
        ' only if they pass the >= 0 test below.
        Dim CommandDateInterval As DateInterval = -1
        Dim EndDate As Date = Nothing
        Dim DisplayDate As Boolean = False
        Dim FullTimeOfDay As Date = Nothing

        EndDate = StartDate

        For x = StartIndex To EndIndex
            CommandDateInterval = -1
            Select Case parts(x)
                Case "month", "months"
                    CommandDateInterval = DateInterval.Month
                Case "day", "days"
                    CommandDateInterval = DateInterval.Day
                Case "hour", "hours"
                    CommandDateInterval = DateInterval.Hour
                Case "minute", "minutes"
                    CommandDateInterval = DateInterval.Minute
                Case "second", "seconds"
                    CommandDateInterval = DateInterval.Second
                Case "a.m."
                    CommandDateInterval = eTimeOfDay.A_M
                    DisplayDate = True
                Case "p.m."
                    CommandDateInterval = eTimeOfDay.P_M
                    DisplayDate = True
                Case "o'clock"
                    CommandDateInterval = eTimeOfDay.OClock
                    DisplayDate = True
                Case Else
                    ' A word following an "h:mm" token is treated as o'clock, so "7:30 tonight"
                    ' sets a clock time even without a.m. or p.m.
                    If x - 1 > 0 AndAlso parts(x - 1).Contains(":") Then
                        CommandDateInterval = eTimeOfDay.OClock
                        DisplayDate = True
                    End If
            End Select
            If CommandDateInterval >= 0 Then
                If DisplayDate Then
                    ' The time text is the previous word, with ":00" appended when it has no
                    ' colon. It is joined to the date and converted using the current culture, and
                    ' anything but p.m. is read as AM.
                    FullTimeOfDay = CType(EndDate.Date & " " & IIf(parts(x - 1).Contains(":"), parts(x - 1), parts(x - 1) & ":00") & IIf(CommandDateInterval = eTimeOfDay.P_M, " PM", " AM"), Date)
                    ' Past times roll forward. At 3 PM, "7 o'clock" gives 7:00 AM today, which is
                    ' 8 hours ago, so 12 hours are added to reach 7 PM; at 8 PM it is 13 hours ago
                    ' and becomes 7 AM tomorrow. Past a.m. or p.m. times always move one day.
                    If FullTimeOfDay < Now Then
                        Select Case CommandDateInterval
                            Case eTimeOfDay.A_M, eTimeOfDay.P_M
                                EndDate = DateAdd(DateInterval.Day, 1, FullTimeOfDay)
                            Case eTimeOfDay.OClock
                                If DateDiff(DateInterval.Hour, FullTimeOfDay, Now) >= 12 And FullTimeOfDay.Date <= Now.Date Then
                                    EndDate = DateAdd(DateInterval.Day, 1, FullTimeOfDay)
                                Else
                                    EndDate = DateAdd(DateInterval.Hour, 12, FullTimeOfDay)
                                End If
                        End Select
                    Else
                        EndDate = FullTimeOfDay
                    End If
                Else
                    ' A count spread over two words is combined before the unit is applied. "for 2
                    ' hours" uses the single word, since "for" is not a number.
                    If x > 1 AndAlso IsANumber(parts(x - 2)) Then
                        EntryValue = WordToNumber(parts(x - 2) & " " & parts(x - 1))
                    Else
                        EntryValue = WordToNumber(parts(x - 1))
                    End If

                    ' Amounts accumulate onto EndDate, so later units build on earlier ones.
                    EndDate = DateAdd(CommandDateInterval, EntryValue, EndDate)
                End If
            End If
        Next

        Return EndDate
    End Function

    ''' <summary>
    ''' In plain mode, returns True for positive numeric text or a word parsing to a positive
    ''' eNumber. In date mode, returns True only when the ordinal-converted word parses to a
    ''' positive value that differs from the raw word's parse, so words that parse the same both
    ''' ways are rejected. Any exception counts as False.
    ''' </summary>
    Public Function IsANumber(sNumber As String, Optional IsADate As Boolean = False) As Boolean
        Dim RetVal As Integer = 0

        Try
            If IsADate Then
                Dim aNumber As Integer
                Try
                    aNumber = [Enum].Parse(GetType(eNumber), sNumber)
                Catch
                    aNumber = 0
                End Try
                Dim bNumber As Integer
                Try
                    sNumber = ConvertDateToNumber(sNumber)
                    bNumber = [Enum].Parse(GetType(eNumber), sNumber)
                Catch
                    bNumber = 0
                End Try
                If aNumber = bNumber Then
                    bNumber = 0
                End If
                RetVal = bNumber
            Else
                If IsNumeric(sNumber) Then
                    RetVal = CInt(sNumber)
                Else
                    RetVal = [Enum].Parse(GetType(eNumber), sNumber)
                End If
            End If
        Catch
            RetVal = 0
        End Try

        Return RetVal > 0
    End Function

    ''' <summary>
    ''' One word becomes a number directly. For two words, a first value below 10 multiplies (3 and
    ''' 100 give 300) and any other adds (20 and 5 give 25). Three or more words match no case, and
    ''' they return 0, as does any parse failure.
    ''' </summary>
    Public Function WordToNumber(sNumber As String, Optional IsADate As Boolean = False) As Integer
        Dim RetVal As Integer
        Dim parts() As String
        Dim xNumber As Integer = 0
        Dim yNumber As Integer = 0

        Try
            parts = sNumber.Split(" "c)

            Select Case parts.Length
                Case 1 'either a single number between 0 and 9999
                    If IsADate Then
                        sNumber = ConvertDateToNumber(sNumber)
                    End If
                    If IsNumeric(sNumber) Then
                        RetVal = CInt(sNumber)
                    Else
                        RetVal = [Enum].Parse(GetType(eNumber), sNumber)
                    End If

                Case 2 'or a combination of a compound number (to the 10's) and a number between 0 and 9
                    If IsADate Then
                        ' In date mode only the second word is converted from an ordinal, and that
                        ' is the position where ProcessDate passes its current word.
                        parts(1) = ConvertDateToNumber(parts(1))
                    End If
                    xNumber = [Enum].Parse(GetType(eNumber), parts(0))
                    yNumber = [Enum].Parse(GetType(eNumber), parts(1))
                    If xNumber < 10 Then 'values are either less than 10 and should be multiplied (5 thirty, or 15 times x00)
                        RetVal = xNumber * yNumber
                    Else '20 - 99
                        RetVal = xNumber + yNumber
                    End If
            End Select
        Catch
            RetVal = 0
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Irregular ordinals map to cardinal words. All others have every "th" removed, so "fourth"
    ''' becomes "four" and "sixth" becomes "six", while text without "th" comes back unchanged.
    ''' </summary>
    Private Function ConvertDateToNumber(sNumber As String) As String
        Dim TextNumber As String = sNumber

        Select Case TextNumber
            Case "first"
                sNumber = "one"
            Case "second"
                sNumber = "two"
            Case "third"
                sNumber = "three"
            Case "fifth"
                sNumber = "five"
            Case "eighth"
                sNumber = "eight"
            Case "ninth"
                sNumber = "nine"
            Case Else
                sNumber = sNumber.Replace("th", "")
        End Select

        Return sNumber
    End Function
#End Region

End Module
