Imports HomeSeerAPI
Imports System.Globalization
Imports System.Reflection
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Linq

Partial Module Global_Utils

#Region "Internal Module Variables for HS API Support"
#End Region

    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String
        Dim s As String
        Dim p, pold, iis As Integer
        s = ""
        On Error Resume Next
        pold = 1
        iis = 1
        Do
            ' Fields are counted from 1. An index of 0 or below, or one past the last field,
            ' returns "". MidString("12:30:05", 2, ":") gives "30".
            p = InStr(pold, st, sep)
            If p Then
                If iis = index Then
                    s = Mid(st, pold, p - pold)
                    MidString = s
                    Exit Function
                Else
                    iis = iis + 1
                    pold = p + Len(sep)
                End If
            Else
                Exit Do
            End If
        Loop
        If iis = index Then
            s = Mid(st, pold)
        Else
            s = ""
        End If
        MidString = s
    End Function

    Public Function FixQuotes(ByVal st As String)
        ' The loop repeats until no double quote is left in the string.
        While (InStr(1, st, Chr(34)) <> 0)
            st = FindReplace(st, Chr(34), "&quot;", 1)
        End While

        Return st
    End Function

    Public Function FindLine(ByVal st As String, ByVal lnum As Integer) As String
        Dim l As Integer

        l = 1
        Dim f = 1
        Do
            If (l = lnum) Then
                Dim t = InStr(f, st, vbLf)
                If t > f Then
                    FindLine = Mid(st, f, t - f)
                    Exit Function
                Else
                    FindLine = Mid(st, f)
                    Exit Function
                End If
            End If
            ' Lines are split on vbLf and counted from 1. A vbCr before the vbLf stays on the
            ' returned line.
            f = InStr(f, st, vbLf)
            If f = 0 Then
                ' If lnum is past the last line, or below 1, the whole string is returned, not an
                ' empty one.
                FindLine = st
                Exit Function
            End If
            l = l + 1
            f = f + 1
        Loop
    End Function

    Public Function ConvertToSecs(ByVal sec_str As String) As Integer
        Dim tsecs As Integer
        Dim st As String
        st = ""
        On Error Resume Next
        ' All three fields are required. "1:30" returns 0 because there is no seconds field.
        ' "01:30:05" gives 3600 + 1800 + 5 = 5405.
        st = MidString(sec_str, 1, ":")
        If st = "" Then
            Return 0
        End If
        ' Val reads leading digits and stops at the first other character.
        tsecs = CInt(Val(st) * 3600.0)

        st = MidString(sec_str, 2, ":")
        If st = "" Then
            Return 0
        End If
        tsecs = CInt(tsecs + Val(st) * 60.0)

        st = MidString(sec_str, 3, ":")
        If st = "" Then
            Return 0
        End If
        tsecs = CInt(tsecs + Val(st))
        Return tsecs
    End Function

    Public Function ExtractTag(ByVal tagstr As String) As String
        Dim t1 As Integer = InStr(1, tagstr, "<")
        If t1 Then
            Dim t2 As Integer = InStr(t1, tagstr, ">")
            If t2 = 0 Then Return ""
            ' Returns the first tag including its brackets. For example, "a<b>c" gives "<b>".
            ExtractTag = Mid(tagstr, t1, t2 - t1 + 1)
        Else
            ExtractTag = ""
        End If
    End Function

    ''' <summary>
    ''' Removes HTML from a string
    ''' </summary>
    ''' <param name="retbuf">String to remove HTML from</param>
    Public Function StripHTML(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String

        Dim tStr As String

        If StringIsNullOrEmpty(retbuf) Then Return ""

        Try

            ' Removes any run between < and > that contains no other bracket. &nbsp; is removed
            ' outright, not replaced with a space.
            tStr = System.Text.RegularExpressions.Regex.Replace(retbuf, "<[^<>]+>", "")
            tStr = tStr.Replace("&nbsp;", "")
            Return tStr

        Catch ex As Exception
            WriteMon("Error", "Removing HTML from a string resulted in an exception: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_SERVER("Error, removing HTML from a string resulted in an exception.  Source = " & retbuf)
            fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
            ' On failure the input is returned unchanged.
            Return retbuf
        End Try

    End Function

    ''' <summary>
    ''' Removes Script Block from a string
    ''' </summary>
    ''' <param name="retbuf">String to remove Script Block from</param>
    Public Function StripHTMLScript(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String

        If StringIsNullOrEmpty(retbuf) Then Return ""

        Try
            ' Only script blocks whose body contains no '>' character match this pattern and are
            ' removed.
            Dim patScriptBlocks As String = "((<[\s\/]*script\b[^>]*>)([^>]*)(<\/script>))"
            Return System.Text.RegularExpressions.Regex.Replace(retbuf, patScriptBlocks, "")
        Catch ex As Exception
            WriteMon("Error", "Removing Script HTML from a string resulted in an exception: " & ex.Message, "", 0, "HomeSeer", 0, True)
            fDEBUG_SERVER("Error, removing Script HTML from a string resulted in an exception.  Source = " & retbuf)
            fDEBUG_SERVER("Error,   (Continued).                                      Exception = " & ex.Message)
            Return retbuf
        End Try

    End Function

    Public Sub SortAscending(ByRef ValueList() As Pair)
        On Error Resume Next
        Dim insertval As String
        Dim insertname As String
        Dim insertat As Integer
        ' Only elements 0 to UBound-1 are copied, sorted and written back. The last element stays
        ' where it is.
        Dim tList(UBound(ValueList) - 1) As Pair
        Dim DoneFlag As Boolean
        Dim j, i As Integer

        For j = 0 To UBound(ValueList) - 1
            tList(j).Name = ValueList(j).Name
            tList(j).Value = ValueList(j).Value
        Next j
        insertat = 1
        For i = 1 To UBound(tList)
            insertval = tList(i).Value
            insertname = tList(i).Name
            If i <> 1 Then insertat = i
            Do While Not DoneFlag
                ' Names compare case-insensitively. Because of >=, an item moves in front of
                ' earlier items with an equal name.
                If tList(insertat - 1).Name.ToLower >= insertname.ToLower Then
                    insertat = insertat - 1
                    If insertat = 0 Then
                        For j = i To insertat Step -1
                            If j = 0 Then Exit For
                            tList(j).Name = tList(j - 1).Name
                            tList(j).Value = tList(j - 1).Value
                        Next j
                        tList(insertat).Name = insertname
                        tList(insertat).Value = insertval
                        DoneFlag = True
                    End If
                Else
                    For j = i To insertat Step -1
                        If j = 0 Then Exit For
                        tList(j).Name = tList(j - 1).Name
                        tList(j).Value = tList(j - 1).Value
                    Next j
                    tList(insertat).Value = insertval
                    tList(insertat).Name = insertname
                    DoneFlag = True
                End If

            Loop
            DoneFlag = False
        Next i
        For j = 0 To UBound(ValueList) - 1
            ValueList(j).Name = tList(j).Name
            ValueList(j).Value = tList(j).Value
        Next j
    End Sub

    ''' <summary>
    ''' Formats a DateTime in a fixed format to be parsable always regardless of locale.
    ''' </summary>
    ''' <param name="dt">Date to convert to string in fixed format</param>
    ''' <returns>String. Format as YYYY-M-D-H-m-s.</returns>
    Friend Function DateToStringHSFormat(ByVal dt As Date) As String
        ' DateTime parts are always Gregorian numbers, so the text does not depend on the current
        ' culture. Fields are not zero-padded. The parser below splits on "-", so the width of
        ' each field does not matter.
        Return dt.Year.ToString() & "-" & dt.Month.ToString() & "-" & dt.Day.ToString() & "-" & dt.Hour.ToString() & "-" & dt.Minute.ToString() & "-" & dt.Second.ToString()
    End Function

    ''' <summary>
    ''' Attempts to parse a date in a fixed format.
    ''' </summary>
    ''' <param name="s">String. Date to parse in fixed format of YYYY-M-D-H-m-s.</param>
    ''' <returns>Date extracted from string, will be <c>DateTime.MinValue</c> if conversion failed.</returns>
    Friend Function DateFromStringHSFormat(ByVal s As String) As DateTime
        If (s Is Nothing) Then Return DateTime.MinValue
        If (String.IsNullOrEmpty(s.Trim())) Then Return DateTime.MinValue
        If Not (s.Contains("-")) Then Return DateTime.MinValue

        Dim parts() As String = s.Split("-"c)
        If (parts Is Nothing) Then Return DateTime.MinValue
        If (parts.Length <> 6) Then Return DateTime.MinValue

        Dim Nums(5) As Integer
        For i = 0 To 5
            Try
                ' A part that is not a whole number becomes 0 instead of failing.
                Nums(i) = Convert.ToInt32(parts(i))
            Catch ex As Exception
                Nums(i) = 0
            End Try
        Next

        ' Year, month and day cannot be 0, but hour, minute and second may be.
        If (Nums(0) = 0) Then Return DateTime.MinValue
        If (Nums(1) = 0) Then Return DateTime.MinValue
        If (Nums(2) = 0) Then Return DateTime.MinValue

        Dim ret As DateTime = DateTime.MinValue

        Try
            ret = New DateTime(Nums(0), Nums(1), Nums(2), Nums(3), Nums(4), Nums(5))
        Catch ex As Exception
            ret = DateTime.MinValue
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Delay execution of a function for a period of time
    ''' </summary>
    ''' <param name="secs">Period in seconds</param>
    Public Sub wait(ByVal secs As Integer)
        Dim sndtime As DateTime
        ' Timing uses the wall clock, so changing the system time lengthens or shortens the wait.
        ' A value of zero or less returns after one pass.
        sndtime = Now
        Do
            System.Threading.Thread.Sleep(1)
            ' On the window's thread DoEvents keeps the form responsive during the wait. Other
            ' events, including ones that call wait again, can run before this returns. Sleep(1)
            ' keeps the loop from spinning the CPU.
            Application.DoEvents()
        Loop Until DateDiff(DateInterval.Second, sndtime, Now) >= secs

    End Sub

    ''' <summary>
    ''' Delay execution of a function for a period of time
    ''' </summary>
    ''' <param name="secs">Period in seconds</param>
    Public Sub wait(ByVal secs As Double)
        Dim sndtime As DateTime
        sndtime = Now.AddMilliseconds(secs * 1000)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until Now >= sndtime

    End Sub

    ''' <summary>
    ''' Delay execution of a function for a period of time
    ''' </summary>
    ''' <param name="ms">Period in milliseconds</param>
    Public Sub waitms(ByVal ms As Integer)
        Dim sndtime As DateTime
        sndtime = Now.AddMilliseconds(ms)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until Now >= sndtime

    End Sub

    ''' <summary>
    ''' Delay execution of a function for a period of time
    ''' </summary>
    ''' <param name="ms">Period in milliseconds</param>
    Public Sub waitms(ByVal ms As Double)
        Dim sndtime As DateTime
        sndtime = Now.AddMilliseconds(ms)
        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Loop Until Now >= sndtime

    End Sub

    Public Sub SetSecOffset(ByRef Trig As Classes.EvTrig_TIME)
        If Trig Is Nothing Then Return

        ' Rnd() returns a value in [0,1), so this draws a whole number from 0 to
        ' 2*gSecurityOffset. With gSecurityOffset = 5 the draw is 0..10.
        Dim seconds As Integer = CInt(Int((gSecurityOffset * 2 - 0 + 1) * Rnd() + 0))
        ' Draws above the offset fold down to 2*offset minus the draw, and the others are negated.
        ' With offset 5, draws 6..10 give 4..0 and draws 0..5 give 0..-5. The result spans -5..4,
        ' and zero comes up twice as often as any other value.
        If seconds > gSecurityOffset Then
            seconds = gSecurityOffset * 2 - seconds
        Else
            seconds = -seconds
        End If
        Trig.security_offset = CShort(seconds)
    End Sub

    Public Function nSigned(ByVal lUnsignedInt As Integer) As Integer
        ' This is a 16-bit two's-complement reading: 65535 gives -1 and 32768 gives -32768. Values
        ' outside 0..65535 give 0.
        If lUnsignedInt > 65535 Or lUnsignedInt < 0 Then Return 0
        If lUnsignedInt > 32767 Then
            Return lUnsignedInt - 65536
        Else
            Return lUnsignedInt
        End If
    End Function

    Public Function lUnsigned(ByVal nSignedInt As Integer) As Integer
        Dim unsigned As Integer
        If nSignedInt < 0 Then
            ' This is the reverse of nSigned: -1 gives 65535. Input below -65536 or above 65535
            ' gives 0.
            unsigned = nSignedInt + 65536
        Else
            unsigned = nSignedInt
        End If
        If unsigned > 65535 Or unsigned < 0 Then unsigned = 0
        Return unsigned
    End Function

    ''' <summary>
    ''' Generates a unique Device Reference Value
    ''' </summary>
    ''' <returns>Integer</returns>
    ''' <remarks>Returns an unused <c>ref</c> for a <c>DeviceClass</c>. Value will be between 2 and 9999, or -1 when there are too many devices.</remarks>
    Public Function GenDevRef() As Integer

        ' This is checked before the lock is taken. A result of -1 means no ref was issued.
        If DeviceListSync.Count > 9000 Then
            'system is limited to 9000 devices
            WriteMon("Error", "Too many devices, cannot create more than 9000 devices", "", 0, "HomeSeer", 0, True)
            Return -1 ' as opposed to False
        End If

        Dim cnt_ref As Integer
        ' Every read and update of GenDevRef_LastUsed happens under this lock, so two callers
        ' cannot be handed the same ref. GenRefLock must already hold an object, because SyncLock
        ' on Nothing throws.
        SyncLock GenRefLock

GetNextAvail:
            If GenDevRef_LastUsed = 0 Then
                cnt_ref = 2
                GenDevRef_LastUsed = cnt_ref
            Else
                cnt_ref = GenDevRef_LastUsed
                cnt_ref = cnt_ref + 1
                GenDevRef_LastUsed = cnt_ref
                ' Refs count up to 9999 and then wrap back to 2. Any ref still in use is skipped
                ' by the checks below.
                If cnt_ref > 9999 Then
                    cnt_ref = 2
                    GenDevRef_LastUsed = cnt_ref
                End If
            End If

            ' GenDevRef_LastUsed is public. A value below 1 set elsewhere gives a candidate below
            ' 2, which is retried until counting reaches 2.
            If cnt_ref < 2 Then GoTo GetNextAvail

            ' With no devices loaded, the candidate is returned at once, without being reserved or
            ' saved.
            If DeviceListSync.Count = 0 Then Return cnt_ref

            ' Device keys are "K" followed by the ref, the same form CheckDvRefUnused looks up.
            Dim s As String = "K" & cnt_ref.ToString
            If DeviceListSync.ContainsKey(s) Then GoTo GetNextAvail

            If dvRefReserved Is Nothing Then
                dvRefReserved = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Integer)
            End If
            ' A ref issued earlier stays reserved here even before a device with that ref appears
            ' in the list, so it is not handed out twice.
            If dvRefReserved.ContainsKey(cnt_ref) Then GoTo GetNextAvail

            Try
                dvRefReserved.TryAdd(cnt_ref, cnt_ref) 'should not fail
            Catch ex As Exception

            End Try

            SaveConfigSetting("HomeSeer", "Settings", "LastDevRef", cnt_ref.ToString, False, "")
            Return cnt_ref

        End SyncLock

    End Function


    ''' <summary>
    ''' Generate HTML code to set a cookie
    ''' </summary>
    ''' <param name="Name">Name of cookie</param>
    ''' <param name="Value">Value to set to cookie</param>
    ''' <param name="expire">Time when cookie expires</param>
    ''' <param name="path">Path cookie is good for, use "/" for all pages on server</param>
    ''' <param name="secure">Unimplmented but reserved for cookie that is encrypted</param>
    ''' <returns>HTML Code as String</returns>
    ''' <remarks>
    ''' Expire Time may be any time format that returns a valid date when passed to the DateTime.Parse() function, or a string already containing GMT
    ''' </remarks>
    Public Function GenCookieString_Real(ByVal Name As String, ByVal Value As String, Optional ByVal expire As String = "", Optional ByVal path As String = "/", Optional ByVal secure As Boolean = False) As String
        'script example:
        '<meta http-equiv="Set-Cookie" content="cookiename=cookievalue; expires=Wed, 31-Dec-03 12:00:00 GMT; path=/">
        If Name Is Nothing Then Return ""
        If Value Is Nothing Then Return ""
        If Name.Trim = "" Then Return ""
        If Value.Trim = "" Then Return ""

        Dim bIsError As Boolean = False
        Dim ETime As DateTime
        Try
            If expire Is Nothing Then expire = ""
            If expire.Trim <> "" Then
                ' An expire value that already contains GMT is passed through unchanged.
                If InStr(expire.ToUpper, "GMT") = 0 Then
                    Try
                        ETime = DateTime.Parse(expire)
                    Catch ex As Exception
                        bIsError = True
                    End Try
                    ' An unparsable expire time drops the expires attribute, which makes this a
                    ' session cookie.
                    If bIsError Then
                        expire = ""
                    Else
                        ' "U" writes the parsed time as universal (UTC) time. CDate reads it back,
                        ' so the expires text is in GMT as cookies require. Day and month names
                        ' come from the current culture.
                        expire = Format(ETime, "U")
                        ETime = CDate(expire)
                        expire = Format(ETime, "ddd, dd-MMM-yyyy HH:mm:ss") & " GMT"
                    End If
                End If
            End If

            Dim sOut As String = "<meta http-equiv=""Set-Cookie"" content="""

            ' Name and value are URL-encoded as UTF-8. Path is written as given.
            sOut &= HttpUtility.UrlEncode(Name, System.Text.Encoding.UTF8) & "=" & HttpUtility.UrlEncode(Value, System.Text.Encoding.UTF8) & ";"
            If expire.Trim <> "" Then sOut &= " expires=" & expire & ";"
            sOut &= " path=" & path & ";"

            sOut &= """>"
            Return sOut
        Catch ex As Exception
            WriteMon("Error", "Exception generating cookie " & Name & " at line " & Erl.ToString & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return ""

    End Function

    Public Function CheckEvRefUnused(ByRef ref As Integer) As Boolean
        'new style event manager API usage
        Dim e As New Classes.EventClass
        e = Nothing

        ' GetEvent is only called when at least one event exists. Otherwise the ref counts as
        ' unused.
        If EventManager.Count() > 0 Then
            e = EventManager.GetEvent(ref)
        End If

        If e Is Nothing Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function CheckDvRefUnused(ByRef ref As Integer) As Boolean
        Dim d As Classes.DeviceClass = Nothing
        On Error Resume Next
        d = Nothing

        ' Any error in this lookup leaves d as Nothing, so the ref counts as unused.
        d = CType(DeviceListSync.Item("K" & ref.ToString()), Classes.DeviceClass)

        If d Is Nothing Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Function GetSystemUpTime() As String
        ' attempt to return UpTime
        Dim sUpTime As String
        sUpTime = FormatInterval(gProgStartTime, Date.Now, "D H M S")
        Return (sUpTime)
    End Function

    Public Function GetDatePrefix(ByVal dt As DateTime) As String
        'Returns "Today" or "Yesterday" or "Tomorrow" for given date
        'otherwise returns name of day of week if date is less than one week ago or in the future, else ""

        Dim cal As Calendar = CultureInfo.InvariantCulture.Calendar

        If dt.Date = Date.Today Then
            Return "Today"
        ElseIf DateDiff(DateInterval.Day, dt.Date, Date.Today) = 1 Then
            Return "Yesterday"
        ElseIf DateDiff(DateInterval.Day, dt.Date, Date.Today) = -1 Then
            Return "Tomorrow"
        ElseIf DateDiff(DateInterval.Day, dt.Date, Date.Today) < 7 Then
            Return cal.GetDayOfWeek(dt).ToString
        Else
            Return ""
        End If

    End Function

    Public Function FormatDate(ByVal dt As DateTime, Optional ByVal secs As Boolean = False) As String
        'preferred date string format, all uses should subscribe to this

        Dim s As String

        ' Nothing compares equal to DateTime.MinValue. Both it and the OLE Automation zero date
        ' are treated as no date.
        If dt = Nothing Or dt = DateTime.FromOADate(0) Then Return ""

        If dt.Date = Date.Today Then
            s = "Today"
        ElseIf DateDiff(DateInterval.Day, dt.Date, Date.Today) = 1 Then
            s = "Yesterday"
        ElseIf DateDiff(DateInterval.Day, dt.Date, Date.Today) = -1 Then
            s = "Tomorrow"
        Else
            s = dt.ToShortDateString
        End If

        If secs Then
            s = s & " " & dt.ToLongTimeString
        Else
            s = s & " " & dt.ToShortTimeString
        End If

        Return s

    End Function

    Public Function FormDropDown(ByRef label As String, ByRef Field_Name As String, ByRef options As Pair(), ByRef option_count As Integer, ByRef selected As Integer, Optional ByRef OnChange As Boolean = False, Optional ByRef Disabled As Boolean = False) As String
        Dim FormDropDown_result As New StringBuilder
        Dim i As Integer
        Dim s As String = ""
        Dim phrase As String = ""
        Dim Disable As String = ""

        On Error Resume Next
        ' A non-empty label is placed on its own line above the list.
        If label <> "" Then phrase = "<br>"
        If Disabled Then
            Disable = "DISABLED "
        End If
        FormDropDown_result.Append(label & phrase)
        If OnChange Then
            FormDropDown_result.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & Disable & "size=""1"" onchange=""submit();"">" & vbCrLf)
        Else
            FormDropDown_result.Append("<select class=""formdropdown"" name=""" & Field_Name & """ " & Disable & "size=""1"">" & vbCrLf)
        End If
        ' option_count, not the array length, sets how many options are written.
        For i = 0 To option_count - 1
            ' Marks the option whose index equals selected. A selected value outside
            ' 0..option_count-1 leaves none marked.
            If i = selected Then s = "selected " Else s = ""
            ' Names and values are written into the markup as given, so any HTML encoding must be
            ' done before calling.
            FormDropDown_result.Append("<option " & s & "value=""" & options(i).Value & """>" & options(i).Name & "</option>" & vbCrLf)
        Next i
        FormDropDown_result.Append("</select>" & vbCrLf)

        Return FormDropDown_result.ToString

    End Function

    Public Function FormatInterval(ByVal dtmStart As System.DateTime, ByVal datend As System.DateTime, Optional ByVal strFormat As String = "D H M S") As String
        'Dimensions the variables required.
        Dim interval As Single
        Dim days As Single
        Dim hours As Integer
        Dim minutes As Integer
        Dim sec As Integer
        Dim roundHours As Integer
        Dim roundMinutes As Integer
        Dim dayPart As String = ""
        Dim hourPart As String = ""
        Dim minPart As String = ""
        Dim secPart As String = ""
        Dim result As String = ""
        Dim totalDays As Integer
        Dim totalHours As Integer
        Dim totalMinutes As Integer
        Dim timeSeparator As String = ""

        timeSeparator = ":"

        'Total number of minutes between the start time and the end time.
        Dim dtDiff As New TimeSpan
        dtDiff = datend.Subtract(dtmStart)
        ' Total seconds are rounded to a whole number and then turned into minutes. Hours and days
        ' below are derived from this one value.
        interval = Convert.ToInt32(dtDiff.TotalSeconds) / 60
        Dim hrs As Single = interval / 60

        'Days that have passed, due to division by 60*24.
        days = hrs / 24
        totalDays = Int(days)
        totalHours = Int(hrs)
        totalMinutes = Int(interval)

        'Hours that have passed minus the hours represented by totalDays.
        hours = Int((days - totalDays) * 24)

        'Minutes that have passed minus the minutes represented by totalHours.
        minutes = Int((hrs - totalHours) * 60)
        sec = CShort((interval - totalMinutes) * 60)

        'Rounded hours and minutes, for formats that leave out the smaller unit.
        roundHours = hours - CShort(minutes > 30)
        ' Same rounding for minutes: 10 minutes 31 seconds shows as 11 minutes in formats without
        ' seconds.
        roundMinutes = minutes - CShort(sec > 30)
        ' A rounded-up 60 minutes carries into the hour, and 24 hours into the day.
        Dim rHours As Integer = hours
        Dim rTotalHours As Integer = totalHours
        Dim rDays As Integer = totalDays
        If roundMinutes = 60 Then
            roundMinutes = 0
            rHours += 1
            rTotalHours += 1
            If rHours = 24 Then
                rHours = 0
                rDays += 1
            End If
        End If
        Dim rDayPart As String = If(rDays = 1, "Day", "Days")
        dayPart = "Days"
        hourPart = "Hours"
        minPart = "Minutes"
        secPart = "Seconds"

        If totalDays = 1 Then dayPart = "Day"
        Select Case strFormat

            Case "D H"
                If roundHours = 1 Then hourPart = "Hour"
                result = totalDays & " " & dayPart & " " & roundHours & " " & hourPart

            Case "D H M"
                If rHours = 1 Then hourPart = "Hour"
                If roundMinutes = 1 Then minPart = "Minute"
                result = rDays & " " & rDayPart & " " & rHours & " " & hourPart & " " & roundMinutes & " " & minPart

            Case "D H M S"
                If hours = 1 Then hourPart = "Hour"
                If minutes = 1 Then minPart = "Minute"
                If sec = 1 Then secPart = "Second"
                result = totalDays & " " & dayPart & " " & hours & " " & hourPart & " " & minutes & " " & minPart & " " & sec & " " & secPart

            Case "D H:MM"
                result = rDays & " " & rDayPart & " " & rHours & timeSeparator & Format(roundMinutes, "00")

            Case "D HH:MM"
                result = rDays & " " & rDayPart & " " & Format(rHours, "00") & timeSeparator & Format(roundMinutes, "00")

            Case "D HH:MM:SS"
                result = totalDays & " " & dayPart & " " & Format(hours, "00") & timeSeparator & Format(minutes, "00") & timeSeparator & Format(sec, "00")

            Case "H M"
                If rTotalHours = 1 Then hourPart = "Hour"
                If roundMinutes = 1 Then minPart = "Minute"
                result = rTotalHours & " " & hourPart & " " & roundMinutes & " " & minPart

            Case "H:MM"
                result = rTotalHours & timeSeparator & Format(roundMinutes, "00")

            Case "H:MM:SS"
                result = totalHours & timeSeparator & Format(minutes, "00") & timeSeparator & Format(sec, "00")

            Case "M S"
                If totalMinutes = 1 Then minPart = "Minute"
                If sec = 1 Then secPart = "Second"
                result = totalMinutes & " " & minPart & " " & sec & " " & secPart

            Case "M:SS"
                result = totalMinutes & timeSeparator & Format(sec, "00")

            ' Any format string not listed gives an empty result.
            Case Else
                result = ""

        End Select

        Return result

    End Function
    Public Function SecondsToTimeString(ByVal secs As Integer) As String 'converts seconds to hh:mm:ss
        Dim sTimeString As String = "" 'holds time string returned
        If secs < 60 Then
            ' Any value below 60, including every negative one, is returned as a plain count of
            ' seconds. For example, -90 gives "90".
            Return System.Math.Abs(secs).ToString
        End If
        Dim ts As New TimeSpan(0, 0, System.Math.Abs(secs)) 'Converts secs to a TimeSpan value
        ' 3725 seconds gives "1:02:05", and 125 seconds gives "2:05".
        If ts.TotalHours >= 1 Then  'Always convert to hh:mm:ss format
            sTimeString = (ts.Days * 24 + ts.Hours).ToString & ":"
            sTimeString = sTimeString & IIf(Len(ts.Minutes.ToString) = 1, "0" & ts.Minutes.ToString, ts.Minutes.ToString) & ":"
            sTimeString = sTimeString & IIf(Len(ts.Seconds.ToString) = 1, "0" & ts.Seconds.ToString, ts.Seconds.ToString)

        ElseIf ts.Minutes > 0 Then  'Always convert to mm:ss format
            sTimeString = ts.Minutes.ToString & ":"
            sTimeString = sTimeString & IIf(Len(ts.Seconds.ToString) = 1, "0" & ts.Seconds.ToString, ts.Seconds.ToString)
        Else 'must be less than 1 minute.  Only report seconds
            sTimeString = ts.Seconds.ToString
        End If
        Return sTimeString
    End Function

End Module
