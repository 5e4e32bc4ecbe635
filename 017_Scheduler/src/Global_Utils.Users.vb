' Manages user accounts and log access. LoadUsers fills UserList from a hex-encoded users.cfg, and
' the Check* functions and SetCurrentUserObj scan UserList by case-insensitive username, testing
' Rights and page_access as bitmasks. SetCurrentUserObj sets gCurrentUserObj, the object the
' one-argument CheckUserAccess tests. GetLogDetail_Real turns caller filters into an
' HSDBLog.GetLogMatch query and falls back to GetDBLogData, which returns the newest rows, when no
' filter is set. The remaining helpers filter strings, strip HTML tags and find the most recently
' triggered event.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

Imports System.Xml
Imports Scheduler.clsJQuery
Imports HomeSeerAPI


Partial Module Global_Utils


    Public Sub LoadUsers()
        Const procName As String = "LoadUsers"

        'this routine reads in the users list from the users.cfg file, the passwords in it are encrypted with CryptoAPI
        Dim linein As String = ""
        Dim delim() As String
        Dim tuser As String = ""
        Dim tpass As String = ""
        Dim tU As Users
        Dim ufile As String = ""
        Dim i As Integer, trights As String = ""
        Dim te As Short = 0
        Dim fs As IO.StreamReader = Nothing

        ' Page access used when a line's fourth field is missing or fails to decode; the catch at
        ' 62 restores it for each such line.
        Dim topage_access As Integer = 63
        ufile = gExePath & "\Config\users.cfg"
        Try
            ' A missing file is not read at all: defaults are created instead and the routine
            ' returns. Any error while creating them is logged and nothing is loaded.
            If Not IO.File.Exists(FixPath(ufile)) Then
                Create_Default_Users()
                Exit Sub
            End If
        Catch ex As Exception
            WriteMon("Error", "Creating default users file failed - you may not be permitted to access the system: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try
        Try
            fs = New IO.StreamReader(FixPath(ufile))
        Catch ex As Exception
            WriteMon("Error", "Could not open user configuration file, user file was NOT loaded: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try

        ' The header count is only compared with the number loaded at the end. Val turns a
        ' non-numeric header into 0.
        linein = fs.ReadLine  'first line of the users.cfg file is a count of users
        i = Val(linein)
        Try  'first level try catches basically any error that may occur while loading the users file
            Do While Not fs.EndOfStream
                Err.Clear()
                linein = fs.ReadLine
                If linein = "" Then Continue Do
                delim = Split(linein, ",")
                ' A line needs at least three comma fields (hex username, hex encrypted password,
                ' hex rights). Shorter lines are skipped silently and only show up in the count
                ' warning.
                If UBound(delim) > 1 Then
                    tuser = DecodeHex(CStr(delim(0).Trim), Nothing)
                    tpass = CryptoAPI.DecryptData(DecodeHex(CStr(delim(1).Trim), Nothing), "", "", "")
                    trights = DecodeHex(CStr(delim(2).Trim), Nothing)
                    Try
                        ' When the line has only three fields, delim(3) raises an index error, and
                        ' the catch falls back to 63.
                        topage_access = DecodeHex(CStr(delim(3).Trim), Nothing)
                    Catch ex As Exception
                        topage_access = 63
                    End Try
                    If tuser <> "" Then
                        tU = New Users
                        tU.username = tuser
                        tU.password = tpass
                        ' A rights value that is not an integer throws here, which aborts the
                        ' whole load through the outer catch.
                        tU.Rights = Convert.ToInt32(trights)
                        tU.page_access = topage_access
                        ' UserList is keyed by username, and every lookup below walks it and
                        ' compares names in uppercase.
                        UserList.Add(tU.username, tU)
                        te += 1
                    End If
                End If
            Loop
        Catch ex As Exception
            WriteMon("Error", "Error reading user configuration file - incomplete user load: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Try
                fs.Close()
            Catch ex2 As Exception

            End Try
            ' After any read error the file is closed and the default users are created, so a
            ' partially read file never ends the load normally.
            Create_Default_Users()
            Exit Sub
        End Try
        ' For example, a header of 3 with one malformed line gives te = 2. The warning is logged,
        ' but the two loaded users stay.
        If te <> i Then
            WriteMon("Warning", "User configuration file indicated " & i.ToString & " users, but " & te.ToString & " were loaded - user configuration file may be corrupted.", "", 0, "HomeSeer", 0, True)
        End If
        Try
            fs.Close()
        Catch ex As Exception

        End Try
    End Sub

    Public Function CheckUser(ByRef username As String, ByRef password As String) As Boolean
        Const procName As String = "CheckUser"

        Dim tU As Users
        Dim de As DictionaryEntry

        CheckUser = False

        ' An empty list rejects everyone.
        If UserList.Count = 0 Then Return False
        For Each de In UserList
            tU = de.Value
            ' For the guest account only, the password is compared case-insensitively. A matching
            ' account with Rights = 0 is rejected, so zero rights act as a disabled account.
            If (username.ToUpper = "GUEST" And tU.username.ToUpper = "GUEST" And tU.password.ToUpper = password.ToUpper) Then
                If tU.Rights = 0 Then Return False Else Return True
            End If
            ' Other accounts match the username case-insensitively and the password exactly.
            If (tU.username.ToUpper = username.ToUpper And tU.password = password) Then
                If tU.Rights = 0 Then Return False Else Return True
            End If
        Next de

        Return False

    End Function


    ''' <summary>
    ''' Tests the rights mask of gCurrentUserObj, so SetCurrentUserObj must have run. A null current
    ''' user throws, and the catch turns that into False.
    ''' </summary>
    Public Function CheckUserAccess(ByRef user_right As Integer) As Boolean
        Const procName As String = "CheckUserAccess"


        Try
            ' With Option Strict Off the bitwise result converts to Boolean. For example, Rights 6
            ' And 2 gives 2, which is True, while Rights 6 And 1 gives 0, which is False.
            If (gCurrentUserObj.Rights And user_right) Then Return True Else Return False
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function CheckUserPageAccess(ByVal user As String, ByVal page_access As Users.ePAGE_ACCESS) As Boolean
        Const procName As String = "CheckUserPageAccess"


        Try
            Dim tU As Users
            Dim de As DictionaryEntry


            For Each de In UserList
                tU = CType(de.Value, Users)
                If (tU.username.ToUpper = user.ToUpper) Then
                    ' The first user whose name matches decides the result. Its page_access mask
                    ' must share at least one bit with the requested page flag.
                    If (tU.page_access And page_access) Then Return True Else Return False
                End If
            Next de

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CheckUserOnlyExists(ByVal user As String) As Boolean
        Const procName As String = "CheckUserOnlyExists"

        Try
            Dim de As DictionaryEntry


            For Each de In UserList
                If DirectCast(de.Value, Users).username.ToUpper = user.ToUpper Then
                    Return True
                End If
            Next de

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CheckUserExists(ByVal user As String, ByVal pass As String) As Boolean
        Const procName As String = "CheckUserExists"

        Try
            Dim tU As Users
            Dim de As DictionaryEntry


            For Each de In UserList
                tU = CType(de.Value, Users)
                ' Unlike CheckUser, Rights is ignored, so an account with zero rights still counts
                ' as existing.
                If (tU.username.ToUpper = user.ToUpper And tU.password = pass) Then
                    Return True
                End If
            Next de

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' userlist is either a single name or names separated by "|". A user named "any", an "Any"
    ''' entry, or a name match grants access. Otherwise the user passes only if bit 2 of their own
    ''' Rights is set, which the existing comment calls the admin check.
    ''' </summary>
    Public Function CheckUserHasAccess(ByVal user As String, ByVal userlist As String) As Boolean
        Const procName As String = "CheckUserHasAccess"

        If userlist Is Nothing Then userlist = ""
        user = user.ToLower
        ' user is lowercased above, so "ANY" also passes here.
        If user = "any" Then Return True
        If userlist.Contains("|") Then
            Dim users As String() = userlist.Split("|"c)
            Dim u As String
            For Each u In users
                ' Entries are lowercased but not trimmed, so "bob| alice" does not match "alice".
                ' The "Any" entry must match exactly in case.
                If u.ToLower = user Then
                    Return True
                End If
                If u = "Any" Then
                    Return True
                End If
            Next u
        Else
            ' A single entry is trimmed only for the "Any" test; the name comparison below uses it
            ' untrimmed.
            If userlist.Trim = "Any" Then
                Return True
            End If
            If userlist.ToLower = user Then
                Return True
            End If
        End If
        'One more check for admin.
        If CheckUserAccess(2, user) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function CheckUserAccess(ByRef user_right As Integer, ByVal user As String) As Boolean
        Const procName As String = "CheckUserAccess"

        Try
            Dim tU As Users
            Dim de As DictionaryEntry


            For Each de In UserList
                tU = CType(de.Value, Users)
                If (tU.username.ToUpper = user.ToUpper) Then
                    ' The user is matched case-insensitively and the first match decides. An
                    ' unknown user gets False.
                    If (tU.Rights And user_right) Then Return True Else Return False
                End If
            Next de

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetLocalUser() As String
        'locates a user with web access rights
        Const procName As String = "GetLocalUser"

        Dim tU As Users
        Dim de As DictionaryEntry


        For Each de In UserList
            tU = CType(de.Value, Users)
            ' Returns the first user, in UserList enumeration order, whose Rights has bit 4 set,
            ' or "" if none has it.
            If (tU.Rights And 4) = 4 Then
                Return tU.username
            End If
        Next de

        Return ""

    End Function

    Friend Function GetDBLogData() As LogEntry()
        Const procName As String = "GetDBLogData"

        Dim ldat As DataSet
        Dim last_row As Integer
        Dim l_et As New List(Of LogEntry)
        Dim LOGclass As LogEntry = Nothing
        Dim ltable As DataTable
        Dim drw As DataRow
        Dim ltime_temp As Single
        Dim DecSeparator As String

        DecSeparator = ""

        Try

            ' The fraction column is rebuilt as text after this culture's separator, so
            ' Convert.ToSingle parses it in the same culture.
            DecSeparator = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator 'This grabs the fractional separator so we can format the fractional #'s.

            last_row = HSDBLog.GetLogLastID

            ' No rows have ever been logged, so callers receive Nothing rather than an empty
            ' array.
            If last_row < 1 Then Return Nothing

            ' Asks for IDs last_row - 100 through last_row with open dates and no filters. For
            ' example, a last ID of 250 requests 150 to 250.
            ldat = HSDBLog.GetLogMatch(last_row - 100, last_row, #1/1/1900#, #12/31/2999#, "", "", -1, -1, True, -1, "", "", False, -1, False, False) 'Last 100 records regardless of time or anything else...
            If ldat Is Nothing Then Return Nothing

            ltable = ldat.Tables("Log")
            ldat.Dispose() 'dispose it, we have what we want.
            If ltable Is Nothing Then Return Nothing
            If ltable.Rows.Count = 0 Then Return Nothing

            For Lindex As Integer = 0 To ltable.Rows.Count - 1 Step 1
                drw = ltable.Rows(Lindex)
                If drw IsNot Nothing Then
                    LOGclass = New LogEntry
                    LOGclass.LogErrorCode = Convert.ToInt32(drw.Item("ErrorCode"))
                    LOGclass.LogFrom = drw.Item("Log_From").ToString
                    LOGclass.LogPriority = Convert.ToInt32(drw.Item("Log_Priority"))
                    LOGclass.LogStyleColor = drw.Item("Log_ClassColor").ToString 'used for CSS styles in the log....GUI stuff.
                    LOGclass.LogText = drw.Item("Log_Entry").ToString()
                    LOGclass.LogType = drw.Item("Log_Type").ToString
                    LOGclass.LogTime = Convert.ToDateTime(drw.Item("Log_DateTime"))
                    ' Log_Time_Fraction is appended after the separator and parsed as seconds. For
                    ' example, 123 becomes ".123", which is 0.123 s and is added to Log_DateTime.
                    ltime_temp = Convert.ToSingle(DecSeparator & Convert.ToInt32(drw.Item("Log_Time_Fraction")).ToString)
                    LOGclass.LogTime = LOGclass.LogTime.AddSeconds(ltime_temp) 'ok get the actual log time with the milliseconds/fraction.
                    ' LogLength is the combined length of the type, the text and the time's string
                    ' form.
                    LOGclass.LogLength = LOGclass.LogType.Length + LOGclass.LogText.Length + LOGclass.LogTime.ToString.Length
                    l_et.Add(LOGclass)
                End If
            Next

            ltable.Dispose() 'Dispose of the table...
            Return l_et.ToArray

        Catch ex As Exception
            WriteMon("Error", "Exception in GetDBLogData: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' Any failure is logged and returns Nothing, the same result as "no rows", so callers
            ' must handle Nothing.
            Return Nothing
        End Try



    End Function


    Public Function GetLogDetail_Real(ByVal Date_Start As Date, ByVal Date_End As Date, ByVal LogType As String, ByVal LogEntry As String, ByVal LogEntry_RegEx As Boolean, ByVal Priority_Start As Integer, ByVal Priority_End As Integer, ByVal Show_NoPri As Boolean, ByVal ErrorCode As Integer, ByVal ErrorCode_ShowAll As Boolean) As LogEntry()
        Const procName As String = "GetLogDetail_Real"

        Dim ldat As DataSet
        Dim l_et As New List(Of LogEntry)
        Dim LOGclass As LogEntry = Nothing
        Dim ltable As DataTable
        Dim drw As DataRow
        Dim ltime_temp As Single
        Dim Nothing_Passed As Boolean = False
        Dim local_date_start, local_date_end As Date
        Dim local_priority_start, local_priority_end As Integer
        Dim local_errcode As Integer
        Dim DecSeparator As String

        local_date_start = #1/1/1900#
        local_date_end = #12/31/2999#

        ' Date.MinValue and Date.MaxValue mean "no bound" and are replaced by the wide defaults
        ' above.
        If Date_Start > Date.MinValue Then local_date_start = Date_Start
        If Date_End < Date.MaxValue Then local_date_end = Date_End

        local_priority_start = -1
        local_priority_end = -1

        ' With Show_NoPri False the range becomes 1 to 9999999, so the priorities are never both
        ' -1. In that case Nothing_Passed at 376 cannot become True.
        If Show_NoPri = False Then
            local_priority_start = 1 : local_priority_end = 9999999 'Don't show no priority log entries. Show everything 1 to ...whatever.
        End If

        ' For example, (2,5) gives 2 to 5, (5,2) gives 5 to 5, and (0,3) gives 0 to 3. With (0,0)
        ' the Show_NoPri defaults are kept.
        If Priority_End > Priority_Start AndAlso Priority_Start <> Priority_End Then 'end prio higher
            local_priority_start = Priority_Start
            local_priority_end = Priority_End
        ElseIf Priority_Start > 0 Then
            local_priority_start = Priority_Start
            local_priority_end = Priority_Start
        ElseIf Priority_End > 0 Then
            local_priority_start = Priority_End
            local_priority_end = Priority_End
        End If

        If StringIsNullOrEmpty(LogType) Then LogType = "" 'to avoid problems.
        If StringIsNullOrEmpty(LogEntry) Then LogEntry = "" 'to avoid problems.

        local_errcode = -1 : If ErrorCode_ShowAll = True Then local_errcode = -1
        ' Only a positive ErrorCode filters; otherwise -1 is passed, meaning any code.
        If ErrorCode > 0 Then local_errcode = ErrorCode

        ' Only when every filter is still at its default does the call switch to the newest-rows
        ' path instead of a full-range query.
        If local_date_start = #1/1/1900# And local_date_end = #12/31/2999# And _
            local_priority_start = -1 And local_priority_end = -1 And _
        StringIsNullOrEmpty(LogType) And local_errcode < 0 And StringIsNullOrEmpty(LogEntry) Then Nothing_Passed = True
        'If Nothing was specified for any of the data, just grab 100 items from the database.

        DecSeparator = ""


        Try

            DecSeparator = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator 'This grabs the fractional separator so we can format the fractional #'s.


            If Nothing_Passed = True Then
                Return GetDBLogData() 'new function for getting the last X rows.
            End If


            ' The text filter LogEntry is passed with LogEntry_RegEx, and Show_NoPri is passed
            ' alongside the priority range.
            ldat = HSDBLog.GetLogMatch(-1, -1, local_date_start, local_date_end, LogType, "", local_priority_start, local_priority_end, Show_NoPri, local_errcode, "", LogEntry, LogEntry_RegEx, -1, False, False)
            If ldat Is Nothing Then
                Return Nothing
            End If

            ltable = ldat.Tables("Log")
            ldat.Dispose() 'dispose it, we have what we want.
            If ltable Is Nothing Then
                Return Nothing
            End If
            If ltable.Rows.Count = 0 Then
                Return Nothing
            End If

            For Lindex As Integer = 0 To ltable.Rows.Count - 1 Step 1
                drw = ltable.Rows(Lindex)
                If drw IsNot Nothing Then
                    LOGclass = New LogEntry
                    LOGclass.LogErrorCode = Convert.ToInt32(drw.Item("ErrorCode"))
                    LOGclass.LogFrom = drw.Item("Log_From").ToString
                    LOGclass.LogPriority = Convert.ToInt32(drw.Item("Log_Priority"))
                    LOGclass.LogStyleColor = drw.Item("Log_ClassColor").ToString 'used for CSS styles in the log....GUI stuff.
                    LOGclass.LogText = drw.Item("Log_Entry").ToString()
                    LOGclass.LogType = drw.Item("Log_Type").ToString
                    ' Assigned directly from the row; Option Strict Off performs the conversion
                    ' that GetDBLogData does with Convert.ToDateTime.
                    LOGclass.LogTime = drw.Item("Log_DateTime")
                    ltime_temp = Convert.ToSingle(DecSeparator & Convert.ToInt32(drw.Item("Log_Time_Fraction")).ToString)
                    LOGclass.LogTime = LOGclass.LogTime.AddSeconds(ltime_temp) 'ok get the actual log time with the milliseconds/fraction.
                    LOGclass.LogLength = LOGclass.LogType.Length + LOGclass.LogText.Length + LOGclass.LogTime.ToString.Length
                    l_et.Add(LOGclass)
                End If
            Next

            ltable.Dispose() 'Dispose of the table...
            Return l_et.ToArray

        Catch ex As Exception
            WriteMon("Error", "Exception in GetLogDetail_Real: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
    End Function

    Sub SetCurrentUserObj(ByRef u_user As String)
        Const procName As String = "SetCurrentUserObj"

        'sets the global user to that passed by u_user
        ' if u_user (string) passed is bad, sets global_user to GUEST
        Dim tUser As Users
        Dim de As DictionaryEntry

        ' The first pass looks for an exact case-insensitive name match.
        For Each de In UserList
            tUser = CType(de.Value, Users)
            If UCase(tUser.username) = UCase(u_user) Then
                gCurrentUserObj = tUser
                Exit Sub
            End If
        Next de

        For Each de In UserList
            tUser = CType(de.Value, Users)
            ' An unknown name falls back to any existing guest account.
            If tUser.username.ToUpper = "GUEST" Then
                gCurrentUserObj = tUser
                Exit Sub
            End If

        Next de
        'if no guest user is found, create one
        gGuestUser = New Users
        ' The fallback guest has rights mask 1 and no password, and it is also kept in gGuestUser.
        gGuestUser.Rights = 1
        gGuestUser.username = "Guest"
        gCurrentUserObj = gGuestUser
    End Sub


    Public Function StrToAlpha(ByRef st As String) As String
        Const procName As String = "StrToAlpha"

        Dim t As Integer
        Dim i As String = ""
        Dim o As String = ""

        ' Mid is 1-based, and Len of Nothing is 0, so a null input returns "".
        For t = 1 To Len(st)
            i = Mid(st, t, 1)
            If IsAlpha(i) Then o = o & i
        Next t
        StrToAlpha = o
        Exit Function
    End Function


    Public Function IsStrAlpha(ByRef st As String) As Boolean
        Const procName As String = "IsStrAlpha"

        Dim t As Integer
        Dim i As String = ""

        On Error GoTo trap

        ' An empty string skips the loop and returns True. A runtime error jumps to trap and
        ' returns the default False.
        For t = 1 To Len(st)
            i = Mid(st, t, 1)
            If Not IsAlpha(i) Then
                IsStrAlpha = False
                Exit Function
            End If
        Next t
        IsStrAlpha = True
        Exit Function
trap:

    End Function


    Public Function XMLComment(ByRef sText As String) As String

        'returns Text block for xml output that is commented out
        If sText Is Nothing Then Return ""
        ' sText is inserted without escaping.
        XMLComment = vbCrLf & "<!-- " & sText & " -->" & vbCrLf

    End Function


    Public Function stripHTMLutil(ByVal strHTML As String) As String
        'Strips HTML from strings, basically returning just text the way you would see it in HTML
        Dim objRegEx As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("<(.|\n)+?>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The lazy pattern removes each span from "<" to the nearest ">", across newlines. For
        ' example, "<b>Hi</b>" becomes "Hi".
        Return objRegEx.Replace(strHTML, "")
    End Function

    Public Function stripLatLong(ByVal sIn As String) As String
        'returns just the lat/Long.  We want a way to change auto
        'but don't want to type the lat/long
        Dim t As Short
        Dim s As String = ""

        For t = 1 To Len(sIn)
            Dim C As Integer = Asc(Mid(sIn, t, 1))
            ' Keeps '-', '.' and digits and turns ':' into '.'. For example, "N 40:42" becomes
            ' "40.42".
            If C >= 45 And C <= 46 Then
                s &= Mid(sIn, t, 1)
            ElseIf C >= 48 And C <= 57 Then
                s &= Mid(sIn, t, 1)
            ElseIf C = 58 Then
                s &= "."
            End If
        Next
        Return s


    End Function

    Public Function StripTags(ByRef strContent As String) As String
        'removes all html tags from a block of text
        Const procName As String = "StripTags"
        Dim tt As String = ""
        Dim tStart, tEnd As Integer
        Dim s As String = ""

        ' Null and empty input both return "" before either stripping path runs.
        If String.IsNullOrEmpty(strContent) Then Return ""

        ' One problem with this function is the length of a single line in any file being larger than 65K characters

        On Error GoTo altstrip ' this function can timeout on large files
        ' If the regex path raises an error, On Error sends control to the manual stripper at
        ' altstrip. On success it jumps straight to cleanup.
        s = stripHTMLutil(strContent)

        GoTo cleanup


        ' for really large files this will still fail If you use the WebControl on a page with a Repeater function
        ' the size of each line is greater than 65K


altstrip:
        'strip out JavaScript,  Comments.
        tStart = InStr(strContent, "<!--")
        ' Each pass removes every copy of the first comment block, including the 3 characters of
        ' "-->", then searches again.
        tEnd = InStr(strContent, "-->")
        Do While tStart <> 0 And tEnd <> 0 And tEnd > tStart
            tt = Mid(strContent, tStart, tEnd - tStart + 3)
            strContent = Replace(strContent, tt, "")
            tStart = InStr(strContent, "<!--")
            tEnd = InStr(strContent, "-->")
        Loop
        tStart = InStr(strContent, "<script")
        ' Script blocks are removed with their 9-character closing tag. The lowercase and
        ' uppercase spellings are handled by separate loops.
        tEnd = InStr(strContent, "</script>")
        Do While tStart <> 0 And tEnd <> 0 And tEnd > tStart
            tt = Mid(strContent, tStart, tEnd - tStart + 9)
            strContent = Replace(strContent, tt, "")
            tStart = InStr(strContent, "<script")
            tEnd = InStr(strContent, "</script>")
        Loop
        tStart = InStr(strContent, "<SCRIPT")
        tEnd = InStr(strContent, "</SCRIPT>")
        Do While tStart <> 0 And tEnd <> 0 And tEnd > tStart
            tt = Mid(strContent, tStart, tEnd - tStart + 9)
            strContent = Replace(strContent, tt, "")
            tStart = InStr(strContent, "<SCRIPT")
            tEnd = InStr(strContent, "</SCRIPT>")
        Loop
        s = strContent
        ' now strip out other tags

        tStart = InStr(strContent, "<")
        ' Tag positions are searched in strContent, but tags are removed from s by Replace. This
        ' also removes every other copy of the same tag text.
        tEnd = InStr(tStart, strContent, ">")
        Dim nextpos As Integer = tEnd + 1
        Do While tStart <> 0 And tEnd <> 0 And tEnd > tStart
            tt = Mid(strContent, tStart, tEnd - tStart + 1)
            s = Replace(s, tt, "")
            ' After an uppercase <PRE> the scan jumps to its "</PRE>", so tags in between are not
            ' scanned. If there is no "</PRE>", scanning stops.
            If tt = "<PRE>" Then
                nextpos = InStr(nextpos, strContent, "</PRE>")
            End If
            If nextpos = 0 Then Exit Do
            tStart = InStr(nextpos, strContent, "<")
            If tStart = 0 Then Exit Do
            tEnd = InStr(tStart, strContent, ">")
            nextpos = tEnd + 1
        Loop

' Both paths end here. Entities are decoded, and CR and LF are removed without a space, so "a" CR
' LF "b" becomes "ab".
cleanup:
        s = System.Web.HttpUtility.HtmlDecode(s)
        s = s.Trim
        s = s.Replace(vbCr, "")            'replace <cr><lf>
        s = s.Replace(vbLf, "")
        Return s

    End Function


    Public Sub ClearEventLog()
        ' Does nothing when gLogSystem is not set.
        If Not gLogSystem Is Nothing Then
            gLogSystem.ClearLog()
        End If
    End Sub


    Public Sub SetLastEventVariables(ByRef sLast As String, ByRef dtLast As Date)
        Const procName As String = "SetLastEventVariables"

        Dim ev As Scheduler.Classes.EventClass = Nothing

        ' dtLast starts at Date.MinValue. If no events are returned, sLast keeps whatever value
        ' the caller passed in.
        dtLast = Date.MinValue

        Try
            Dim EventsClone As List(Of Scheduler.Classes.EventClass) = EventManager.GetEvents("All Groups", "All Types")

            If EventsClone Is Nothing Then
                Exit Sub
            End If


            If EventsClone.Count < 1 Then Exit Sub

            For Each ev In EventsClone
                If Not ev Is Nothing Then
                    ' DateDiff(Second, event time, dtLast) is negative only when the event is at
                    ' least a second later, so the first of two events in the same second wins.
                    If DateDiff(DateInterval.Second, ev.Last_Trigger_Time, dtLast) < 0 Then
                        dtLast = ev.Last_Trigger_Time
                        sLast = ev.EvGroup.Group & " : " & ev.Name
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any error clears both outputs, so a failed scan looks like "no event".
            sLast = ""
            dtLast = Date.MinValue
        End Try
    End Sub


End Module
