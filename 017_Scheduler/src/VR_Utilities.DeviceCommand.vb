' Turns a recognised voice phrase into a HomeSeer device action, picking one of four handling
' paths by the numeric command id. Plain on/off commands and location-wide commands act at once,
' and status queries build a spoken reply. The future and time-interval path first rewrites spoken
' times and dates into tagged tokens (HR::, MN::, mnth:, day:), then reads them back to execute a
' control now or schedule start and end actions through CreateDelayedVoiceDeviceAction. Each path
' reports its outcome by setting fields on the object taken from gSpeech.ResponseObject. A final
' check marks the command as not found when no action was taken and no error was flagged.
#Region "Imports"
Imports System.Web

Imports HomeSeerAPI

Imports Scheduler.Classes

#End Region

Partial Module VR_Utilities
    ''' <summary>
    ''' Dispatches on id. 90000 is immediate on/off or control-label matching. 90001 and the
    ''' 9001x–9004x ids listed below form the future/time-interval path. 90061–90063 report status,
    ''' and 90051–90058 act on the matching devices in a spoken location. The returned string is
    ''' non-empty only on the status path. Every other result is written to ResponseType, Errored
    ''' and CustomResponse on the response object.
    ''' </summary>
    Function VoiceCommandDevice(ByVal VCommand As String, ByVal id As Integer, ByVal phrase As String, Optional ByVal host As String = "") As String
#Region "Variable Dimensions"
        Dim x As Integer
        Dim tempStr() As String
        Dim dvDevice As DeviceClass = Nothing
        Dim Dim_Level As Double
        Dim cmd As DEVICE_COMMAND
        ' Set when a level has already been read from an 'N percent' phrase during the word loop,
        ' so the ABSOLUTE and RELATIVE blocks after the loop do not read the level a second time.
        Dim check_for_device As Boolean = False
        Dim Dim_Label As String = ""

        Dim de As clsDeviceEnumeration
        ' Set when a weekday name directly follows the word 'next'. It is reset before the future
        ' path's word loop.
        Dim readingTime As Boolean = False

        Dim cmdType As String
        ' done means a control was already executed inside a word loop, so the later
        ' immediate-dispatch step does not send it again. action_done means something was executed
        ' or scheduled, and it is what the final not-found check reads.
        Dim done As Boolean = False
        Dim action_done As Boolean = False
        Dim b As Boolean

        Dim sResponse As String = ""

        Dim dummy As SpeechResponse
        ' Outcomes are reported by writing ResponseType, Errored and CustomResponse on this object
        ' rather than through the function's return value.
        dummy = gSpeech.ResponseObject
        Dim CC As HomeSeerAPI.CAPI.CAPIControl = Nothing
        ' setting records whether the level is absolute ('to'/'set') or relative ('by').
        ' Dispatch_Percent records whether the unit spoken was percent or degrees. Neither is
        ' initialised, so both hold the enum's zero value when no such word is heard, and that
        ' value decides which branch of the Select after the word loop runs.
        Dim setting As DEVICE_COMMAND_SETTING
        Dim Dispatch_Percent As DEVICE_COMMAND_SETTING
#End Region
        Select Case id
            Case 90000
                fDEBUG_VR("Handling DV_VC_ON_OFF, command: " & VCommand)

                Try
                    ' The command is split on single spaces. Each word is then tried in order, and
                    ' the first word that yields a control is the only one executed.
                    tempStr = Split(VCommand, " ")
                    dvDevice = Nothing
                    Try
                        ' Any exception from the lookup is treated the same as finding no device.
                        dvDevice = VoiceCommandGetDevice(VCommand, id, phrase)
                    Catch ex As Exception
                        dvDevice = Nothing
                    End Try
                    If dvDevice Is Nothing Then
                        dummy.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        fDEBUG_VR("Exiting VoiceCommandDevice, dv is nothing, device not found.")
                        ' Exit Select leaves this case, but the final not-found check at the end
                        ' of the function still runs.
                        Exit Select
                    End If

                    fDEBUG_VR("DV=" & dvDevice.HSRef.ToString)

                    For x = 0 To UBound(tempStr)
                        Select Case tempStr(x)
                            Case "on"
                                CC = Nothing
                                Try
                                    ' 'on' and 'off' are matched against the device's controls by
                                    ' that single word.
                                    CC = GetDeviceCAPIControlMatch(dvDevice, "on", "", "", "")
                                Catch ex As Exception
                                    CC = Nothing
                                End Try
                                If CC IsNot Nothing Then
                                    ' The device's NO_LOG flag both suppresses this monitor line
                                    ' and is passed to ControlDevice, so the logging behaviour
                                    ' follows the device's own setting.
                                    If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)

                                    ' Exit For after the first executed control means later words
                                    ' in the phrase are never tried.
                                    Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    action_done = True
                                    done = True
                                    Exit For
                                End If
                            Case "off"
                                CC = Nothing
                                Try
                                    CC = GetDeviceCAPIControlMatch(dvDevice, "off", "", "", "")
                                Catch ex As Exception
                                    CC = Nothing
                                End Try
                                If CC IsNot Nothing Then
                                    If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)

                                    Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    action_done = True
                                    done = True
                                    Exit For
                                End If
                            Case Else
                                CC = Nothing
                                Try
                                    ' Any other word is tried together with the word after it, so
                                    ' a two-word control label can match. The last word has no
                                    ' successor and is tried on its own.
                                    If x = tempStr.GetUpperBound(0) Then
                                        CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x), "", "", "")
                                    Else
                                        CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x), tempStr(x + 1), "", "")
                                    End If
                                Catch ex As Exception
                                    CC = Nothing
                                End Try
                                If CC IsNot Nothing Then
                                    If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)

                                    Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                    done = True
                                    action_done = True
                                    Exit For
                                End If
                        End Select
                    Next
                Catch ex As Exception
                    ' Errors are only logged here. No response type is set, so the final check
                    ' reports command not found unless something already ran.
                    WriteMon("Error", "Handling device voice command type " & id.ToString & ", exception: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True)

                End Try


            ' The phrase is normalised into tokens first. The device is then found, month/day and
            ' clock tokens are read, and the word loop reads delays, durations, levels and day
            ' words. The result is finally executed now or scheduled. Only ids 90031 to 90043 go
            ' through the clock-time block further down, and only 90041 to 90043 use the month and
            ' day tokens.
            Case 90001, 90011, 90012, 90013, 90021, 90022, 90023, 90031, 90032, 90033, 90041, 90042, 90043
                ' Future / time interval device command

                Dim Delayed_Time As DateTime = #12:00:00 AM#
                ' #12:00:00 AM# is the zero DateTime value. Throughout this case it means 'not
                ' set', and each later branch tests against it.
                Dim Delayed_Time_End As DateTime = #12:00:00 AM#
                Dim Delayed_Day As DateTime = #12:00:00 AM#
                ' timePeriod holds the offset from an 'in N units' phrase.
                ' WhileNotDoneMoreSpecific holds the duration from a 'for N units' phrase, which
                ' is reused later to rebuild the end time.
                Dim timePeriod As New TimeSpan(0, 0, 0)
                Dim WhileNotDoneMoreSpecific As New TimeSpan(0, 0, 0)
                ' Spoken words are compared against these seven day names, both in the word loop
                ' and when counting days ahead.
                Dim dayNames() As String = GetDayNameArray(True, False)
                Dim DelayedDay As String = ""
                Dim Delayed_AMPM As String = "AM"
                Dim monthInVoiceCommand As String = ""

                tempStr = Split(VCommand, " ")
                Dim hour1 As Integer
                Dim min As Integer

                ' Default level used when no on/off word, number or percent is found later.
                Dim_Level = 20

                Dim number As Integer
                ' This second copy of the words is rewritten into tokens. tempStr was split
                ' earlier and keeps the original words for the later word loop, while the device
                ' lookup and the token reads use the rewritten VCommand.
                Dim fullTime() As String = VCommand.Split(" ")

                ' start handling time periods
                For x = 0 To fullTime.Count - 1
                    Select Case fullTime(x).ToLower
                        Case "one"
                            fullTime(x) = "1"
                        Case "a.m."
                            ' A bare hour before 'a.m.' or 'p.m.' is prefixed 'HR::' with its
                            ' WordToNumber value, so '7 a.m.' becomes 'HR::7 AM' when WordToNumber
                            ' returns 7. A word that already holds ':' was turned into hour and
                            ' minute tokens when the loop passed it, so it is left alone.
                            If Not fullTime(x - 1).Contains(":") Then fullTime(x - 1) = "HR::" + WordToNumber(fullTime(x - 1), False).ToString
                            fullTime(x) = "AM"
                        Case "p.m."
                            If Not fullTime(x - 1).Contains(":") Then fullTime(x - 1) = "HR::" + WordToNumber(fullTime(x - 1), False).ToString
                            fullTime(x) = "PM"
                        ' The word before 'o'clock' becomes an hour token and 'o'clock' itself is
                        ' blanked. Blank entries are squeezed out after the rejoin below.
                        Case "o'clock"
                            Try
                                fullTime(x - 1) = "HR::" + WordToNumber(fullTime(x - 1), False).ToString
                                fullTime(x) = ""
                            Catch ex As Exception
                            End Try

                        Case Else                                                      'months
                            Select Case fullTime(x).ToLower
                                Case "january", "february", "march", "april", "may", "june", "july", "august", "september",
                                            "october", "november", "december"

                                    ' A month name becomes 'mnth:' plus its eMonth value, and the
                                    ' following day words are folded into one 'day:' token.
                                    ' Consumed words are blanked so no loose numbers are left in
                                    ' the rejoined command.
                                    fullTime(x) = "mnth:" & CInt(CType(System.Enum.Parse(GetType(eMonth), fullTime(x)), eMonth))
                                    ' With 'the' after the month, the day word is two places on
                                    ' and a year, if present, three places on. Without 'the', the
                                    ' day is the next word and the year the one after it.
                                    If fullTime(x + 1) = "the" Then                       ' meaning "December the 12th"
                                        If IsANumber(fullTime(x + 3), True) Then        ' meaning December the 12th, 1944
                                            fullTime(x + 1) = "day:" & WordToNumber(fullTime(x + 2), True) & " " &
                                                    WordToNumber(fullTime(x + 3), True)
                                            fullTime(x + 2) = ""
                                            fullTime(x + 3) = ""
                                        Else
                                            fullTime(x + 1) = "day:" & WordToNumber(fullTime(x + 2), True)
                                            fullTime(x + 2) = ""
                                        End If
                                    Else
                                        If IsANumber(fullTime(x + 2), True) Then        ' meaning December 12th, 1944
                                            fullTime(x + 1) = "day:" & WordToNumber(fullTime(x + 1), False) & " " & WordToNumber(fullTime(x + 2), True)
                                            fullTime(x + 2) = ""
                                        Else
                                            fullTime(x + 1) = "day:" & WordToNumber(fullTime(x + 1), True)
                                        End If
                                    End If


                                Case Else                                                ' numbers only
                                    If fullTime(x).Contains(":") Then
                                        ' Words already turned into day or month tokens, and words
                                        ' containing DVREF, keep their ':' and are not treated as
                                        ' clock times.
                                        If Not fullTime(x).Contains("DVREF") And Not fullTime(x).Contains("day:") And Not fullTime(x).Contains("mnth:") Then

                                            Try
                                                Dim t() As String
                                                t = Split(fullTime(x), ":")
                                                ' A clock word such as '7:30' is split on ':' and
                                                ' each half is passed through WordToNumber, giving
                                                ' 'HR::<hour> MN::<minute>'. Any failure leaves the
                                                ' word unchanged.
                                                fullTime(x) = "HR::" & WordToNumber(t(0), False) & " MN::" & WordToNumber(t(1), False)
                                            Catch ex As Exception
                                            End Try


                                        End If
                                    End If
                            End Select
                    End Select
                Next
                ' Rejoining leaves runs of spaces where words were blanked. These replacements and
                ' Trim squeeze them so the tokens sit as single words.
                VCommand = String.Join(" ", fullTime)
                VCommand = VCommand.Replace("   ", " ")
                VCommand = VCommand.Replace("  ", " ")
                VCommand = VCommand.Trim

                dvDevice = Nothing
                Try
                    ' The device is looked up from the tokenised command, not from the original
                    ' words.
                    dvDevice = VoiceCommandGetDevice(VCommand, id, phrase)
                Catch ex As Exception
                    dvDevice = Nothing
                End Try
                If dvDevice Is Nothing Then
                    dummy.ResponseType = eResponseType.DEVICE_NOT_FOUND
                    Exit Select
                End If

                Try
                    ' Only ids 90041 to 90043 read month and day tokens into Delayed_Day. Any
                    ' warning or exception leaves Delayed_Day at its zero value.
                    If (id >= 90041 And id <= 90043) Then    ' month, day of month, and year cmds
                        Dim eventMonth As Integer = -1
                        Dim eventDay As Integer = -1
                        ' The year starts as the current one and is moved forward when the spoken
                        ' date would otherwise already have passed.
                        Dim eventYear As Integer = Year(Now)
                        If VCommand.ToLower.Contains("mnth:") Then
                            ' Mid takes the two characters after 'mnth:'. So 'mnth:3 day:9' gives
                            ' '3 ' and 'mnth:12' gives '12', and Trim and Val then give the month
                            ' number. A leading '+' means next month and a leading '0' means the
                            ' current month; the variable is reused here as a scratch string.
                            monthInVoiceCommand = Mid(VCommand, InStr(VCommand.ToLower, "mnth:") + 5, 2)
                            If Left(monthInVoiceCommand, 1) = "+" Then
                                eventMonth = Month(Now) + 1
                            End If
                            If Left(monthInVoiceCommand, 1) = "0" Then
                                eventMonth = Month(Now)
                            End If

                            If eventMonth = -1 Then eventMonth = Val(monthInVoiceCommand.Trim)
                            If eventMonth = -1 Then
                                WriteMon("Warning", "Could not get month from """ & monthInVoiceCommand & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                                Exit Try
                            End If
                            ' Month 13 can only come from the '+' case in December, and it rolls
                            ' over to January of next year. Any other month earlier than the
                            ' current one is taken as next year, so month 3 spoken in month 10
                            ' gives next year.
                            If eventMonth = 13 Then
                                eventMonth = 1
                                eventYear += 1
                            ElseIf Month(Now) > eventMonth Then
                                eventYear += 1
                            End If
                        End If

                        ' day of the month

                        If VCommand.ToLower.Contains("day:") Then
                            ' Same two-character read as for the month: 'day:9 ' gives 9 and
                            ' 'day:21' gives 21.
                            monthInVoiceCommand = Mid(VCommand, InStr(VCommand.ToLower, "day:") + 4, 2)
                            eventDay = Val(monthInVoiceCommand.Trim)

                            ' Only values 1 to 31 are accepted here; the real month length is
                            ' checked further down.
                            If eventDay < 1 Or eventDay > 31 Then
                                WriteMon("Warning", "Could not get day of the month from """ & monthInVoiceCommand & """ of """ & VCommand, "", 0, "HomeSeer", 0, True)
                                Exit Try
                            End If
                            ' A day already past in the current month moves to next year. Day 5
                            ' spoken on day 20 of the same month and year therefore gives next
                            ' year.
                            If Month(Now) = eventMonth And Year(Now) = eventYear Then
                                If Now.Day > eventDay Then eventYear += 1
                            End If

                        End If

                        ' Checks the day against the actual month length, so day 31 in a 30-day
                        ' month logs a warning instead of reaching the DateTime constructor.
                        If DateTime.DaysInMonth(eventYear, eventMonth) < eventDay Then
                            WriteMon("Warning", "There is no day " & eventDay.ToString & " in the month of " & MonthName(eventMonth) & " of " & eventYear.ToString, "", 0, "HomeSeer", 0, True)
                            Exit Try
                        End If

                        ' Only the date is kept here. The time of day is merged in later from
                        ' Delayed_Time.
                        Delayed_Day = New DateTime(eventYear, eventMonth, eventDay)

                    End If
                Catch ex As Exception
                    WriteMon("Error", "Processing future month device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True)
                End Try

                Try
                    ' Hour and minute are read the same way, as two characters after the first
                    ' 'mn::' or 'hr::' found. 'HR::7 MN::30' gives hour 7 and minute 30. Both stay
                    ' 0 when no token is present.
                    If VCommand.ToLower.Contains("mn::") Then                  ' check if there is a minute in the command

                        monthInVoiceCommand = Mid(VCommand, InStr(VCommand.ToLower, "mn::") + 4, 2)
                        min = Val(monthInVoiceCommand.Trim)
                    End If

                    If VCommand.ToLower.Contains("hr::") Then                  ' check if there is an hour in the command
                        monthInVoiceCommand = Mid(VCommand, InStr(VCommand.ToLower, "hr::") + 4, 2)
                        hour1 = Val(monthInVoiceCommand.Trim)
                    End If
                Catch ex As Exception
                End Try
                readingTime = False

                ' Second pass, over the original words. It reads 'in N units' delays, 'for N
                ' units' durations, level words and day words, and executes a control at once if a
                ' word matches a control label.
                For x = 0 To UBound(tempStr)

                    ' check if time period specified
                    Try
                        ' 'in N unit' sets Delayed_Time to now plus the offset, so 'in 10 minutes'
                        ' gives Now plus ten minutes. 'in the' is skipped, and at least two words
                        ' must follow 'in'. The unit filter accepts 'seconds' only in the plural,
                        ' while minute, hour and day accept both forms.
                        If tempStr(x).Trim.ToLower = "in" And tempStr(x + 1).Trim.ToLower <> "the" Then
                            If UBound(tempStr) < x + 2 Then Continue For
                            If IsANumber(tempStr(x + 1).Trim, False) = True Then

                                ' The number word is replaced with its numeric form in tempStr, so
                                ' later look-backs that read tempStr(x - 1) see digits.
                                tempStr(x + 1) = WordToNumber(tempStr(x + 1), False)

                                If tempStr(x + 2).ToLower.Contains("seconds") Or tempStr(x + 2).ToLower.Contains("minute") Or tempStr(x + 2).ToLower.Contains("hour") Or tempStr(x + 2).ToLower.Contains("day") Then

                                    number = Val(tempStr(x + 1).Trim)

                                    ' Zero or negative counts are ignored and the word is passed
                                    ' over.
                                    If number < 1 Then Continue For

                                    Select Case tempStr(x + 2).Trim.ToLower
                                        Case "seconds"
                                            timePeriod = New TimeSpan(0, 0, number)
                                            Delayed_Time = Now.Add(timePeriod)

                                        Case "minutes", "minute"
                                            timePeriod = New TimeSpan(0, number, 0)
                                            Delayed_Time = Now.Add(timePeriod)

                                        Case "hours", "hour"
                                            timePeriod = New TimeSpan(number, 0, 0)
                                            Delayed_Time = Now.Add(timePeriod)

                                        Case "days", "day"
                                            timePeriod = New TimeSpan(number, 0, 0, 0)
                                            Delayed_Time = Now.Add(timePeriod)

                                        Case Else
                                            Continue For
                                    End Select

                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' check if device command is specified for particular time

                    Try
                        ' 'for N unit' sets the duration and an end time, measured from
                        ' Delayed_Time if a delay was already read and from now otherwise. Words
                        ' are read left to right, so 'in 5 minutes for 10 minutes' ends fifteen
                        ' minutes from now. 'for 10 minutes in 5 minutes' ends ten minutes from
                        ' now, unless the clock-time block later rebuilds the end.
                        If tempStr(x).Trim.ToLower = "for" Then
                            If UBound(tempStr) < x + 2 Then Continue For
                            If IsANumber(tempStr(x + 1).Trim, False) = True And (tempStr(x + 2).ToLower.Contains("seconds") Or tempStr(x + 2).ToLower.Contains("minute") Or tempStr(x + 2).ToLower.Contains("hour") Or tempStr(x + 2).ToLower.Contains("day")) Then

                                tempStr(x + 1) = WordToNumber(tempStr(x + 1), False)

                                number = Val(tempStr(x + 1).Trim)

                                If number < 1 Then Continue For

                                Select Case tempStr(x + 2).Trim.ToLower
                                    Case "seconds"
                                        WhileNotDoneMoreSpecific = New TimeSpan(0, 0, number)
                                        If Delayed_Time > #12:00:00 AM# Then
                                            Delayed_Time_End = Delayed_Time.Add(WhileNotDoneMoreSpecific)
                                        Else
                                            Delayed_Time_End = Now.Add(WhileNotDoneMoreSpecific)
                                        End If

                                    Case "minutes", "minute"
                                        WhileNotDoneMoreSpecific = New TimeSpan(0, number, 0)
                                        If Delayed_Time > #12:00:00 AM# Then
                                            Delayed_Time_End = Delayed_Time.Add(WhileNotDoneMoreSpecific)
                                        Else
                                            Delayed_Time_End = Now.Add(WhileNotDoneMoreSpecific)
                                        End If

                                    Case "hours", "hour"
                                        WhileNotDoneMoreSpecific = New TimeSpan(number, 0, 0)
                                        If Delayed_Time > #12:00:00 AM# Then
                                            Delayed_Time_End = Delayed_Time.Add(WhileNotDoneMoreSpecific)
                                        Else
                                            Delayed_Time_End = Now.Add(WhileNotDoneMoreSpecific)
                                        End If

                                    Case "days", "day"
                                        WhileNotDoneMoreSpecific = New TimeSpan(number, 0, 0, 0)
                                        If Delayed_Time > #12:00:00 AM# Then
                                            Delayed_Time_End = Delayed_Time.Add(WhileNotDoneMoreSpecific)
                                        Else
                                            Delayed_Time_End = Now.Add(WhileNotDoneMoreSpecific)
                                        End If

                                    Case Else
                                        Continue For
                                End Select

                            End If
                        End If
                    Catch ex As Exception
                    End Try

                    ' New code to take in "basement light on at 7:30am"

                    cmdType = tempStr(x).Trim.ToLower
                    ' Level, direction and timing words only set state here. Nothing is sent to
                    ' the device until after the loop, except through Case Else.
                    Select Case cmdType

                        Case "on", "lock", "open"
                            CC = Nothing
                            Try
                                ' 'on', 'lock' and 'open' look for a control whose use is _On,
                                ' passing the spoken word along. The control's label is kept for
                                ' scheduling and the level is set to 100; 'off', 'unlock' and
                                ' 'close' do the same with _Off and level 0.
                                CC = GetDeviceCAPIControlMatchByUse(dvDevice, ePairControlUse._On, tempStr(x).Trim.ToLower)
                            Catch ex As Exception
                                CC = Nothing
                            End Try
                            ' the turn on command
                            Dim_Level = 100
                            If CC IsNot Nothing Then
                                Dim_Label = CC.Label
                            End If


                        Case "off", "unlock", "close"
                            CC = Nothing
                            Try
                                CC = GetDeviceCAPIControlMatchByUse(dvDevice, ePairControlUse._Off, tempStr(x).Trim.ToLower)
                            Catch ex As Exception
                                CC = Nothing
                            End Try
                            Dim_Level = 0
                            If CC IsNot Nothing Then
                                Dim_Label = CC.Label
                            End If

                        ' These words only choose the direction used by the RELATIVE block after
                        ' the loop.
                        Case "dim", "decrease", "lower", "less"
                            cmd = DEVICE_COMMAND.Value_Decrement
                        Case "bright", "brighten", "increase", "raise", "more"
                            cmd = DEVICE_COMMAND.Value_Increment
                        ' 'to'/'set' and 'by' choose which level block runs after the loop. A
                        ' later occurrence overrides an earlier one.
                        Case "to", "set"
                            setting = DEVICE_COMMAND_SETTING.ABSOLUTE
                        Case "by"
                            setting = DEVICE_COMMAND_SETTING.RELATIVE
                        Case "degrees"
                            Dispatch_Percent = DEVICE_COMMAND_SETTING.DEGREE
                        Case "percent"
                            Dispatch_Percent = DEVICE_COMMAND_SETTING.PERCENT
                            ' The level is read from the word before 'percent' straight away, so
                            ' '40 percent' sets the level to 40. check_for_device is set so the
                            ' level is not read again after the loop.
                            If IsNumeric(tempStr(x - 1).Trim) Then
                                Dim_Level = Convert.ToInt32(Val(tempStr(x - 1).Trim))
                                check_for_device = True

                            End If
                        Case "today", "tomorrow"
                            DelayedDay = tempStr(x).Trim.ToLower
                        ' The case values are the seven entries of the day-name array, so any
                        ' spoken day name is stored as the target day.
                        Case dayNames(0), dayNames(1), dayNames(2), dayNames(3), dayNames(4), dayNames(5), dayNames(6)
                            DelayedDay = tempStr(x).Trim.ToLower
                            If x > 0 Then If tempStr(x - 1).Trim.ToLower = "next" Then readingTime = True

                        ' 'at' and 'in' are passed over here. The clock time was already read from
                        ' the HR::/MN:: tokens, and 'in N units' was handled above.
                        Case "at"
                            Continue For
                        Case "am", "a.m."
                            Delayed_AMPM = "AM"
                        Case "pm", "p.m."
                            Delayed_AMPM = "PM"

                        Case "in"
                            Continue For

                        Case Else

                            CC = Nothing
                            Try

                                ' Any other word is tried as a control label together with up to
                                ' three following words. Fewer following words are used when the
                                ' command ends sooner.
                                If x = tempStr.GetUpperBound(0) Then        ' last item on list
                                    CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x).ToString, "", "", "")
                                ElseIf x + 3 <= tempStr.GetUpperBound(0) Then
                                    CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x), tempStr(x + 1), tempStr(x + 2), tempStr(x + 3))
                                ElseIf x + 2 <= tempStr.GetUpperBound(0) Then
                                    CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x), tempStr(x + 1), tempStr(x + 2), "")
                                Else
                                    CC = GetDeviceCAPIControlMatch(dvDevice, tempStr(x), tempStr(x + 1), "", "")
                                End If
                            Catch ex As Exception
                                CC = Nothing
                            End Try

                            ' A match that has not already run is executed at once and ends the
                            ' loop. Words after it, including any later 'in', 'for' or level
                            ' words, are therefore not read.
                            If CC IsNot Nothing And done = False Then
                                If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)
                                done = True

                                Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                                action_done = True
                                Exit For
                            End If
                    End Select
                Next

                If dvDevice Is Nothing Then
                    dummy.ResponseType = eResponseType.DEVICE_NOT_FOUND
                    Exit Select
                End If

                ' After the loop, x is either the index where Exit For stopped or one past the
                ' last word. When the loop ran to the end, tempStr(x - 1) is the last word of the
                ' command, so 'set den lamp to 60' reads 60.
                Select Case setting

                    Case DEVICE_COMMAND_SETTING.ABSOLUTE

                        If check_for_device = False Then
                            ' Tries digits first, then a two-word spoken number ending at x - 1
                            ' (passed to WordToNumber as one string), then a single number word. A
                            ' negative numeric level falls back to 20.
                            If IsNumeric(tempStr(x - 1).Trim) = True Then
                                Dim_Level = Convert.ToInt32(Val(tempStr(x - 1).Trim))
                                If Dim_Level < 0 Then Dim_Level = 20
                            ElseIf IsANumber(tempStr(x - 2), False) Then
                                Dim_Level = WordToNumber(tempStr(x - 2) + " " + tempStr(x - 1), False)
                            Else    ' spoken digit
                                Dim_Level = WordToNumber(tempStr(x - 1), False)
                            End If
                        End If
                        CC = Nothing
                        Try
                            ' Finds the control for the level. For 100 with no such control it
                            ' falls back to 99 and then 98; otherwise the control's ControlValue
                            ' is set to the exact level. If any lookup or assignment throws, no
                            ' control is kept and no label is recorded.
                            CC = GetDeviceCAPIControlDimMatch(dvDevice, Dim_Level)
                            If CC Is Nothing And Dim_Level = 100 Then
                                CC = GetDeviceCAPIControlDimMatch(dvDevice, 99)
                                If CC Is Nothing Then
                                    CC = GetDeviceCAPIControlDimMatch(dvDevice, 98)
                                End If
                            Else
                                CC.ControlValue = Dim_Level
                            End If
                        Catch ex As Exception
                            CC = Nothing
                        End Try
                        If CC IsNot Nothing Then
                            Dim_Label = CC.Label
                        End If


                    Case DEVICE_COMMAND_SETTING.RELATIVE

                        Dim currDimLevel As Double


                        If Not check_for_device Then
                            If IsNumeric(tempStr(x - 1).Trim) = True Then
                                Dim_Level = Convert.ToInt32(Val(tempStr(x - 1).Trim))
                                If Dim_Level < 0 Then Dim_Level = 20
                            ElseIf IsANumber(tempStr(x - 2), False) Then
                                Dim_Level = WordToNumber(tempStr(x - 2) + " " + tempStr(x - 1), False)
                            Else    ' spoken digit
                                Dim_Level = WordToNumber(tempStr(x - 1), False)
                            End If
                        End If

                        ' The device's current value is the base for relative changes.
                        currDimLevel = dvDevice.HSdevValue

                        ' In percent mode the amount is a share of the current value. With a
                        ' current value of 60 and 'by 50 percent', 60 / 100 * 50 = 30, so increase
                        ' gives 90 and decrease gives 30.
                        If Dispatch_Percent = DEVICE_COMMAND_SETTING.PERCENT Then
                            Dim_Level = currDimLevel / 100 * Dim_Level
                        End If
                        ' When neither a direction word nor 'dim'/'bright' was heard, the current
                        ' value is left unchanged.
                        Select Case cmd
                            Case DEVICE_COMMAND.Value_Increment
                                currDimLevel += Dim_Level
                            Case DEVICE_COMMAND.Value_Decrement
                                currDimLevel -= Dim_Level
                        End Select

                        ' The result is clamped to 0 through 100 before a control is looked up.
                        If currDimLevel > 100 Then
                            currDimLevel = 100
                        End If
                        If currDimLevel < 0 Then
                            currDimLevel = 0
                        End If

                        CC = Nothing
                        Try
                            ' After a miss the loop continues only while the new level is 99 or
                            ' 98. From 100 with no match it tries 100, 99 and 98, then stops at
                            ' 97; from any other level it tries once.
                            While True
                                CC = GetDeviceCAPIControlDimMatch(dvDevice, currDimLevel)
                                If CC IsNot Nothing Then
                                    Dim_Level = currDimLevel
                                    Exit While
                                End If
                                currDimLevel -= 1

                                Select Case currDimLevel
                                    Case 99, 98
                                    Case Else
                                        Exit While
                                End Select
                            End While

                            ' After a match Dim_Level equals the level found, and the control's
                            ' ControlValue is set to it.
                            If Dim_Level = currDimLevel Then
                                CC.ControlValue = Dim_Level
                            End If

                        Catch ex As Exception
                            CC = Nothing
                        End Try
                        If CC IsNot Nothing Then
                            Dim_Label = CC.Label
                        End If

                End Select

                Dim FutureMessage As String = ""
                Dim CommandMessage As String = ""
                Dim timeForWhile As TimeSpan
                Dim futureDayCommand As Boolean = False

                'now schedule the "future device commands, day and time"
                If Not (id >= 90011 And id <= 90023) AndAlso (id >= 90031 And id <= 90043) Then
                    Try
                        ' No day word means today. futureDayCommand lets a time that has already
                        ' passed roll over to tomorrow.
                        If DelayedDay = "" Then
                            futureDayCommand = True
                            DelayedDay = "today"
                        End If

                        If Not (id >= 90031 And id <= 90033) Then
                            ' Ids 90041 to 90043 use today here because their date comes from
                            ' Delayed_Day, and only the time of day is taken from Delayed_Time
                            ' later.
                            If (id >= 90041 And id <= 90043) Then
                                DelayedDay = "today"
                            End If
                        End If

                        Dim tStr As String
                        ' Builds ' H:MM AM' with a zero-padded minute. Hour 7 and minute 5 with PM
                        ' give ' 7:05 PM'.
                        tStr = hour1.ToString & ":" & IIf(Len(min.ToString) = 1, "0" + min.ToString, min.ToString) & " " & Delayed_AMPM.ToUpper
                        tStr = " " + tStr.ToUpper

                        If DelayedDay = "today" Then
                            ' The long date string of the target day is joined with the time
                            ' string and parsed back into a DateTime.
                            Delayed_Time = DateTime.Parse(Now.ToLongDateString + tStr)
                            ' A time already past moves to tomorrow only when no day was spoken.
                            ' An explicit 'today' keeps the time even if it has already passed.
                            If futureDayCommand = True And Delayed_Time < Now() Then
                                timeForWhile = New TimeSpan(1, 0, 0, 0)
                                Delayed_Time = DateTime.Parse((Now.Add(timeForWhile).ToLongDateString + tStr))
                            End If
                        ElseIf DelayedDay = "tomorrow" Then
                            timeForWhile = New TimeSpan(1, 0, 0, 0)
                            Delayed_Time = DateTime.Parse((Now.Add(timeForWhile).ToLongDateString + tStr))
                        Else
                            Dim nowDayIs As Integer                      ' what day of the week are we starting this
                            For x = 0 To 6
                                ' Finds today's position in the day-name array by comparing names.
                                ' For distinct names this is the index Now.DayOfWeek itself.
                                If dayNames(Now.DayOfWeek) = dayNames(x) Then
                                    nowDayIs = x
                                    Exit For
                                End If
                            Next

                            ' Counts forward from tomorrow until the spoken day name is reached.
                            ' With today at index 2, index 4 is 2 days ahead and index 2 itself is
                            ' 7 days ahead, so naming today's weekday means the same day next
                            ' week.
                            Dim numberOfDaysInFuture As Integer = 1
                            x = nowDayIs + 1
                            If x > 6 Then x = 0

                            Do While dayNames(x) <> DelayedDay
                                numberOfDaysInFuture += 1
                                x += 1
                                If x > 6 Then x = 0
                            Loop
                            If numberOfDaysInFuture = 0 And readingTime = True Then
                                numberOfDaysInFuture = 7
                            End If

                            timeForWhile = New TimeSpan(numberOfDaysInFuture, 0, 0, 0)
                            Delayed_Time = DateTime.Parse((Now.Add(timeForWhile).ToLongDateString + tStr))
                        End If

                        ' A duration read from 'for' is reapplied to the rebuilt start, so the
                        ' interval keeps its length after the day and time change.
                        If Delayed_Time_End > #12:00:00 AM# Then
                            Delayed_Time_End = Delayed_Time.Add(WhileNotDoneMoreSpecific)
                        End If

                    Catch ex As Exception
                        WriteMon("Error", "Processing future day device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True)
                    End Try
                End If

                ' month and day process here.  If an end time is given, the end date keeps the same number of days after the start date.

                If (id >= 90041 And id <= 90043) Then    ' month, day of month, and year cmds

                    Dim diffBetweenTodayAndEvent As Integer = 0
                    Dim firstEventTime As DateTime
                    Dim firstEventStr As String = ""

                    ' With no start time spoken, the current time of day is used on the event
                    ' date.
                    If Delayed_Time = #12:00:00 AM# Then
                        Delayed_Time = Now()
                    End If

                    ' Counts whole calendar days between the start and end dates, parsing both at
                    ' 11 AM so the time of day cannot shorten the difference. A start late tonight
                    ' and an end after midnight give 1.
                    If Delayed_Time <> #12:00:00 AM# And Delayed_Time_End <> #12:00:00 AM# Then

                        firstEventStr = Delayed_Time.ToLongDateString
                        Dim seconEventStr As String = Delayed_Time_End.ToLongDateString

                        firstEventTime = DateTime.Parse(firstEventStr + " " + "11:00 AM")    ' use the same eleven AM for both days
                        Dim PinEventTime As DateTime = DateTime.Parse(seconEventStr + " " + "11:00 AM")
                        diffBetweenTodayAndEvent = Math.Abs(PinEventTime.Subtract(firstEventTime).Days)    ' This is the number of days between d1 and d2


                    End If

                    ' The event date from Delayed_Day is combined with the time of day of
                    ' Delayed_Time.
                    If Delayed_Time <> #12:00:00 AM# Then
                        firstEventStr = Delayed_Day.ToLongDateString + " " + Delayed_Time.ToLongTimeString
                        Delayed_Time = DateTime.Parse(firstEventStr)
                    End If
                    If Delayed_Time_End <> #12:00:00 AM# Then
                        ' The end moves to the event date plus that day difference and keeps its
                        ' own time of day.
                        Delayed_Day = Delayed_Day.AddDays(diffBetweenTodayAndEvent)
                        Delayed_Time_End = DateTime.Parse(Delayed_Day.ToLongDateString + " " + Delayed_Time_End.ToLongTimeString)


                    End If
                End If

                Try
                    ' Four outcomes depend on which of start and end are set: nothing timed, both
                    ' set, start only, or end only.
                    If Delayed_Time = #12:00:00 AM# And Delayed_Time_End = #12:00:00 AM# Then  ' if we don't specify date or time period, 
                        'just default to immediate

                        If CC IsNot Nothing And done = False Then
                            If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)
                            action_done = True
                            Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                        End If

                    ElseIf Delayed_Time > #12:00:00 AM# And Delayed_Time_End > #12:00:00 AM# Then       ' time specified
                        ' With both a start and an end, the chosen label is scheduled for the
                        ' start. The device's current state is scheduled for the end, restoring it
                        ' after the interval.
                        CommandMessage = CreateDelayedVoiceDeviceAction(dvDevice, Delayed_Time, Dim_Label)
                        If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & CommandMessage & "]", "", 0, "HomeSeer", 0, True)

                        ' FutureMessage describes the level in the log: 0 is Off, 99, 100 or 255
                        ' is On, and 40 gives ' (Dim 40%) '. It must be computed before Dim_Level
                        ' is replaced by the device's current value below.
                        If Dim_Level = 0 Then
                            FutureMessage = " (Off) "
                        ElseIf Dim_Level = 99 Or Dim_Level = 100 Or Dim_Level = 255 Then
                            FutureMessage = " (On) "
                        Else
                            FutureMessage = " (Dim " & Dim_Level.ToString & "%) "
                        End If

                        Dim_Level = dvDevice.HSdevValue
                        CC = GetDeviceCAPIControlDimMatch(dvDevice, Dim_Level)
                        If CC IsNot Nothing Then
                            CommandMessage = CreateDelayedVoiceDeviceAction(dvDevice, Delayed_Time_End, CC.Label)
                            If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command" & FutureMessage & "scheduled: " & phrase & " [" & CommandMessage & "]", "", 0, "HomeSeer", 0, True)

                            action_done = True
                        End If
                    ElseIf Delayed_Time > #12:00:00 AM# Then
                        ' Start only: a single scheduled action with the chosen label. Nothing is
                        ' sent now.
                        CommandMessage = CreateDelayedVoiceDeviceAction(dvDevice, Delayed_Time, Dim_Label)
                        If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command scheduled: " & phrase & " [" & CommandMessage & "]", "", 0, "HomeSeer", 0, True)

                        action_done = True

                    ElseIf Delayed_Time_End > #12:00:00 AM# Then       ' time specified

                        ' End only, from 'for N units' without a delay. The current value is saved
                        ' first, the requested level is sent now, and the saved value is scheduled
                        ' at the end time. Reading temp2 before ControlDevice keeps the value from
                        ' before the command.
                        Dim temp2 As Integer

                        temp2 = CInt(dvDevice.HSdevValue)

                        CC = GetDeviceCAPIControlDimMatch(dvDevice, Dim_Level)
                        If CC IsNot Nothing Then
                            If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command: " & phrase, "", 0, "HomeSeer", 0, True)
                            Exec.ControlDevice(CC, dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
                            action_done = True

                        End If

                        CC = GetDeviceCAPIControlDimMatch(dvDevice, temp2)
                        If CC IsNot Nothing Then
                            CommandMessage = CreateDelayedVoiceDeviceAction(dvDevice, Delayed_Time_End, CC.Label)
                            If Not dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG) Then WriteMon("ASR", "Device voice command" & FutureMessage & "scheduled: " & phrase & " [" & CommandMessage & "]", "", 0, "HomeSeer", 0, True)
                            action_done = True
                        End If

                    End If
                Catch ex As Exception
                    WriteMon("Error", "Executing future/time period device voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True)
                End Try

            ' Status query: finds the device and reads its status text through the CAPI status
            ' call.
            Case 90061, 90062, 90063

                ' Get device status

                Try
                    tempStr = Split(VCommand, " ")

                    dvDevice = Nothing

                    dvDevice = VoiceCommandGetDevice(VCommand, id, phrase)
                    If dvDevice Is Nothing Then
                        dummy.ResponseType = eResponseType.DEVICE_NOT_FOUND
                        Exit Select
                    End If

                    Dim DeviceStatus As CAPI.CAPIStatus

                    'currently only get status command implemented as an example
                    DeviceStatus = CAPICode.CAPIGetStatus(dvDevice)
                    dummy.ResponseType = eResponseType.CUSTOM
                    ' The status text is HTML-decoded and stripped of markup before it is spoken.
                    ' The same sentence is both the custom response and the function's return
                    ' value.
                    dummy.CustomResponse = "The status of " & DeviceName(dvDevice, False) & " is " & stripHTMLutil(HttpUtility.HtmlDecode(DeviceStatus.Status))
                    sResponse = "The status of " & DeviceName(dvDevice, False) & " is " & stripHTMLutil(HttpUtility.HtmlDecode(DeviceStatus.Status))
                    action_done = True

                Catch ex As Exception
                    WriteMon("Error", "Executing device status voice command: " & ex.Message & " at " & Erl.ToString, "", 0, "HomeSeer", 0, True)
                End Try

            ' Location command: every confirmed light, lamp, door or lock device whose location
            ' matches the spoken location is controlled, optionally over a spoken time range.
            Case 90051 To 90058

                ' Turn on/off device based on device location

                Dim s1 As String = ""

                Dim dt As DateTimeClass = Nothing

                ' Build_Start_And_End_Data parses any start and end times from the phrase. Their
                ' phrases are cut from the text below so only the location and command words
                ' remain.
                dt = Build_Start_And_End_Data(VCommand)

                Try
                    CC = Nothing
                    Dim sCommand As String = ""
                    Dim sLocation As String = VCommand.Trim.ToLower
                    If dt IsNot Nothing Then
                        If dt.StartingValue <> #12:00:00 AM# Then sLocation = Replace(sLocation, dt.StartingPhrase, "")
                        If dt.EndingValue <> #12:00:00 AM# Then sLocation = Replace(sLocation, dt.EndingPhrase, "")
                    End If
                    ' Replace works on substrings, so longer phrases are removed before the
                    ' shorter words they contain: 'the lights' before 'lights', and 'of the'
                    ' before 'the'. 'all' is replaced by a space rather than removed.
                    sLocation = Replace(sLocation, "turn", "")
                    sLocation = Replace(sLocation, "shut", "")
                    sLocation = Replace(sLocation, "all", " ")

#Region "Remove 'the lights', 'lights' etc"
                    sLocation = Replace(sLocation, "the lights", "")
                    sLocation = Replace(sLocation, "lights", "")

                    sLocation = Replace(sLocation, "the doors", "")
                    sLocation = Replace(sLocation, "doors", "")

                    sLocation = Replace(sLocation, "the lamps", "")
                    sLocation = Replace(sLocation, "lamps", "")
#End Region

                    sLocation = Replace(sLocation, "of the", "")
                    sLocation = Replace(sLocation, "on the", "")
                    sLocation = Replace(sLocation, "in the", "")

                    sLocation = Replace(sLocation, "the", "")
                    sLocation = Replace(sLocation, "to", "")

                    ' Runs of spaces are collapsed and the text is padded with one space at each
                    ' end, so a command word at either end still matches ' on ' and the like.
                    sLocation = Replace(sLocation, "    ", " ")
                    sLocation = Replace(sLocation, "   ", " ")
                    sLocation = Replace(sLocation, "  ", " ")
                    sLocation = sLocation.Trim
                    sLocation = " " + sLocation + " "

                    ' Select Case True takes the first condition that holds, so a phrase
                    ' containing both ' on ' and ' off ' is treated as on.
                    Select Case True
                        Case sLocation.Contains(" on ")
                            sCommand = "on"
                        Case sLocation.Contains(" off ")
                            sCommand = "off"
                        Case sLocation.Contains(" unlock ")
                            sCommand = "unlock"
                        Case sLocation.Contains(" lock ")
                            sCommand = "lock"
                        Case sLocation.Contains(" dim ") Or sLocation.Contains(" set ")
                            sCommand = "dim/set"

                            ' For dim/set, the level is read from the word before 'percent' or
                            ' 'degrees' (digits, two number words, or one number word). Both words
                            ' are then removed from the location text.
                            tempStr = Split(sLocation, " ")

                            For x = 0 To UBound(tempStr)
                                Select Case tempStr(x)
                                    Case "percent", "degrees"
                                        If IsNumeric(tempStr(x - 1).Trim) = True Then
                                            Dim_Level = Convert.ToInt32(Val(tempStr(x - 1).Trim))
                                            If Dim_Level < 0 Then Dim_Level = 20
                                        ElseIf IsANumber(tempStr(x - 2), False) Then
                                            Dim_Level = WordToNumber(tempStr(x - 2) + " " + tempStr(x - 1), False)
                                        Else    ' spoken digit
                                            Dim_Level = WordToNumber(tempStr(x - 1), False)
                                        End If
                                        sLocation = Replace(sLocation, tempStr(x - 1), "")
                                        sLocation = Replace(sLocation, tempStr(x), "")

                                        Exit For
                                End Select
                            Next
                    End Select
                    Try
                        ' The command words are removed to leave the bare location. If anything
                        ' here throws, the location becomes empty.
                        sLocation = Replace(sLocation, " on ", "")
                        sLocation = Replace(sLocation, " off ", "")
                        sLocation = Replace(sLocation, " unlock ", "")
                        sLocation = Replace(sLocation, " lock ", "")
                        sLocation = Replace(sLocation, " dim ", "")
                        sLocation = Replace(sLocation, " set ", "")
                        sLocation = Replace(sLocation, "    ", " ")
                        sLocation = Replace(sLocation, "   ", " ")
                        sLocation = Replace(sLocation, "  ", " ")
                        sLocation = sLocation.Trim
                    Catch ex2 As Exception
                        sLocation = ""
                    End Try

                    ' An empty location marks the response as errored with NO_LOCATION_FOUND. The
                    ' device scan below still runs, and Errored stops the final check from
                    ' replacing this result.
                    If sLocation = "" Then

                        dummy.ResponseType = eResponseType.NO_LOCATION_FOUND
                        dummy.Errored = True
                    End If

                    ' Walks the device enumeration until it reports finished. A Nothing enumerator
                    ' ends this case with no action.
                    de = DV_Request(DeviceList_Request.Get_Enumerator, "")
                    If de Is Nothing Then Exit Select
                    Do While de.Finished = False
                        dvDevice = de.GetNext
                        If dvDevice Is Nothing Then Continue Do

                        ' Status-only devices, and devices without the VOICE_COMMAND_CONFIRM flag,
                        ' are skipped.
                        If dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY) = True OrElse
                                        dvDevice.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.VOICE_COMMAND_CONFIRM) = False Then Continue Do

                        ' Lock and unlock only consider device names containing 'door' or 'lock'.
                        ' Every other command only considers names containing 'light' or 'lamp'.
                        If sCommand = "lock" Or sCommand = "unlock" Then
                            If Not dvDevice.HSName.ToLower.Contains("door") And Not dvDevice.HSName.ToLower.Contains("lock") Then
                                Continue Do
                            End If
                        Else
                            If Not dvDevice.HSName.ToLower.Contains("light") And Not dvDevice.HSName.ToLower.Contains("lamp") Then Continue Do
                        End If

                        b = False

                        ' Missing locations are set to empty strings on the device object, so the
                        ' comparisons below never work on Nothing.
                        If dvDevice.HSLocation Is Nothing Then dvDevice.HSLocation = ""
                        If dvDevice.HSLocation2 Is Nothing Then dvDevice.HSLocation2 = ""

                        ' The spoken location must equal either location alone, or both joined by
                        ' a space in either order, ignoring case and outer spaces. With locations
                        ' 'upstairs' and 'hall', the phrases 'upstairs', 'hall', 'upstairs hall'
                        ' and 'hall upstairs' all match.
                        Select Case True
                            Case sLocation = dvDevice.HSLocation.Trim.ToLower
                                b = True
                            Case sLocation = dvDevice.HSLocation2.Trim.ToLower
                                b = True
                            Case sLocation = (dvDevice.HSLocation + " " + dvDevice.HSLocation2).Trim.ToLower
                                b = True
                            Case sLocation = (dvDevice.HSLocation2 + " " + dvDevice.HSLocation).Trim.ToLower
                                b = True
                            Case Else
                                Continue Do
                        End Select

                        If b = True Then
                            CC = Nothing
                            Try
                                ' When a time range was spoken, the label for the device's current
                                ' value is saved in s1 first, so it can be scheduled later to
                                ' restore the device.
                                If sCommand = "dim/set" Then
                                    Try
                                        If dt IsNot Nothing Then
                                            CC = GetDeviceCAPIControlDimMatch(dvDevice, dvDevice.HSdevValue)
                                            s1 = CC.Label
                                        End If
                                        ' The level lookup falls back from 100 to 99 and then 98
                                        ' as in the future path. Otherwise ControlValue is set to
                                        ' the exact level.
                                        CC = GetDeviceCAPIControlDimMatch(dvDevice, Dim_Level)
                                        If CC Is Nothing And Dim_Level = 100 Then
                                            CC = GetDeviceCAPIControlDimMatch(dvDevice, 99)
                                            If CC Is Nothing Then
                                                CC = GetDeviceCAPIControlDimMatch(dvDevice, 98)
                                            End If
                                        Else
                                            CC.ControlValue = Dim_Level
                                        End If
                                    Catch ex As Exception
                                        CC = Nothing
                                    End Try
                                Else
                                    If dt IsNot Nothing Then
                                        CC = GetDeviceCAPIControlMatch(dvDevice, dvDevice.HSdevValue)
                                        s1 = CC.Label
                                    End If

                                    ' on, off, lock and unlock are matched by the spoken word,
                                    ' with the control use left unspecified.
                                    CC = GetDeviceCAPIControlMatchByUse(dvDevice, ePairControlUse.Not_Specified, sCommand)
                                End If
                            Catch ex As Exception
                                CC = Nothing
                            End Try
                            If CC IsNot Nothing Then
                                ' Without a time range the control is sent immediately.
                                If dt Is Nothing Then               ' just turn on .. not turn on and turn it off at this hour and date ..ie, a period
                                    Exec.ControlDevice(CC, True)
                                Else
                                    ' Start only schedules the command. End only runs it now and
                                    ' schedules the saved label at the end. Both times schedule
                                    ' the command at the start and the saved label at the end.
                                    Select Case True
                                        Case dt.StartingValue <> #12:00:00 AM# And dt.EndingValue = #12:00:00 AM#
                                            CreateDelayedVoiceDeviceAction(dvDevice, dt.StartingValue, CC.Label)
                                        Case dt.StartingValue = #12:00:00 AM# And dt.EndingValue <> #12:00:00 AM#
                                            Exec.ControlDevice(CC, True)
                                            CreateDelayedVoiceDeviceAction(dvDevice, dt.EndingValue, s1)
                                        Case Else
                                            CreateDelayedVoiceDeviceAction(dvDevice, dt.StartingValue, CC.Label)
                                            CreateDelayedVoiceDeviceAction(dvDevice, dt.EndingValue, s1)
                                    End Select

                                End If
                                ' Each matching device is counted as a success. The scan
                                ' continues, so every matching device in the location is handled.
                                action_done = True
                                dummy.ResponseType = eResponseType.DEVICE_TRIGGER_SUCCESS

                            End If
                        End If
                    Loop
                Catch ex As Exception
                    ' Any exception marks the response as errored with the message as custom text,
                    ' so the final check leaves it unchanged.
                    WriteMon("Error", "Device voice command, " & Erl.ToString + " = " & ex.Message, "", 0, "HomeSeer", 0, True)
                    dummy.Errored = True
                    dummy.ResponseType = eResponseType.ERROR
                    dummy.CustomResponse = "in the Device Voice Command process. " & ex.Message
                End Try

        End Select

        ' Runs after every path. DEVICE_NOT_FOUND paths do not set Errored, so this test also
        ' replaces that response type with COMMAND_NOT_FOUND when nothing ran.
        If Not action_done And dummy.Errored = False Then
            dummy.ResponseType = eResponseType.COMMAND_NOT_FOUND
        End If

        ' Only the status path fills this string. Every other path returns an empty string.
        Return sResponse
    End Function

End Module
