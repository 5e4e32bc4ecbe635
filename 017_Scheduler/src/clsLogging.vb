' Buffers log entries in memory, writes them in batches to a log database, and renders filtered
' pages of that database as HTML tables. Callers hand entries to Add, which puts them on a
' synchronized pending queue and adds each entry's length to a running total. A background thread
' started by the constructor wakes every 2.5 seconds and, under WorkLock, drains the pending queue
' into a database batch and into the in-memory queue, then drops the oldest in-memory entries
' while the total exceeds the configured maximum. Pages are read through GetDBLogDataMatch, which
' turns the shared Log_ filter values into database queries, and FormatLogHTML, which colors each
' row from error or warning wording or from user color pairs loaded from the settings file.
' ShutdownLogging runs one last flush under the same lock.
Imports System.Data.SQLite
Imports Scheduler.AlvoTra
Imports Scheduler.Classes

Class clsLogging
    ''' <summary>
    ''' mvarMaxLen caps the summed LogLength of the in-memory entries and is clamped to
    ''' 100..199999999 in the constructor. mvarCurLen is the running total, raised by Add and
    ''' lowered by trimming. mvarRecount counts removals in one trim pass; a count above 49 forces a
    ''' full recount.
    ''' </summary>
    Private mvarMaxLen, mvarCurLen, mvarRecount As Integer
    Private mvarCulture As System.Globalization.CultureInfo
    ''' <summary>
    ''' Placed between the time, the type and the text of each line that GetLog produces.
    ''' </summary>
    Private mvarSeparator As String = "~!~"

    ''' <summary>
    ''' Each queue comes in a pair: the plain _Real queue and its Queue.Synchronized wrapper, and
    ''' all access goes through the wrapper. colLogAdd holds entries not yet handed to the database.
    ''' colLog holds entries that were handed over and is trimmed by length.
    ''' </summary>
    Private colLog_Real, colLog, colLogAdd_Real, colLogAdd As Queue 'logging storage queue

    ''' <summary>
    ''' 24-hour default; the constructor replaces it with a pattern built from the current culture.
    ''' </summary>
    Private LogTimeFormat As String = "HH:mm:ss"
    ''' <summary>
    ''' Keys are "K001", "K002"… in settings order, and the values are ColorPair objects. Because
    ''' the list is sorted, walking it by index follows that order.
    ''' </summary>
    Public KeyPairs As SortedList 'color data for full filters

    ''' <summary>
    ''' Filter is a substring matched case-insensitively against an entry's type and text.
    ''' ColorStyle is either a "#" hex color or, if it does not start with "#", a name passed to
    ''' HTML_StartCell in place of the prefix-plus-row name.
    ''' </summary>
    Public Class ColorPair
        Public Filter As String = ""
        Public ColorStyle As String = "#000000"
    End Class

    Private CheckLenThread As Threading.Thread
    ''' <summary>
    ''' Serializes CheckLen_Work between the background thread and ShutdownLogging, so two flushes
    ''' can never drain the same queues at once.
    ''' </summary>
    Private ReadOnly WorkLock As New Object
    ''' <summary>
    ''' When set, the background thread runs a flush on every cycle, even if there are only a few
    ''' entries.
    ''' </summary>
    Friend ShuttingDown As Boolean = False

    ''' <summary>
    ''' Alternates between 0 and 1 and is appended to cell names to stripe rows. It persists across
    ''' GetLogHTML calls.
    ''' </summary>
    Private row As Integer = 0

    ''' <summary>
    ''' Resets the shared filter values to the default view: from the application start time onward,
    ''' with no priority, type, source, error-code or text restriction. It also resets the paging
    ''' state.
    ''' </summary>
    Public Sub ClearFilter()
        Log_Date_Start = AppStartDateTime 'put these back to today's defaults
        ' MaxValue means no end bound; the query builders turn it into their 12/31/2999 open
        ' bound.
        Log_Date_End = Date.MaxValue
        Log_Time_Start_HR = AppStartDateTime.Hour
        Log_Time_End_HR = 23
        Log_Time_Start_MN = AppStartDateTime.Minute
        Log_Time_End_MN = 59
        ' 0 means no single priority is selected; see the priority mapping in GetDBLogDataMatch.
        Log_Priority = 0
        Log_Show_NoPri = True
        Log_Type = ""
        Log_ErrorCode = 0
        Log_ErrorCode_ShowAll = False
        Log_From = ""
        Log_Entry_Text = ""
        Log_Entry_Regex = False
        Log_Page_Filtered_Start_Index = 0
        GetLogHTML_LastID = 0
        Log_Page_Index = 0
        Log_Page_Start_Col = New SortedList
    End Sub

    ''' <summary>
    ''' A Nothing value is stored as an empty string, so GetLog never concatenates Nothing.
    ''' </summary>
    Public Property Separator() As String
        Get
            Separator = mvarSeparator
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then Value = ""
            mvarSeparator = Value
        End Set
    End Property

    ''' <summary>
    ''' Order matters here. The culture is captured before the time format is derived from it, and
    ''' the queues and color pairs exist before CheckLen starts the thread that reads them.
    ''' </summary>
    Sub New(ByVal iLen As Integer)
        mvarCulture = Threading.Thread.CurrentThread.CurrentCulture

        ClearFilter()

        'Determine Current Time Format
        Dim fmt As String = mvarCulture.DateTimeFormat.ShortTimePattern
        Dim sp As String = mvarCulture.DateTimeFormat.TimeSeparator

        ' The steps below turn the culture's short time pattern into 24-hour time with two-digit
        ' minutes and seconds. For example, "h:mm tt" becomes "HH:mm tt", then "HH:mm" once " tt"
        ' is dropped, then "HH:mm:ss" using the culture's time separator. The "hh" test is
        ' case-sensitive, so it never matches the "HH" produced here.
        If fmt.Contains("h") And Not fmt.Contains("hh") Then
            fmt = fmt.Replace("h", "HH")
        End If

        If fmt.Contains("hh") Then
            fmt = fmt.Replace("hh", "HH")
        End If

        If fmt.Contains("tt") Then
            fmt = fmt.Replace(" tt", "")
        End If

        ' Second pass for an AM/PM designator that has no leading space, such as at the start of
        ' the pattern.
        If fmt.Contains("tt") Then
            fmt = fmt.Replace("tt", "")
        End If

        ' A single "m" becomes "mm", so "H:m" renders minutes as two digits.
        If Not fmt.Contains("mm") Then
            fmt = fmt.Replace("m", "mm")
        End If

        If fmt.Contains("s") And Not fmt.Contains("ss") Then
            fmt = fmt.Replace("s", "ss")
        End If

        ' Patterns without seconds get them appended after the minutes, joined by the culture
        ' separator captured in sp.
        If Not fmt.Contains("ss") Then
            fmt = fmt.Replace("mm", "mm" & sp & "ss")
        End If

        LogTimeFormat = fmt

        ' The wrapper must be built over the plain queue; Add, GetLog and the worker all use the
        ' wrapper only.
        colLog_Real = New Queue
        colLog = Queue.Synchronized(colLog_Real)

        colLogAdd_Real = New Queue
        colLogAdd = Queue.Synchronized(colLogAdd_Real)

        KeyPairs = New SortedList

        LoadKeys()

        ' Example: a requested size of 50 becomes 100, and anything above 199999999 is cut down to
        ' that value.
        If iLen < 100 Then iLen = 100
        If iLen > 199999999 Then iLen = 199999999
        mvarMaxLen = iLen

        ' Starts the background thread. A failure is ignored so that construction still completes;
        ' a later call to CheckLen can start the thread again.
        Try
            CheckLen()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Setting the flag first makes the background loop keep flushing. The direct CheckLen_Work
    ''' call under WorkLock writes whatever is pending now and cannot interleave with a background
    ''' pass. Errors are swallowed so that shutdown continues.
    ''' </summary>
    Friend Sub ShutdownLogging()
        Try
            'set shutdown flag to true to trigger log class shutdown
            ShuttingDown = True

            'flush the buffer by calling checklen
            SyncLock WorkLock
                CheckLen_Work()
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads numbered pairs ("001_Filter"/"001_Color", "002_…") from the LogColorPairs section
    ''' until the first filter that is missing, which shows up as the "!XxX!" default. Numbering
    ''' must therefore be contiguous: a gap ends loading. A missing or unreadable color becomes
    ''' black, and a pair whose key cannot be added is skipped.
    ''' </summary>
    Private Sub LoadKeys()

        If KeyPairs IsNot Nothing Then
            KeyPairs.Clear()
        Else
            KeyPairs = New SortedList
        End If

        Dim Increm As Integer = 0
        Dim Lc As String = ""
        Try
            Do
                Increm += 1
                Lc = Increm.ToString("000")
                Dim st As New ColorPair
                Try
                    st.Filter = GetConfigSetting("HomeSeer", "LogColorPairs", Lc & "_Filter", "!XxX!")
                Catch ex As Exception
                    st.Filter = "!XxX!"
                End Try
                If st.Filter = "!XxX!" Then Exit Do
                Try
                    st.ColorStyle = GetConfigSetting("HomeSeer", "LogColorPairs", Lc & "_Color", "!XxX!")
                Catch ex As Exception
                    st.ColorStyle = "#000000"
                End Try
                If st.ColorStyle = "!XxX!" Then st.ColorStyle = "#000000"
                Try
                    KeyPairs.Add("K" & Lc, st)
                Catch ex As Exception

                End Try

            Loop

        Catch ex As Exception
            WriteMon("Error", "Exception loading LOG color preferances (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub
    ''' <summary>
    ''' Clears the LogColorPairs section, then writes the pairs back renumbered from 001 in key
    ''' order. Null pairs and empty filters are skipped so the saved numbers stay contiguous for
    ''' LoadKeys. For example, K001 with an empty filter and K002 with a real one are saved as 001
    ''' only. Because the clear runs before the Count check, an empty list erases all saved pairs.
    ''' </summary>
    Public Sub SaveKeys()
        Try
            gSettingsINI.ClearSection("LogColorPairs")
            If KeyPairs Is Nothing Then
                KeyPairs = New SortedList()
            End If
            If KeyPairs.Count = 0 Then Exit Sub
            Dim Pk As String = ""
            Dim cp As ColorPair
            Dim i As Integer
            Dim sIndex As Integer = 0


            For i = 0 To KeyPairs.Count - 1
                cp = KeyPairs.GetByIndex(i)
                If cp Is Nothing Then Continue For
                If String.IsNullOrEmpty(cp.Filter) Then Continue For
                sIndex += 1
                Pk = sIndex.ToString("000")
                ' An empty color is saved as black and is also written back into the in-memory
                ' pair.
                If String.IsNullOrEmpty(cp.ColorStyle) Then cp.ColorStyle = "#000000"
                SaveConfigSetting("HomeSeer", "LogColorPairs", Pk & "_Filter", cp.Filter, False, "")
                SaveConfigSetting("HomeSeer", "LogColorPairs", Pk & "_Color", cp.ColorStyle, False, "")
            Next
        Catch ex As Exception
            WriteMon("Error", "Saving log colors settings to settings.ini file: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces control characters (codes below 32) and '&lt;', '&gt;' and ';' with their hex codes
    ''' inside braces. A run of such characters shares one brace group. For example, "a&lt;&gt;b"
    ''' becomes "a{0x3C3E}b": '&lt;' opens "{0x3C", '&gt;' adds "3E", and 'b' closes the group
    ''' before being appended.
    ''' </summary>
    Private Function CheckEntryText(ByVal sIN As String) As String
        'Special CYNOREL version of this
        'Make all non-printable values appear in the log as either an _
        '1. Integer in a hex-format like {0x7} or
        '2. as an ASCII code line {65}
        If sIN Is Nothing Then Return ""
        ' Whitespace-only input is returned unchanged rather than escaped.
        If String.IsNullOrEmpty(sIN.Trim) Then Return sIN
        Dim bEscaped As Boolean = False
        Dim bLogTruncated As Boolean = False
        Dim sChar As String
        Dim iCode As Integer
        Dim sEntry As New System.Text.StringBuilder
        Dim sOUT As String = ""
        Dim bBraceOpen As Boolean = False

        For i = 0 To sIN.Length - 1
            sChar = sIN.Substring(i, 1)
            bEscaped = False
            iCode = Asc(sChar)
            If (iCode < 32 Or iCode = 60 Or iCode = 62 Or iCode = 59) Then
                bEscaped = True
                If bBraceOpen Then
                    sChar = Hex(iCode)
                Else
                    sChar = "{0x" & Hex(iCode)
                    bBraceOpen = True
                End If
            End If
            If bEscaped = False And bBraceOpen Then
                bBraceOpen = False
                sEntry.Append("}")
            End If
            sEntry.Append(sChar)
        Next
        ' Closes a group left open when the string ends on an escaped character.
        If bBraceOpen Then
            sEntry.Append("}")
        End If
        If bLogTruncated Then
            sOUT = "[Log Entry Truncated to 2000]"
        End If
        Return sOUT & sEntry.ToString()
    End Function

    ''' <summary>
    ''' Only queues the entry; the database write happens later on the background thread. Null
    ''' strings become empty strings, and the type, text and source pass through StripHTMLScript
    ''' before storage. Errors are reported through WriteMon and are not thrown to the caller.
    ''' </summary>
    Public Sub Add(ByVal LTime As Date, _
                   ByVal LType As String, _
                   ByVal LEntry As String, _
                   ByVal LColorStyle As String, _
                   ByVal LPriority As Integer, ByVal LFrom As String, ByVal LErrorCode As Integer)

        Try
            If StringIsNullOrEmpty(LType) Then LType = ""
            If StringIsNullOrEmpty(LEntry) Then LEntry = ""
            If StringIsNullOrEmpty(LFrom) Then LFrom = ""
            LEntry = StripHTMLScript(LEntry, False)
            LType = StripHTMLScript(LType, False)
            LFrom = StripHTMLScript(LFrom, False)
            If StringIsNullOrEmpty(LColorStyle) Then LColorStyle = ""
            'force setting refresh perhaps?
            If colLog Is Nothing Then
                ' The queues are recreated if missing, so Add always has somewhere to store the
                ' entry.
                colLog_Real = New Queue
                colLog = Queue.Synchronized(colLog_Real)
            End If
            If colLogAdd Is Nothing Then
                colLogAdd_Real = New Queue
                colLogAdd = Queue.Synchronized(colLogAdd_Real)
            End If
            Dim le As New LogEntry
            le.LogTime = LTime
            le.LogType = LType
            le.LogText = LEntry
            le.LogPriority = LPriority
            le.LogErrorCode = LErrorCode
            If StringIsNullOrEmpty(LFrom) Then
                le.LogFrom = ""
            Else
                le.LogFrom = LFrom
            End If

            If StringIsNullOrEmpty(LColorStyle) Then
                le.LogStyleColor = ""
            Else
                le.LogStyleColor = LColorStyle
            End If

            ' LogLength counts the characters of the default time string, the type and the text,
            ' but not the source or the color. This is the unit that mvarMaxLen limits. For
            ' example, a 4-character type and a 40-character text add 44 plus the length of the
            ' time string.
            le.LogLength = LTime.ToString.Length + LType.Length + LEntry.Length

            colLogAdd.Enqueue(le) 'enqueue already synchronized
            ' Atomic add, because Add runs on caller threads while the background thread subtracts
            ' from the same total.
            Threading.Interlocked.Add(mvarCurLen, le.LogLength)

        Catch ex As Exception
            WriteMon("Error", "Exception adding log entry (" & Erl().ToString & ") : " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Walks KeyPairs in key order. Each pair whose filter appears in the text or the type
    ''' (ignoring case) overwrites the result, so the last matching pair wins. Returns "#000000"
    ''' when nothing matches, when there are no pairs, or when the entry is blank. LE is ByRef, so
    ''' null type or text is replaced with "" in the caller's entry.
    ''' </summary>
    Public Function ApplyFilters(ByRef LE As LogEntry) As String
        'On Error Resume Next
        If StringIsNullOrEmpty(LE.LogType) And StringIsNullOrEmpty(LE.LogText) Then Return "#000000"
        If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""
        If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
        If LE.LogType.Trim = "" And LE.LogText.Trim = "" Then Return "#000000" 'samsara is nirvana
        If KeyPairs Is Nothing Then
            KeyPairs = New SortedList
        End If
        If KeyPairs.Count = 0 Then Return "#000000"

        Dim cp As ColorPair
        Dim stmp As String = "#000000"
        Dim i As Integer

        For i = 0 To KeyPairs.Count - 1

            cp = KeyPairs.GetByIndex(i)
            If cp Is Nothing Then Continue For

            ' An empty filter is contained in every string, so such a pair matches every entry.
            If LE.LogText.ToLower.Contains(cp.Filter.ToLower) Then
                stmp = cp.ColorStyle
            End If

            If LE.LogType.ToLower.Contains(cp.Filter.ToLower) Then
                stmp = cp.ColorStyle
            End If

        Next

        Return stmp

    End Function

    Public ReadOnly Property StringLength() As Integer
        Get
            StringLength = mvarCurLen
        End Get
    End Property
    Public ReadOnly Property Count() As Integer
        Get
            If colLog Is Nothing Then Return 0
            Count = colLog.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds plain text from the in-memory queue only, not from the database, one
    ''' "time~!~type~!~text" line per entry (with the current separator). Reverse gives newest
    ''' first. An entry that fails to convert is skipped. On failure the method returns an error
    ''' string instead of throwing.
    ''' </summary>
    Public Function GetLog(Optional ByVal Reverse As Boolean = False) As String
        Try
            If colLog.Count < 1 Then Return ""
            Dim St As New System.Text.StringBuilder
            Dim sItem As LogEntry
            Dim frm As Integer
            Dim lim As Integer
            Dim inc As Integer

            ' ToArray takes a snapshot, so entries enqueued or trimmed during the loop do not
            ' disturb iteration.
            Dim oArr() As Object = colLog.ToArray

            ' The bounds and step are set so one For loop serves both directions. For 3 items,
            ' forward runs 0→2 step 1 and reverse runs 2→0 step -1.
            If Reverse Then
                frm = oArr.Length - 1
                lim = 0
                inc = -1
            Else
                frm = 0
                lim = oArr.Length - 1
                inc = 1
            End If

            Dim LE As String = ""

            For i = frm To lim Step inc
                Try
                    sItem = CType(oArr(i), LogEntry)
                    If StringIsNullOrEmpty(sItem.LogText) Then sItem.LogText = ""
                    If StringIsNullOrEmpty(sItem.LogType) Then sItem.LogType = ""

                    Try
                        LE = sItem.LogTime.ToString & sItem.LogType & sItem.LogText
                    Catch ex As Exception
                        LE = ""
                    End Try

                    If LE <> "" Then
                        St.Append(sItem.LogTime.ToString & mvarSeparator & sItem.LogType & mvarSeparator & sItem.LogText & vbCrLf)
                    End If

                Catch ex As Exception
                End Try
            Next
            oArr = Nothing
            Return St.ToString
        Catch ex As Exception
            WriteMon("Error", "Exception retrieving current log (GetLog)[" & Erl().ToString & "]: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return "Exception retrieving current log (GetLog)[" & Erl().ToString & "]"
    End Function

    ''' <summary>
    ''' Fetches one page from the database through GetDBLogDataMatch using the shared filters, and
    ''' stores the page's last ID in GetLogHTML_LastID for the next fetch. It emits a date header
    ''' table each time the date changes (unless suppressed), followed by the rows from
    ''' FormatLogHTML. The header is appended only when Reverse is false.
    ''' </summary>
    Public Function GetLogHTML(Optional ByVal Reverse As Boolean = False, _
                               Optional ByVal NoHSDefaults As Boolean = False, _
                               Optional ByVal FirstIDToFetch As Integer = -1, _
                               Optional ByVal LastIDToFetch As Integer = -1, _
                               Optional ByVal SuppressLogDateHeader As Boolean = False, _
                               Optional NumEntries As Integer = -1) As String

        'CYNOREL version handles reverse logs in a different fashion. both methods work for CYNOREL, however.
        Try

            Dim St As New System.Text.StringBuilder
            Dim sItem As LogEntry
            Dim inc As Integer
            Dim LDate As Date = Nothing 'date.minvalue
            Dim sTemp As New System.Text.StringBuilder

            ' Returns Nothing when there are no rows, in which case the result is just a line
            ' break.
            Dim oArr() As LogEntry = GetDBLogDataMatch(FirstIDToFetch, LastIDToFetch, NumEntries, Reverse)
            If oArr IsNot Nothing Then
                GetLogHTML_LastID = oArr(oArr.Length - 1).LogId
                Dim frm As Integer
                Dim lim As Integer
                frm = 0
                lim = oArr.Length - 1
                inc = 1
                Dim LE As String = ""
                For i = frm To lim Step inc
                    Try
                        sItem = oArr(i)
                        If StringIsNullOrEmpty(sItem.LogText) Then sItem.LogText = ""
                        If StringIsNullOrEmpty(sItem.LogType) Then sItem.LogType = ""
                        If StringIsNullOrEmpty(sItem.LogStyleColor) Then sItem.LogStyleColor = ""

                        ' LDate starts at the default Date value, so the first entry always
                        ' produces a header.
                        If sItem.LogTime.Date <> LDate And Not SuppressLogDateHeader Then
                            LDate = sItem.LogTime.Date
                            sTemp.Append(Web_UI_Util.HTML_StartTable(0, -1, -1, "", "log_table_row"))
                            sTemp.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                            sTemp.Append(Web_UI_Util.HTML_StartCell("LOGEntry" & row.ToString, 3, HTML_Align.LEFT))
                            sTemp.Append("<b>" & LDate.ToShortDateString & "</b>" & vbCrLf)
                            sTemp.Append("</td>" & vbCrLf)
                            sTemp.Append(Web_UI_Util.HTML_StartCell("LOGEntry" & row.ToString, 12, HTML_Align.LEFT))
                            sTemp.Append(Web_UI_Util.AddNBSP(1) & vbCrLf)
                            sTemp.Append("</td>" & vbCrLf)
                            sTemp.Append("</tr>" & vbCrLf & vbCrLf)
                            sTemp.Append("</table>" & vbCrLf)
                            If Not Reverse Then
                                St.Append(sTemp.ToString)
                                sTemp.Length = 0
                                ' The header uses one stripe value, so the row counter flips to
                                ' keep the following entry on the other stripe.
                                row = row Xor 1
                            End If
                        End If

                        LE = ""
                        ' Database text is stripped again before rendering, whether or not it came
                        ' through Add.
                        sItem.LogText = StripHTMLScript(sItem.LogText, False)

                        LE = FormatLogHTML(sItem, row, NoHSDefaults)

                        If LE <> "" Then St.Append(LE & vbCrLf)

                    Catch ex As Exception
                    End Try

                Next

            End If

            St.Append(vbCrLf)

            oArr = Nothing
            Return St.ToString

        Catch ex As Exception
            WriteMon("Error", "Exception returning the log HTML (GetLogHTML)[" & Erl().ToString & "]: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return "Exception returning the log HTML (GetLogHTML)[" & Erl().ToString & "]"

    End Function

    ''' <summary>
    ''' Empties only the in-memory and pending queues and resets the counters; records already in
    ''' the database stay. Pending entries not yet written are discarded.
    ''' </summary>
    Public Sub ClearLog()
        mvarCurLen = 0
        mvarRecount = 0
        If colLogAdd Is Nothing Then
            colLogAdd_Real = New Queue
            colLogAdd = Queue.Synchronized(colLogAdd_Real)
        Else
            colLogAdd.Clear()
        End If
        If colLog Is Nothing Then
            colLog_Real = New Queue
            colLog = Queue.Synchronized(colLog_Real)
        Else
            colLog.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Uses the same filter translation as GetDBLogDataMatch but runs the query in count mode (the
    ''' fifteenth argument True), which returns a row with a "Total" column. Returns 0 if the query
    ''' fails or returns nothing.
    ''' </summary>
    Public Function GetDBLogDataMatchCountOnly() As Integer
        Dim llist As New List(Of LogEntry)
        ' 1/1/1900 and 12/31/2999 stand for an open range when the date filters are still at
        ' MinValue or MaxValue.
        Dim LDStart As Date = #1/1/1900#
        Dim LDEnd As Date = #12/31/2999#
        If Log_Date_Start > Date.MinValue Then
            LDStart = Log_Date_Start
        End If
        If Log_Date_End < Date.MaxValue Then
            LDEnd = Log_Date_End
        End If

        Dim PriorityLo As Integer = -1
        Dim PriorityHi As Integer = -1

        ' Priority mapping: -1/-1 means no priority filter. Hiding entries without a priority
        ' gives 1..9999999. A specific priority overrides both, so Log_Priority = 3 gives 3..3
        ' whatever Log_Show_NoPri says.
        If Log_Show_NoPri = False Then
            PriorityLo = 1
            PriorityHi = 9999999
        End If

        If Log_Priority > 0 Then
            PriorityLo = Log_Priority
            PriorityHi = Log_Priority
        End If

        If StringIsNullOrEmpty(Log_Type) Then Log_Type = ""
        If StringIsNullOrEmpty(Log_From) Then Log_From = ""
        If StringIsNullOrEmpty(Log_Entry_Text) Then Log_Entry_Text = ""

        ' Error-code mapping: -1 means no filter, ShowAll gives 0, and a positive code selects
        ' that code and wins over ShowAll.
        Dim LErrorCode As Integer = -1
        If Log_ErrorCode_ShowAll Then
            LErrorCode = 0
        End If
        If Log_ErrorCode > 0 Then LErrorCode = Log_ErrorCode

        'CYNOREL version
        '2) Handle case when all filters are reset to default HS behavior.
        Dim bAllFiltersReset As Boolean = False
        If LDStart = #1/1/1900# And _
            LDEnd = #12/31/2999# And _
            PriorityLo = -1 And PriorityHi = -1 And _
            StringIsNullOrEmpty(Log_Type) And _
            StringIsNullOrEmpty(Log_From) And LErrorCode < 0 And _
            StringIsNullOrEmpty(Log_Entry_Text) Then
            bAllFiltersReset = True
        End If

        Try

            Dim sep As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator
            Dim dsResult As DataSet = HSDBLog.GetLogMatch(-1, -1, _
                                                          LDStart, _
                                                          LDEnd, _
                                                          Log_Type, _
                                                          Log_From, _
                                                          PriorityLo, _
                                                          PriorityHi, _
                                                          Log_Show_NoPri, _
                                                          LErrorCode, _
                                                          "", _
                                                          Log_Entry_Text, Log_Entry_Regex, -1, True, False)
            If dsResult IsNot Nothing Then
                Dim dt As DataTable = dsResult.Tables("Log")
                dsResult.Dispose()
                If dt IsNot Nothing Then
                    ' In count mode the first row's "Total" holds the number of matches.
                    Dim iCount As Integer = CInt(dt.Rows(0).Item("Total"))
                    dt.Dispose()
                    Return iCount
                End If
            End If

        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' When every filter is at its open default, this defers to GetDBLogData for the unfiltered
    ''' log. Otherwise it runs two queries. The first is a count that sets
    ''' Log_Page_Filtered_Last_Index for paging. The second fetches the requested ID window, limited
    ''' to NumEntries, in the requested order. Returns Nothing, never an empty array, when there are
    ''' no rows or an error occurs.
    ''' </summary>
    Public Function GetDBLogDataMatch(Optional ByVal FirstIDToFetch As Integer = -1, _
                                      Optional ByVal LastIDToFetch As Integer = -1, _
                                      Optional ByVal NumEntries As Integer = -1, _
                                      Optional ByVal reverse As Boolean = False) As LogEntry()
        Dim llist As New List(Of LogEntry)

        'to track our LogEntry objects
        Dim dt As DataTable
        Dim dtRow As DataRow

        'LE holds our individual LogEntry object prior to being added to the list
        Dim LE As LogEntry = Nothing

        Dim LDStart As Date = #1/1/1900#
        Dim LDEnd As Date = #12/31/2999#
        If Log_Date_Start > Date.MinValue Then
            LDStart = Log_Date_Start
        End If
        If Log_Date_End < Date.MaxValue Then
            LDEnd = Log_Date_End
        End If

        Dim PriorityLo As Integer = -1
        Dim PriorityHi As Integer = -1

        If Log_Show_NoPri = False Then
            PriorityLo = 1
            PriorityHi = 9999999
        End If

        If Log_Priority > 0 Then
            PriorityLo = Log_Priority
            PriorityHi = Log_Priority
        End If

        If StringIsNullOrEmpty(Log_Type) Then Log_Type = ""
        If StringIsNullOrEmpty(Log_From) Then Log_From = ""
        If StringIsNullOrEmpty(Log_Entry_Text) Then Log_Entry_Text = ""

        Dim LErrorCode As Integer = -1
        If Log_ErrorCode_ShowAll Then
            LErrorCode = 0
        End If
        If Log_ErrorCode > 0 Then LErrorCode = Log_ErrorCode

        'CYNOREL version
        '2) Handle case when all filters are reset to default HS behavior.
        Dim bAllFiltersReset As Boolean = False
        ' Open defaults also require Log_Show_NoPri to be True, since False forces PriorityLo to
        ' 1. Log_Entry_Regex is not part of this test.
        If LDStart = #1/1/1900# And _
            LDEnd = #12/31/2999# And _
            PriorityLo = -1 And PriorityHi = -1 And _
            StringIsNullOrEmpty(Log_Type) And _
            StringIsNullOrEmpty(Log_From) And LErrorCode < 0 And _
            StringIsNullOrEmpty(Log_Entry_Text) Then
            bAllFiltersReset = True
        End If

        Try

            Dim sep As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator

            If bAllFiltersReset Then

                '1) Get the log entries without filtering
                Return GetDBLogData()

            End If

            ' Count-only query over the whole filtered set, with no ID window or entry limit.
            Dim dsResult As DataSet = HSDBLog.GetLogMatch(-1, _
                                                          -1, _
                                                          LDStart, _
                                                          LDEnd, _
                                                          Log_Type, _
                                                          Log_From, _
                                                          PriorityLo, _
                                                          PriorityHi, _
                                                          Log_Show_NoPri, _
                                                          LErrorCode, _
                                                          "", _
                                                          Log_Entry_Text, Log_Entry_Regex, -1, True, False)
            If dsResult IsNot Nothing Then
                dt = dsResult.Tables("Log")
                dsResult.Dispose()
                If dt IsNot Nothing Then
                    Log_Page_Filtered_Last_Index = CInt(dt.Rows(0).Item("Total"))
                    dt.Dispose()
                End If
            End If

            ' Page query: the ID bounds, NumEntries and the reverse flag are passed through, with
            ' count mode off.
            dsResult = HSDBLog.GetLogMatch(FirstIDToFetch, _
                                            LastIDToFetch, _
                                            LDStart, _
                                            LDEnd, _
                                            Log_Type, _
                                            Log_From, _
                                            PriorityLo, _
                                            PriorityHi, _
                                            Log_Show_NoPri, _
                                            LErrorCode, _
                                            "", _
                                            Log_Entry_Text, _
                                            Log_Entry_Regex, _
                                           NumEntries, False, reverse)

            If dsResult Is Nothing Then Return Nothing
            dt = dsResult.Tables("Log")
            dsResult.Dispose()
            If dt Is Nothing Then Return Nothing
            If dt.Rows.Count = 0 Then Return Nothing
            For i = 0 To dt.Rows.Count - 1
                dtRow = dt.Rows.Item(i)
                If dtRow Is Nothing Then Continue For
                LE = New LogEntry
                ' Column names must match the "Log" table that the database layer returns; a
                ' missing column throws, and the catch below turns that into Nothing.
                LE.LogErrorCode = Convert.ToInt32(dtRow.Item("ErrorCode"))
                LE.LogFrom = dtRow.Item("Log_From").ToString
                LE.LogPriority = Convert.ToInt32(dtRow.Item("Log_Priority"))
                LE.LogStyleColor = dtRow.Item("Log_ClassColor").ToString
                LE.LogText = dtRow.Item("Log_Entry").ToString
                LE.LogType = dtRow.Item("Log_Type").ToString
                LE.LogTime = CDate(dtRow.Item("Log_DateTime"))
                ' Same length formula as Add, so lengths from either source can be compared.
                LE.LogLength = LE.LogType.Length + LE.LogText.Length + LE.LogTime.ToString.Length
                LE.LogId = Convert.ToInt32(dtRow.Item("ID"))
                llist.Add(LE)
            Next

            dt.Dispose()

            Return llist.ToArray

        Catch ex As Exception
            WriteMon("Error", "Exception in GetDBLogDataMatch: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Counts every entry up to OlderThan with no other filter; the default Date in LDStart means
    ''' from the earliest date. Returns 0 and reports through WriteMon on failure.
    ''' </summary>
    Public Function GetDBLogDataMatchCount(ByVal OlderThan As Date) As Integer
        Dim LDStart As Date = Nothing 'earliest possible
        Dim LDEnd As Date = OlderThan
        Try
            Dim dsResult As DataSet = HSDBLog.GetLogMatch(-1, -1, _
                                                          LDStart, _
                                                          LDEnd, _
                                                          "", _
                                                          "", _
                                                          -1, _
                                                          -1, _
                                                          True, _
                                                          -1, _
                                                          "", _
                                                          "", False, -1, True, False)
            Dim dt As DataTable
            If dsResult IsNot Nothing Then
                dt = dsResult.Tables("Log")
                dsResult.Dispose()
                If dt IsNot Nothing Then
                    Dim iCount As Integer = CInt(dt.Rows(0).Item("Total"))
                    dt.Dispose()
                    Return iCount
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in GetDBLogDataMatchCount: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Renders one entry as a table with four cells: time, priority, type and text. A second table
    ''' with the error code and source follows unless Log_Hide_FE is set or the entry has neither an
    ''' error code of 1 or more nor a source. Unless NoHSDefaults is set, "error" or "warning"
    ''' wording in the type or text overrides any color. Otherwise a stored color is used before
    ''' ApplyFilters. row is ByRef and is flipped at the end, so the caller's stripe alternates.
    ''' </summary>
    Private Function FormatLogHTML(ByRef LE As LogEntry, ByRef row As Integer, _
                                   ByRef NoHSDefaults As Boolean) As String

        Dim bIsError As Boolean = False
        Dim bIsWarn As Boolean = False
        Dim sFilter As String = ""
        Dim st As New System.Text.StringBuilder
        Dim sTemp As String = ""

        If StringIsNullOrEmpty(LE.LogText) Then LE.LogText = ""
        If StringIsNullOrEmpty(LE.LogType) Then LE.LogType = ""

        Try

            If NoHSDefaults = False Then
                If CheckLogError(LE.LogType) Or CheckLogError(LE.LogText) Then
                    bIsError = True
                End If
                If CheckLogWarning(LE.LogType) Or CheckLogWarning(LE.LogText) Then
                    bIsWarn = True
                End If
            End If

            If StringIsNullOrEmpty(LE.LogStyleColor) Then
                sFilter = ApplyFilters(LE)
                If String.IsNullOrEmpty(sFilter) Then sFilter = "#000000"
            Else
                sFilter = LE.LogStyleColor
            End If

            st.Append(Web_UI_Util.HTML_StartTable(0, 0, -1, "", "log_table_row"))

            st.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
            ' The short form uses the 24-hour LogTimeFormat built in the constructor, and the long
            ' form uses the culture's long time. Both are prefixed by an abbreviated month, a dash
            ' and a two-digit day.
            If gLogShortTime Then
                sTemp = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToString(LogTimeFormat)
            Else
                sTemp = LE.LogTime.ToString("MMM-dd") & " " & LE.LogTime.ToLongTimeString
            End If
            If gLogShortTime Then
                FormatLogHTML_Util(sTemp, st, row, 1, 2, True, "LogDateShort LogDateTime", sFilter, bIsError, bIsWarn)
            Else
                FormatLogHTML_Util(sTemp, st, row, 1, 2, True, "LogDateLong LogDateTime", sFilter, bIsError, bIsWarn)
            End If
            ' Priority 0 is shown as a non-breaking space instead of a zero.
            If LE.LogPriority = 0 Then
                sTemp = Web_UI_Util.AddNBSP(1)
            Else
                sTemp = LE.LogPriority.ToString
            End If
            FormatLogHTML_Util(sTemp, st, row, 1, 2, False, "LogPri", sFilter, bIsError, bIsWarn)
            sTemp = LE.LogType
            FormatLogHTML_Util(sTemp, st, row, 3, 2, False, "LogType", sFilter, bIsError, bIsWarn)
            sTemp = LE.LogText
            FormatLogHTML_Util(sTemp, st, row, 8, 2, False, "LogEntry", sFilter, bIsError, bIsWarn)
            st.Append("</tr>" & vbCrLf)
            st.Append("</table>" & vbCrLf)

            If (Log_Hide_FE = False) Then

                ' The empty branch skips the second table when the error code is below 1 and the
                ' source is empty.
                If LE.LogErrorCode < 1 And StringIsNullOrEmpty(LE.LogFrom) = True Then
                Else
                    st.Append(Web_UI_Util.HTML_StartTable(0, 0, -1, "", "log_table_row"))
                    st.Append(Web_UI_Util.HTML_StartRow & vbCrLf)
                    FormatLogHTML_Util("", st, row, 1, 2, True, "LogDateTime", sFilter, bIsError, bIsWarn)
                    FormatLogHTML_Util("", st, row, 1, 2, True, "LogPri", sFilter, bIsError, bIsWarn)
                    If LE.LogErrorCode = 0 Then
                        sTemp = Web_UI_Util.AddNBSP(1)
                    Else
                        sTemp = LE.LogErrorCode.ToString
                    End If
                    FormatLogHTML_Util(sTemp, st, row, 3, 2, False, "LogError", sFilter, bIsError, bIsWarn)
                    If StringIsNullOrEmpty(LE.LogFrom) Then
                        sTemp = Web_UI_Util.AddNBSP(1)
                    Else
                        sTemp = Web_UI_Util.AddNBSP(4) & LE.LogFrom
                    End If
                    ' Without Log_Show_From the second row ends after the error-code cell.
                    If Log_Show_From Then
                        FormatLogHTML_Util(sTemp, st, row, 8, 2, False, "LogFrom", sFilter, bIsError, bIsWarn)
                    End If
                    st.Append("</tr>" & vbCrLf & vbCrLf)
                    st.Append("</table>" & vbCrLf)
                End If
            End If
            row = row Xor 1

            Return st.ToString

        Catch ex As Exception
            WriteMon("Error", "Logging error outputting HTML format (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Appends one table cell. The cell name is ClassPrefix plus the row number, for example
    ''' "LogType0". Error text is wrapped in a red font and warning text in an orange font. A "#"
    ''' color from sFilter is applied through a font tag. Any other sFilter value replaces the
    ''' prefix-plus-row name entirely, and no font tag is added.
    ''' </summary>
    Private Sub FormatLogHTML_Util( _
                                    ByRef sItem As String, _
                                    ByRef st As System.Text.StringBuilder, _
                                    ByRef row As Integer, _
                                    ByVal Columns As Integer, _
                                    ByVal ALIGN As Integer, _
                                    ByVal NoWrap As Boolean, _
                                    ByVal ClassPrefix As String, _
                                    ByRef sFilter As String, _
                                    ByRef bError As Boolean, _
                                    ByRef bWarn As Boolean _
                                    )
        Try

            ' An empty value becomes a non-breaking space so the cell still renders.
            If StringIsNullOrEmpty(sItem) Then sItem = Web_UI_Util.AddNBSP(1)
            If StringIsNullOrEmpty(ClassPrefix) Then ClassPrefix = ""
            If StringIsNullOrEmpty(sFilter) Then sFilter = ""

            If bError Then

                st.Append(Web_UI_Util.HTML_StartCell((ClassPrefix & row.ToString), (Columns), CType(ALIGN, HTML_Align), NoWrap) & vbCrLf)
                st.Append(HTML_StartFont("#FF0000") & vbCrLf)
                st.Append(sItem & vbCrLf)
                st.Append("</font>" & vbCrLf)

            ElseIf bWarn Then

                st.Append(Web_UI_Util.HTML_StartCell((ClassPrefix & row.ToString), (Columns), CType(ALIGN, HTML_Align), NoWrap) & vbCrLf)
                st.Append(HTML_StartFont("#D58000") & vbCrLf)
                st.Append(sItem & vbCrLf)
                st.Append("</font>" & vbCrLf)

            ElseIf sFilter.StartsWith("#") Then

                st.Append(Web_UI_Util.HTML_StartCell((ClassPrefix & row.ToString), (Columns), CType(ALIGN, HTML_Align), NoWrap) & vbCrLf)
                st.Append(HTML_StartFont(sFilter) & vbCrLf)
                st.Append(sItem & vbCrLf)
                st.Append("</font>" & vbCrLf)

            Else

                st.Append(Web_UI_Util.HTML_StartCell(sFilter, (Columns), CType(ALIGN, HTML_Align), NoWrap) & vbCrLf)
                st.Append(sItem & vbCrLf)

            End If

            st.Append("</td>")
        Catch ex As Exception
            WriteMon("Error", "Exception in log format utility (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' The color passes through CheckColor, so only a valid "#RRGGBB" value or black ever reaches
    ''' the tag.
    ''' </summary>
    Private Function HTML_StartFont(ByVal color As String) As String
        'On Error Resume Next
        If String.IsNullOrEmpty(color) Then color = "#000000"
        If color.Trim = "" Then color = "#000000"
        color = CheckColor(color.Trim)
        Return "<Font Color=" & ChrW(34) & color & ChrW(34) & ">"
    End Function
    ''' <summary>
    ''' Accepts six hex digits (and adds the "#") or "#" followed by six hex digits, and uppercases
    ''' the result. Anything else gives black. For example, "ff8800" becomes "#FF8800", while
    ''' "#12345G" and "red" both give "#000000".
    ''' </summary>
    Private Function CheckColor(ByVal Color As String) As String
        'On Error Resume Next
        If Color.Length = 6 Then
            Color = "#" & Color
        ElseIf Color.Length = 7 Then
            If Left(Color, 1) <> "#" Then Return "#000000"
        Else
            Return "#000000"
        End If

        Color = Color.ToUpper

        Dim i As Integer

        ' Mid is 1-based, so positions 2 to 7 are the six digits after the "#".
        For i = 2 To 1 + 6

            Select Case Mid(Color, i, 1)
                Case "0", "1", _
                    "2", "3", _
                    "4", "5", _
                    "6", "7", _
                    "8", "9", _
                     "A", "B", "C", "D", "E", "F"
                Case Else
                    Return "#000000"
            End Select

        Next

        Return Color

    End Function

    ''' <summary>
    ''' Starts a new worker only when none exists or the previous one has died, so repeated calls
    ''' never run two loops. It is a background thread, so it does not keep the process alive.
    ''' </summary>
    Private Sub CheckLen()
        Dim bStartThread As Boolean = False
        If CheckLenThread Is Nothing Then
            bStartThread = True
        Else
            If CheckLenThread.IsAlive = False Then bStartThread = True
        End If

        If bStartThread = True Then 'launch the log length checking perhaps?
            CheckLenThread = New Threading.Thread(AddressOf CheckLen_Proc)
            CheckLenThread.Name = "Logging Class CheckLen"
            CheckLenThread.IsBackground = True
            CheckLenThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Loops forever with a 2.5-second sleep between cycles. A flush runs only when a queue holds
    ''' more than 4 entries or shutdown is in progress, and never while gPauseSystem is set, so up
    ''' to 4 pending entries can wait until more arrive. An exception in one cycle is written to the
    ''' console and the loop continues.
    ''' </summary>
    Private Sub CheckLen_Proc()
        Try
            Do While True

                Try

                    'force setting refresh perhaps?
                    If colLogAdd Is Nothing Then
                        colLogAdd_Real = New Queue
                        colLogAdd = Queue.Synchronized(colLogAdd_Real)
                    End If

                    If (colLog IsNot Nothing AndAlso colLog.Count > 4) OrElse colLogAdd.Count > 4 OrElse ShuttingDown = True Then
                        If Not gPauseSystem Then
                            SyncLock WorkLock
                                CheckLen_Work()
                            End SyncLock
                        End If
                    End If

                Catch ex As Exception
                    Console.WriteLine("Error in CheckLen_Proc: " & ex.Message)
                End Try

                Threading.Thread.Sleep(2500)

            Loop

        Catch ex As Exception
            Console.WriteLine("Error in CheckLen_Proc, exiting thread: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The database batch. It stays non-null across passes only when a write failed, so the next
    ''' pass retries it first.
    ''' </summary>
    Private colLogHist As List(Of LogDatabase.clsAddLog)

    ''' <summary>
    ''' Must run under WorkLock. First it retries any leftover batch, ending the pass if that still
    ''' fails, so new entries stay in colLogAdd. Next it drains the pending queue into a new batch
    ''' and into colLog, then writes the batch. Finally it trims colLog until the running total fits
    ''' mvarMaxLen.
    ''' </summary>
    Private Sub CheckLen_Work()
        Dim iLogLen As Integer
        Dim LE As New LogEntry


        If colLog Is Nothing Then
            mvarCurLen = 0
            mvarRecount = 0
            Exit Sub
        End If

        ' With both queues empty the counters are reset and nothing else runs.
        If colLog.Count < 1 And colLogAdd.Count < 1 Then
            mvarCurLen = 0
            mvarRecount = 0
            Exit Sub
        End If


        'add all new log entries to the database.
        If colLogHist Is Nothing Then
            colLogHist = New List(Of LogDatabase.clsAddLog)
        Else
            ' A non-null batch here means the previous pass could not write it. It is replaced
            ' only after a successful write.
            If HSDBLog.AddLogRecords(colLogHist) = True Then
                colLogHist = New List(Of LogDatabase.clsAddLog)
            Else
                'dont continue
                Exit Sub
            End If
        End If

        Dim LogRec As LogDatabase.clsAddLog = Nothing

        If colLogAdd.Count > 0 Then 'add the new entries to db


            'SECOND PASS
            'ADD TO DATABASE (HISTORY)
            Dim lCount As Integer = 0
            ' Each entry goes both to the database batch and to colLog. Dequeue goes through the
            ' synchronized wrapper, so Add can keep enqueuing while this loop runs.
            Do While colLogAdd.Count > 0 'add new entries to database

                LE = CType(colLogAdd.Dequeue, LogEntry) 'next log entry in queue
                'the new way
                LogRec = New LogDatabase.clsAddLog

                LogRec.Log_ClassColor = LE.LogStyleColor
                LogRec.Log_DateTime = LE.LogTime
                LogRec.Log_Entry = LE.LogText
                LogRec.Log_From = LE.LogFrom
                LogRec.Log_Priority = LE.LogPriority
                LogRec.Log_Type = LE.LogType
                LogRec.ErrorCode = LE.LogErrorCode

                Try
                    colLogHist.Add(LogRec)
                Catch ex As Exception

                End Try

                lCount += 1
                ' DoEvents is called twice and the counter reset after every 50 entries.
                If lCount Mod 50 = 0 Then
                    Global_Utils.Application.DoEvents()
                    lCount = 0
                    Global_Utils.Application.DoEvents()
                End If
                Try
                    'add entries to the in-memory list later (do this here to be thread safe since we are dequeeing)
                    colLog.Enqueue(LE)
                Catch ex As Exception
                    ' One retry after 17 ms. If that also fails, the entry is missing from the
                    ' in-memory queue but is still in the database batch.
                    Try
                        Threading.Thread.Sleep(17)
                        colLog.Enqueue(LE)
                    Catch
                    End Try
                End Try

            Loop

            'THIRD PASS

            If HSDBLog IsNot Nothing Then
                If colLogHist IsNot Nothing Then
                    ' On failure the batch is kept for the next pass. Its entries are already in
                    ' colLog and have left the pending queue.
                    If HSDBLog.AddLogRecords(colLogHist) = True Then
                        'do nothing here for now.
                    Else
                        'retry next cycle
                        Exit Sub
                    End If
                End If

            End If

        End If

        ' Reached only after a successful write or when nothing was pending, so the next pass
        ' starts with a fresh batch.
        colLogHist = Nothing


        'FOURTH PASS
        'CHECK OVERALL STORAGE SIZE CAPACITY AND PURGE OLD ENTRIES
        'only include the in-memory log buffer here, purge handled elsewhere.

        Try
            ' Drops the oldest in-memory entries until the total no longer exceeds the maximum.
            ' For example, with a maximum of 100, a total of 130 and oldest lengths of 20 and 25,
            ' the total goes to 110 and then to 85, and the loop stops.
            Do While mvarCurLen > mvarMaxLen

                If colLog Is Nothing Then
                    mvarCurLen = 0
                    mvarRecount = 0
                    'reload settings and try again next round
                    colLog_Real = New Queue
                    colLog = Queue.Synchronized(colLog_Real)
                    Exit Sub
                End If
                If colLog.Count < 1 Then
                    mvarCurLen = 0
                    mvarRecount = 0
                    Exit Sub
                End If

                mvarRecount += 1

                Try
                    LE = CType(colLog.Dequeue, LogEntry)
                Catch ex As Exception
                    LE = Nothing
                End Try

                iLogLen = LE.LogLength
                Threading.Interlocked.Add(mvarCurLen, -iLogLen)
                ' A negative total means the counter drifted. Setting the removal count to 99
                ' forces the recount below.
                If mvarCurLen < 0 Then
                    mvarRecount = 99
                    Exit Do
                End If

            Loop
            ' After more than 49 removals in one pass, or a negative total, mvarCurLen is rebuilt
            ' by summing LogLength over a snapshot of colLog.
            If mvarRecount > 49 Then
                mvarCurLen = 0
                mvarRecount = 0

                'reload settings and try again next round
                If colLog Is Nothing Then
                    colLog_Real = New Queue
                    colLog = Queue.Synchronized(colLog_Real)
                    Exit Sub
                End If
                If colLog.Count < 1 Then Exit Sub

                Dim arrLE() As Object = colLog.ToArray
                Dim x As Integer
                For x = 0 To arrLE.Length - 1
                    Try
                        LE = CType(arrLE(x), LogEntry)
                        Threading.Interlocked.Add(mvarCurLen, LE.LogLength)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception checking log length (" & Erl().ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Whole-word test for "error" after trimming and lowercasing: the exact word, the word
    ''' surrounded by spaces, the word at the start followed by a space, or the word at the end
    ''' preceded by a space (optionally followed by a period). "device error." matches, while
    ''' "errors" and "error:" do not.
    ''' </summary>
    Private Function CheckLogError(ByVal sLog As String) As Boolean
        'On Error Resume Next
        Dim sTmp As String = ""
        sTmp = sLog.Trim.ToLower
        If sTmp = "error" Then Return True 'Just type = error, a dead giveaway.
        If InStr(sTmp, " error ") > 0 Then Return True
        If sTmp.StartsWith("error ") Then Return True
        If sTmp.EndsWith(" error") Then Return True
        If sTmp.EndsWith(" error.") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Same whole-word rules as CheckLogError, applied to "warning". For example, "low battery
    ''' warning" matches and "warnings" does not.
    ''' </summary>
    Private Function CheckLogWarning(ByVal sLog As String) As Boolean
        'On Error Resume Next
        Dim sTmp As String = ""
        sTmp = sLog.Trim.ToLower
        If sTmp = "warning" Then Return True 'Just type = warning, a dead giveaway.
        If InStr(sTmp, " warning ") > 0 Then Return True
        If sTmp.StartsWith("warning ") Then Return True
        If sTmp.EndsWith(" warning") Then Return True
        If sTmp.EndsWith(" warning.") Then Return True
        Return False
    End Function

End Class
