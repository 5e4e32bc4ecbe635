' Packs plugin-side happenings (string, value, speaker, voice, log and audio changes) into
' positional object arrays and hands them to hsiface.SendEventCallBack, sending nothing while
' hsiface is Nothing. Value events first pass both values through SetDecPlacesForDouble, which
' finds the device by its "K" key and takes the rounding from its first status pair. The date
' helpers share one core, DateStringReplaceWildcards, which fills placeholder letters in a date
' string with parts of the current date. The other date helpers parse, list, summarize or rebuild
' such strings on top of it. The rounding helpers cut DateTime and TimeSpan ticks to whole days,
' hours, minutes or seconds.
Imports System.Web
Imports System.Web.HttpUtility
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.Trigger
Imports System.Runtime.Serialization
Imports System.Globalization
Imports Scheduler.Conditions
Imports System.IO
Imports Newtonsoft.Json
Imports System.Security
Imports System.Data.SQLite
Imports System.Reflection

Partial Module Global_Utils

    ''' <summary>
    ''' The payload is event code, device address, new string and device ref; an exception while
    ''' reading HSAddress is caught so the event still goes out with an empty address.
    ''' </summary>
    Public Sub SetStringChangeEvent(ByRef dv As Classes.DeviceClass, strval As String)
        Dim EO(3) As Object
        Try
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.STRING_CHANGE)
            Try
                EO(1) = dv.HSAddress
            Catch ex As Exception
                EO(1) = ""
            End Try
            EO(2) = strval
            EO(3) = dv.HSRef
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.STRING_CHANGE, EO)
            End If
        Catch ex As Exception
            ' Errors are swallowed, and they are not even logged once gInShutDown is set.
            If Not gInShutDown Then WriteMon("Error", "In SetStringChangeEvent: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' The payload order is event code, host, instance, connect status and IP address.
    ''' </summary>
    Public Sub SetSpeakerConnectEvent(host As String, instance As String, cStatus As Short, IPAddr As String)
        Dim EO(4) As Object
        Try
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT)
            EO(1) = host
            EO(2) = instance
            EO(3) = cStatus
            EO(4) = IPAddr
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.SPEAKER_CONNECT, EO)
            End If
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetSpeakerConnectEvent: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    Public Sub SetVoiceRecChange(VR As String, Host As String)
        ' A missing voice-recognition string raises no event, and a Nothing host becomes an empty
        ' string.
        If StringIsNullOrEmpty(VR) Then Exit Sub
        If String.IsNullOrEmpty(Host) Then Host = ""
        Dim EO() As Object
        ReDim EO(2)
        Try
            ' Slot 0 holds the literal 4096, not CInt of the enum as the other senders use.
            EO(0) = 4096
            EO(1) = VR
            EO(2) = Host
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.VOICE_REC, EO)
            End If
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetVoiceRecChange: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns dval unchanged when the device can't be found. Otherwise the first pair whose
    ''' ControlStatus is Both or Status decides: a Range pair supplies RangeStatusDecimals, and any
    ''' other pair type returns dval unrounded. With no such pair the default of 3 decimals is used,
    ''' so 21.45678 becomes 21.457, and a range pair with 1 decimal gives 21.5.
    ''' </summary>
    Public Function SetDecPlacesForDouble(dvref As Integer, dval As Double) As Double
        Dim dv As Classes.DeviceClass
        Dim dec_places As Integer
        Try
            ' Devices are keyed by "K" plus the ref, so ref 123 looks up "K123"; a failed lookup
            ' counts as no device.
            dv = DeviceListSync("K" & dvref.ToString)
        Catch
            dv = Nothing
        End Try
        If dv Is Nothing Then Return dval
        dec_places = 3
        If Not dv.VSPairs Is Nothing AndAlso dv.VSPairs.Count > 0 Then
            Dim vspair As VSVGPairs.VSPair
            For Each vspair In dv.VSPairs.GetAllPairs()
                If vspair.ControlStatus = ePairStatusControl.Both Or vspair.ControlStatus = ePairStatusControl.Status Then
                    If vspair.PairType = VSVGPairs.VSVGPairType.Range Then
                        dec_places = vspair.RangeStatusDecimals
                        Exit For
                    Else
                        Return dval
                    End If
                End If
            Next
        End If
        ' Math.Round with no mode rounds midpoints to even, so 2.5 at 0 decimals gives 2.
        Return Math.Round(dval, dec_places)
    End Function

    ''' <summary>
    ''' Slot 0 carries the device's HSCode rather than an event code, and the values are sent
    ''' unrounded; there is no Try, so exceptions reach the caller.
    ''' </summary>
    Public Sub SetValueStringChangeRunScript(ByRef dv As Classes.DeviceClass, new_value As Double, old_value As Double)
        If dv Is Nothing Then Exit Sub
        Dim EO(4) As Object
        EO(0) = dv.HSCode
        EO(1) = dv.HSAddress
        EO(2) = new_value
        EO(3) = old_value
        EO(4) = dv.HSRef
        If Not hsiface Is Nothing Then
            hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.RUN_SCRIPT_SPECIAL, EO)
        End If
    End Sub

    Public Sub SetValueChange(ByRef dv As Classes.DeviceClass, new_value As Double, old_value As Double)
        If dv Is Nothing Then Exit Sub
        Dim EO(4) As Object
        Try
            ' Both values are rounded to the device's status decimals before sending, so listeners
            ' get the same precision the device shows.
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE)
            EO(1) = dv.HSAddress
            EO(2) = Global_Utils.SetDecPlacesForDouble(dv.HSRef, new_value)
            EO(3) = Global_Utils.SetDecPlacesForDouble(dv.HSRef, old_value)
            EO(4) = dv.HSRef
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, EO)
            End If
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetValueChange: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    Public Sub SetValueSet(ByRef dv As Classes.DeviceClass, new_value As Double, old_value As Double)
        If dv Is Nothing Then Exit Sub
        Dim EO(4) As Object
        Try
            ' Slot 0 holds the literal 2048 rather than a converted enum value.
            EO(0) = 2048
            EO(1) = dv.HSAddress
            EO(2) = Global_Utils.SetDecPlacesForDouble(dv.HSRef, new_value)
            EO(3) = Global_Utils.SetDecPlacesForDouble(dv.HSRef, old_value)
            EO(4) = dv.HSRef
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.VALUE_SET, EO)
            End If
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetValueChange: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    Public Sub SetLogEvent(log_date_time As System.DateTime, log_class As String, log_data As String, color As String, Pri As Integer, sFrom As String, ErrorCode As Integer)
        ' Nine slots: slot 1 is the timestamp as a current-culture string and slot 8 the DateTime
        ' itself, and Nothing text fields are sent as empty strings.
        Dim EO(8) As Object
        Try
            If log_class Is Nothing Then log_class = ""
            If log_data Is Nothing Then log_data = ""
            If color Is Nothing Then color = ""
            If sFrom Is Nothing Then sFrom = ""
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.LOG)
            EO(1) = log_date_time.ToString
            EO(2) = log_class
            EO(3) = log_data
            EO(4) = color
            EO(5) = Pri
            EO(6) = sFrom
            EO(7) = ErrorCode
            EO(8) = log_date_time
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.LOG, EO)
            End If
        Catch ex As Exception
            ' Failures here are written to the console and not through WriteMon.
            If Not gInShutDown Then Console.WriteLine("Error In SetLogEvent: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    Public Sub SetAudioEvent(started As Boolean, device As Integer, host As String, instance As String)
        Dim EO(4) As Object
        Try
            ' The payload is event code, started flag, device number, host and instance.
            EO(0) = CInt(HomeSeerAPI.Enums.HSEvent.AUDIO)
            EO(1) = started
            EO(2) = device
            EO(3) = host
            EO(4) = instance
            If Not hsiface Is Nothing Then
                hsiface.SendEventCallBack(HomeSeerAPI.Enums.HSEvent.AUDIO, EO)
            End If
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetAudioEvent: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' The result is the input upper-cased with placeholders filled from today's date. In culture
    ''' "M/d/yyyy", "M/D/Y" becomes today's month number, "/", today's day number, "/", the
    ''' four-digit year, while "12/D/Y" keeps 12 as the month. The day number is not zero-padded.
    ''' </summary>
    Public Function DateStringReplaceWildcards(DS As String) As String
        Dim i As Integer
        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""
        Dim ci As CultureInfo = CultureInfo.CurrentCulture
        Dim DSU As String = DS.ToUpper.Trim, DMs As String = ""
        Dim sFormat As String = ci.DateTimeFormat.ShortDatePattern
        Dim sMonthNames() As String = ci.DateTimeFormat.MonthNames
        Dim sMonthNamesShort() As String = ci.DateTimeFormat.AbbreviatedMonthNames
        Dim iMon As Integer = -1, sMon As String = ""
        Dim sDayNames() As String = ci.DateTimeFormat.DayNames
        Dim sDayNamesShort() As String = ci.DateTimeFormat.AbbreviatedDayNames
        Dim iDay As Integer = -1, sDay As String = ""
        ' Only when the short-date pattern uses day names, the first full (then abbreviated) day
        ' name in DS is masked with letter runs so its letters aren't later read as D, M or Y
        ' placeholders.
        If sFormat.Contains("ddd") Or sFormat.Contains("dddd") Then
            For i = 0 To UBound(sDayNames)
                If DS.Contains(sDayNames(i)) Then
                    iDay = i + 1
                    sDay = sDayNames(i)
                    DS = Replace(DS, sDayNames(i), "AAAAA")
                    DSU = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If iDay < 0 Then
                For i = 0 To UBound(sDayNamesShort)
                    If DS.Contains(sDayNamesShort(i)) Then
                        iDay = i + 1
                        sDay = sDayNamesShort(i)
                        DS = Replace(DS, sDayNamesShort(i), "AAAA")
                        DSU = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If
        ' Month names get the same masking with XXXXX, and the matched name is kept in sMon so it
        ' is restored at the end.
        If sFormat.Contains("MMM") Or sFormat.Contains("MMMM") Then
            For i = 0 To 11
                If DS.Contains(sMonthNames(i)) Then
                    iMon = i + 1
                    sMon = sMonthNames(i)
                    DS = Replace(DS, sMonthNames(i), "XXXXX")
                    DSU = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If iMon < 0 Then
                For i = 0 To 11
                    If DS.Contains(sMonthNamesShort(i)) Then
                        iMon = i + 1
                        sMon = sMonthNamesShort(i)
                        DS = Replace(DS, sMonthNamesShort(i), "XXXXX")
                        DSU = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If
        ' MM is tested before M because any MM also contains M; the branch replaces every
        ' occurrence, and the current month is written as a full name, abbreviation or number to
        ' match the culture pattern.
        If DSU.Contains("MM") Then
            If sFormat.Contains("MMMM") Then
                DSU = Replace(DSU, "MM", "XXXXX")
                sMon = sMonthNames(Month(Now) - 1)
            ElseIf sFormat.Contains("MMM") Then
                DSU = Replace(DSU, "MM", "XXXXX")
                sMon = sMonthNamesShort(Month(Now) - 1)
            Else
                DSU = Replace(DSU, "MM", "XXXXX")
                sMon = Month(Now).ToString
            End If
        ElseIf DSU.Contains("M") Then
            If sFormat.Contains("MMMM") Then
                DSU = Replace(DSU, "M", "XXXXX")
                sMon = sMonthNames(Month(Now) - 1)
            ElseIf sFormat.Contains("MMM") Then
                DSU = Replace(DSU, "M", "XXXXX")
                sMon = sMonthNamesShort(Month(Now) - 1)
            Else
                DSU = Replace(DSU, "M", "XXXXX")
                sMon = Month(Now).ToString
            End If
        End If
        ' Only the first D or DD becomes the BBBBB marker, and any masked day name is replaced by
        ' today's name, so day number and weekday stay consistent.
        If DSU.Contains("DD") Then
            DMs = Now.Day.ToString
            DSU = Replace(DSU, "DD", "BBBBB", , 1)
            DSU = Replace(DSU, "AAAAA", sDayNames(Now.DayOfWeek))
            DSU = Replace(DSU, "AAAA", sDayNamesShort(Now.DayOfWeek))
        ElseIf DSU.Contains("D") Then
            DMs = Now.Day.ToString
            DSU = Replace(DSU, "D", "BBBBB", , 1)
            DSU = Replace(DSU, "AAAAA", sDayNames(Now.DayOfWeek))
            DSU = Replace(DSU, "AAAA", sDayNamesShort(Now.DayOfWeek))
        End If
        ' YY or Y is replaced once by the full four-digit year, so "YY" does not give a two-digit
        ' year.
        If DSU.Contains("YY") Then
            DSU = Replace(DSU, "YY", Year(Now).ToString, , 1)
        ElseIf DSU.Contains("Y") Then
            DSU = Replace(DSU, "Y", Year(Now).ToString, , 1)
        End If
        ' Day and month text go in last, through markers, so an inserted month or day name
        ' containing D, M or Y isn't taken for a placeholder by the earlier steps.
        If DSU.Contains("BBBBB") Then DSU = Replace(DSU, "BBBBB", DMs)
        DSU = Replace(DSU, "XXXXX", sMon)
        ' AAAAA is replaced before AAAA so the longer marker isn't half-consumed; these keep the
        ' original name when no D placeholder was present.
        DSU = Replace(DSU, "AAAAA", sDay)
        DSU = Replace(DSU, "AAAA", sDay)
        Return DSU
    End Function

    ''' <summary>
    ''' Expands ds, then, if any flag is set, reformats the date with the culture's short pattern
    ''' and puts literal placeholders back in the chosen parts. With pattern "M/d/yyyy" and AnyDay
    ''' plus AnyYear, a March date gives "3/D/Y", which DateStringReplaceWildcards can expand again.
    ''' </summary>
    Public Function DateStringReplaceWithWildcards(ds As String, wildcards As DateWildcards) As String
        If ds Is Nothing Then Return ""
        If ds.Trim = "" Then Return ""
        ' No wildcards object returns ds unexpanded, while an object with every flag off returns
        ' the expanded string.
        If wildcards Is Nothing Then Return ds
        Dim RS As String = DateStringReplaceWildcards(ds)
        If wildcards.AnyDay = False AndAlso wildcards.AnyMonth = False AndAlso wildcards.AnyYear = False Then Return RS
        Dim dsPattern As String = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ' Parse errors are not caught here and reach the caller.
        Dim d As DateTime = DateTime.Parse(RS)
        If wildcards.AnyDay Then
            ' Longer specifiers are tried first so "dd" isn't turned into "DD"; D and Y are not
            ' .NET custom format specifiers and print literally, but M is, hence the escaped "\M".
            If dsPattern.Contains("dddd") Then
                dsPattern = Replace(dsPattern, "dddd", "D")
            ElseIf dsPattern.Contains("ddd") Then
                dsPattern = Replace(dsPattern, "ddd", "D")
            ElseIf dsPattern.Contains("dd") Then
                dsPattern = Replace(dsPattern, "dd", "D")
            ElseIf dsPattern.Contains("d") Then
                dsPattern = Replace(dsPattern, "d", "D")
            End If
        End If
        If wildcards.AnyMonth Then
            If dsPattern.Contains("MMMM") Then
                dsPattern = Replace(dsPattern, "MMMM", "\M")
            ElseIf dsPattern.Contains("MMM") Then
                dsPattern = Replace(dsPattern, "MMM", "\M")
            ElseIf dsPattern.Contains("MM") Then
                dsPattern = Replace(dsPattern, "MM", "\M")
            ElseIf dsPattern.Contains("M") Then
                dsPattern = Replace(dsPattern, "M", "\M")
            End If
        End If
        If wildcards.AnyYear Then
            If dsPattern.Contains("yyyy") Then
                dsPattern = Replace(dsPattern, "yyyy", "Y")
            ElseIf dsPattern.Contains("yyy") Then
                dsPattern = Replace(dsPattern, "yyy", "Y")
            ElseIf dsPattern.Contains("yy") Then
                dsPattern = Replace(dsPattern, "yy", "Y")
            ElseIf dsPattern.Contains("y") Then
                dsPattern = Replace(dsPattern, "y", "Y")
            End If
        End If
        Return d.ToString(dsPattern)
    End Function

    ''' <summary>
    ''' A lone entry returns its trimmed text, or with FirstOnly its expanded date as a short date.
    ''' For a comma list it returns the original texts of the earliest and latest entries as
    ''' "first...last", or the earliest as a short date.
    ''' </summary>
    Public Function DateStringDisplayFormat(DS As String, Optional FirstOnly As Boolean = False) As String
        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""
        ' On Error Resume Next carries on past a failing parse instead of stopping the scan.
        On Error Resume Next
        Dim tS() As String
        If Not DS.Contains(",") Then
            If FirstOnly Then
                Return Date.Parse(DateStringReplaceWildcards(DS.Trim)).ToShortDateString
            Else
                Return DS.Trim
            End If
        End If
        tS = Split(DS.Trim, ",")
        ' Empty entries are skipped, so "5/D/Y," returns "5/D/Y...5/D/Y".
        If UBound(tS) = 0 Then Return tS(0).Trim
        ' Date.MinValue marks that no earliest or latest date has been seen yet.
        Dim dFirst As String = "", DLast As String = "", DR As Date = Date.MinValue, dFinish As Date = Date.MinValue
        Dim dt As Date, i As Integer
        For i = 0 To UBound(tS)
            If tS(i) Is Nothing Then tS(i) = ""
            If tS(i).Trim <> "" Then
                If DR = Date.MinValue Then '1st one
                    DR = Date.Parse(DateStringReplaceWildcards(tS(i).Trim))
                    dFirst = tS(i).Trim
                Else
                    dt = Date.Parse(DateStringReplaceWildcards(tS(i).Trim))
                    ' A negative day difference means dt falls on an earlier day; an entry on the
                    ' same day doesn't replace the first one seen.
                    If DateDiff(DateInterval.Day, DR, dt) < 0 Then
                        'new date is earlier, use it
                        DR = dt
                        dFirst = tS(i).Trim
                    End If
                End If
                If dFinish = Date.MinValue Then '1st one
                    dFinish = Date.Parse(DateStringReplaceWildcards(tS(i).Trim))
                    DLast = tS(i).Trim
                Else
                    dt = Date.Parse(DateStringReplaceWildcards(tS(i).Trim))
                    ' Here the order is reversed: negative means the current latest is earlier
                    ' than dt.
                    If DateDiff(DateInterval.Day, dt, dFinish) < 0 Then
                        'new date is later, use it
                        dFinish = dt
                        DLast = tS(i).Trim
                    End If
                End If
            End If
        Next
        If FirstOnly Then
            DateStringDisplayFormat = DR.ToShortDateString
        Else
            DateStringDisplayFormat = dFirst & "..." & DLast
        End If
    End Function

    ''' <summary>
    ''' Nothing or blank input returns Nothing. A lone entry gives a one-item collection, or an
    ''' empty one if it won't parse. In a list, unparsable entries are dropped silently while order
    ''' and duplicates are kept; items are DateTime values.
    ''' </summary>
    Public Function DateStringToCollection(DS As String) As Collection
        If DS Is Nothing Then Return Nothing
        If DS.Trim = "" Then Return Nothing
        Dim tC As New Collection
        Dim i As Integer, RS As String, tS() As String
        If Not DS.Contains(",") Then
            Try
                RS = DateStringReplaceWildcards(DS.Trim)
                tC.Add(DateTime.Parse(RS))
            Catch ex As Exception
                tC = New Collection
                Return tC
            End Try
            Return tC
        End If
        tS = Split(DS, ",")
        For i = 0 To UBound(tS)
            If tS(i) Is Nothing Then Continue For
            If tS(i).Trim() = "" Then Continue For
            Try
                RS = DateStringReplaceWildcards(tS(i).Trim)
                tC.Add(DateTime.Parse(RS))
            Catch
                'bogus entry..
            End Try
        Next
        Return tC
    End Function

    ''' <summary>
    ''' Ticks per unit are 864000000000 per day, 36000000000 per hour, 600000000 per minute and
    ''' 10000000 per second. Truncation floors with Int, and rounding uses Math.Round with midpoints
    ''' to even, so 10:29:40 gives 10:29 truncated and 10:30 rounded. Unsupported intervals or
    ''' errors give the default DateTime.
    ''' </summary>
    Public Function DateTimeRound(DT As Date, Interval As DateInterval, Optional ByVal truncate As Boolean = True) As DateTime
        Try
            Dim tL As Long = DT.Ticks
            If truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        tL = Int(tL / 864000000000) * 864000000000
                    Case DateInterval.Hour
                        tL = Int(tL / 36000000000) * 36000000000
                    Case DateInterval.Minute
                        tL = Int(tL / 600000000) * 600000000
                    Case DateInterval.Second
                        tL = Int(tL / 10000000) * 10000000
                    Case Else
                        Return Nothing
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        tL = System.Math.Round(tL / 864000000000) * 864000000000
                    Case DateInterval.Hour
                        tL = System.Math.Round(tL / 36000000000) * 36000000000
                    Case DateInterval.Minute
                        tL = System.Math.Round(tL / 600000000) * 600000000
                    Case DateInterval.Second
                        tL = System.Math.Round(tL / 10000000) * 10000000
                    Case Else
                        Return Nothing
                End Select
            End If
            ' The result is rebuilt from ticks alone, so its Kind is Unspecified whatever DT's
            ' Kind was.
            Return New Date(tL)
        Catch ex As Exception
        End Try
    End Function

    Public Function TimeSpanRound(TS As TimeSpan, Interval As DateInterval, Optional ByVal Truncate As Boolean = True, Optional ByVal Normalize As Boolean = False) As TimeSpan
        Try
            ' With Normalize, a negative span is moved into the same day, so -2 hours becomes 22
            ' hours.
            If Normalize And TS < TimeSpan.Zero Then TS = TimeSpan.FromDays(1) + TS
            Dim tL As Long = TS.Ticks
            ' Int floors toward minus infinity, so without Normalize -90 seconds truncated to
            ' minutes gives -2 minutes.
            If Truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        tL = Int(tL / 864000000000) * 864000000000
                    Case DateInterval.Hour
                        tL = Int(tL / 36000000000) * 36000000000
                    Case DateInterval.Minute
                        tL = Int(tL / 600000000) * 600000000
                    Case DateInterval.Second
                        tL = Int(tL / 10000000) * 10000000
                    Case Else
                        ' Unsupported intervals and caught errors both give TimeSpan.Zero.
                        Return Nothing
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        tL = System.Math.Round(tL / 864000000000) * 864000000000
                    Case DateInterval.Hour
                        tL = System.Math.Round(tL / 36000000000) * 36000000000
                    Case DateInterval.Minute
                        tL = System.Math.Round(tL / 600000000) * 600000000
                    Case DateInterval.Second
                        tL = System.Math.Round(tL / 10000000) * 10000000
                    Case Else
                        Return Nothing
                End Select
            End If
            Return New TimeSpan(tL)
        Catch ex As Exception
        End Try
    End Function

    Public Function IsVBNetScript(script_name As String) As Boolean
        ' Matches ".vb" or ".vben" in any case; a name with no extension gets an empty string and
        ' returns False, but a Nothing name makes GetExtension return Nothing and the ToLower call
        ' throws.
        Dim sExt As String = Path.GetExtension(script_name)
        If sExt.ToLower.EndsWith(".vb") Or sExt.ToLower.EndsWith(".vben") Then Return True
        Return False
    End Function

End Module
