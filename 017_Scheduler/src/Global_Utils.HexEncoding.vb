' Shared helpers for converting time strings, hex text and attribute strings, logging, checking
' licenses and saving user accounts. The hex routines come in pairs: EncodeHex writes one byte per
' character, EncodeHexUTF8 writes UTF-8 bytes behind a preamble, and DecodeHex works out which
' form it was given and reverses it, handing marker-prefixed text to DecodeHexW. SaveUsers depends
' on that pairing to store each user field as hex that contains no commas. Nearly every path
' reports through WriteMon, which buffers log lines during startup and sends them to gLogSystem
' once it exists.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.SchedulerPlugin
Imports HomeSeer.PluginSdk.Logging
Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Imports Scheduler.MyTypes
Imports Scheduler.Enums


Partial Module Global_Utils

    ''' <summary>
    ''' Accepts "s", "m:s", "h:m:s", or more fields, of which only the last three count. Examples:
    ''' "90" gives 90, "5:30" gives 330, "1:02:03" gives 3723, and "2:01:00:10" gives 3610 because
    ''' the leading field is dropped. Nothing or blank input gives 0.
    ''' </summary>
    Public Function TimeStringToSeconds(ByVal TString As String) As Integer
        Dim upper As Integer
        Dim i As Integer

        If TString Is Nothing Then Return 0
        If TString.Trim = "" Then Return 0

        ' Without a colon, Val reads only the leading number, so "45s" gives 45.
        If TString.Contains(":") = False Then
            'probably seconds only
            Return CType(Val(TString.Trim), Integer)
        Else
            Dim p() As String = Split(TString.Trim, ":")
            Dim hr As Integer = 0
            Dim min As Integer = 0
            Dim sec As Integer = 0

            ' Empty fields become "0" first, so "1::5" reads as 1 minute and 5 seconds.
            upper = UBound(p)
            For i = 0 To upper
                If p(i) Is Nothing Then p(i) = "0"
                If p(i).Trim = "" Then p(i) = "0"
            Next
            Select Case upper
                Case 2
                    hr = CType(Val(p(0).Trim), Integer)
                    min = CType(Val(p(1).Trim), Integer)
                    sec = CType(Val(p(2).Trim), Integer)
                Case 1
                    min = CType(Val(p(0).Trim), Integer)
                    sec = CType(Val(p(1).Trim), Integer)
                Case 0
                    sec = CType(Val(p(0).Trim), Integer)
                Case Else
                    'elements may be after days in the first element
                    hr = CType(Val(p(upper - 2).Trim), Integer)
                    min = CType(Val(p(upper - 1).Trim), Integer)
                    sec = CType(Val(p(upper).Trim), Integer)

            End Select
            ' Values are not limited to 0–59, because TimeSpan carries overflow into the next
            ' unit: "0:90" gives 90.
            Dim ts As New System.TimeSpan(hr, min, sec)
            Return CType(ts.TotalSeconds, Integer)
        End If


    End Function

    ''' <summary>
    ''' Counts matches by restarting the search one character after each hit, so overlapping matches
    ''' count: "aaa" with "aa" gives 2. There is no As clause, so the Integer count comes back as
    ''' Object.
    ''' </summary>
    Public Function NumChars(ByRef st As String, ByRef ch As String)
        Dim num As Integer
        Dim loc As Integer = 1

        Do
            loc = InStr(loc, st, ch)
            If loc = 0 Then Exit Do
            loc = loc + 1
            num = num + 1
        Loop
        Return num

    End Function

    ''' <summary>
    ''' If reading the module list throws, the error is logged and the function falls through to the
    ''' Integer default of 0.
    ''' </summary>
    Function NumModulesReal() As Integer
        ' returns the number of modules in the HomeSeer process
        Try
            Return Process.GetCurrentProcess.Modules.Count
        Catch ex As Exception
            WriteMon("Error", "NumModules error " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' As with NumModulesReal, a failure is logged and 0 is returned.
    ''' </summary>
    Function NumThreadsReal() As Integer
        Try
            Return Process.GetCurrentProcess.Threads.Count
        Catch ex As Exception
            WriteMon("Error", "NumThreads error " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only for ASCII digits, letters, space or hyphen in the first character. An
    ''' empty string makes Asc fail; On Error Resume Next skips past it, cval stays 0, and the
    ''' result is False.
    ''' </summary>
    Public Function IsAlpha(ByRef ch As String) As Boolean
        Dim cval As Integer

        On Error Resume Next
        cval = Asc(ch)
        If cval >= 48 And cval <= 57 Then
            Return True 'numeric
        ElseIf cval >= 97 And cval <= 122 Then
            Return True ' a-z
        ElseIf cval >= 65 And cval <= 90 Then
            Return True ' A-Z
        ElseIf cval = 32 Or cval = 45 Then
            Return True ' space or minus
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds "major.minor.build.private" from the file's version resource. A missing or unreadable
    ''' file gives "N/A" instead of an exception.
    ''' </summary>
    Public Function GetVersionInfo(ByVal sFile As String) As String
        Dim sVersion As String = ""

        Try
            Dim Info As FileVersionInfo
            Info = System.Diagnostics.FileVersionInfo.GetVersionInfo(sFile)

            sVersion = Info.FileMajorPart.ToString & "."
            sVersion = sVersion & Info.FileMinorPart.ToString & "."
            sVersion = sVersion & Info.FileBuildPart.ToString & "."
            sVersion += Info.FilePrivatePart.ToString
        Catch ex As Exception
            Return "N/A"
        End Try
        Return sVersion
    End Function

    ''' <summary>
    ''' Each character becomes two uppercase hex digits: "Hi" gives "4869". Code points above 255
    ''' are clamped to FF, which loses data, so SaveUsers switches to EncodeHexUTF8 for such text.
    ''' </summary>
    Public Function EncodeHex(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim s As New Classes.clsString
        Dim asci As Integer
        Dim hexPair As String
        Dim i As Integer
        Dim prevCulture As CultureInfo

        ' Set culture, save original
        prevCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture

        For Each c As Char In txt.ToCharArray
            asci = AscW(c)
            If asci > 255 Then asci = 255
            ' Hex gives no leading zero, so without the padding a tab (9) would take one digit and
            ' put every later pair out of step.
            hexPair = Hex(asci).PadLeft(2, "0")      'pad with leading zero if single character (0F, not just F)
            s.Add(hexPair)
        Next

        ' Restore original culture
        System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture

        Return s.value
    End Function

    ''' <summary>
    ''' Output always begins with the UTF-8 preamble bytes. "é" gives "EFBBBF" followed by "C3A9".
    ''' DecodeHex looks for exactly that prefix to choose UTF-8 decoding.
    ''' </summary>
    Public Function EncodeHexUTF8(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim prevCulture As CultureInfo

        ' Set culture, save original
        prevCulture = System.Threading.Thread.CurrentThread.CurrentCulture

        ' The empty check runs before the culture is changed, so this early return needs no
        ' restore.
        If String.IsNullOrEmpty(txt) Then
            Return ""
        End If

        If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture

        Dim sb = New Text.StringBuilder

        Dim preamble() As Byte = Text.Encoding.UTF8.GetPreamble
        For Each pItem As Byte In preamble
            sb.Append(Hex(pItem).PadLeft(2, "0"))
        Next

        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(txt)
        For Each b As Byte In bytes
            sb.Append(Hex(b).PadLeft(2, "0"))
        Next

        ' Restore original culture
        System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reverses both EncodeHex and EncodeHexUTF8, and returns "" for empty input or for any
    ''' conversion failure the Catch swallows, such as non-hex characters.
    ''' </summary>
    Public Function DecodeHex(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim ret As String = ""
        Dim byt() As Byte
        Dim num As Integer
        Dim prevCulture As CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            If String.IsNullOrEmpty(txt) Then Return ""

            ' Text of at least 16 characters that starts with this marker is decoded as four-digit
            ' character codes by DecodeHexW.
            If Len(txt) > 15 Then
                If Left(txt, 16) = "FF00FF11FF22FFAA" Then
                    Return DecodeHexW(txt, culture)
                End If
            End If

            ' For an even length n this gives an upper bound of n/2 - 1, which is one slot per hex
            ' pair: "4869" gives indexes 0 and 1.
            ReDim byt((Len(txt) - 2) / 2)

            ' Set culture, save original
            prevCulture = System.Threading.Thread.CurrentThread.CurrentCulture
            If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture

            ' Reads the pairs at positions 1, 3, 5 and so on, storing each in slot (i - 1) / 2.
            For i As Integer = 1 To Len(txt) - 1 Step 2
                byt((i - 1) / 2) = Convert.ToByte(Mid(txt, i, 2), 16)
            Next

            'test for utf8 preamble
            If byt.Length > 2 AndAlso byt(0) = Text.Encoding.UTF8.GetPreamble(0) AndAlso byt(1) = Text.Encoding.UTF8.GetPreamble(1) AndAlso byt(2) = Text.Encoding.UTF8.GetPreamble(2) Then
                ' Skips the three preamble bytes. "EFBBBF" alone decodes to "".
                ret = Text.Encoding.UTF8.GetString(byt, 3, byt.Length - 3)
            Else
                ret = Text.Encoding.GetEncoding(28591).GetString(byt, 0, byt.Length) ' one character per byte, as EncodeHex writes them
            End If

            ' Restore original culture
            System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture
        Catch ex As Exception
        Finally
            ' The Finally block restores the caller's culture even when a conversion throws
            ' partway through.
            If prevCulture IsNot Nothing Then System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Expects the 16-character marker followed by groups of four hex digits, each taken as one
    ''' UTF-16 code: the marker followed by "00410042" gives "AB". Its ArgumentExceptions reach
    ''' DecodeHex's Catch, which returns "".
    ''' </summary>
    Private Function DecodeHexW(ByRef txt As String, Optional ByVal culture As CultureInfo = Nothing) As String
        Dim i As Integer
        Dim s As New clsString
        Dim charCode As Integer
        Dim prevCulture As CultureInfo


        ' Set culture, save original
        prevCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture

        If txt Is Nothing Then Throw New ArgumentException("Invalid (null) value passed", "txt")
        If Left(txt, 16) <> "FF00FF11FF22FFAA" Then Throw New ArgumentException("Invalid Encoding", "txt")
        ' The marker is 16 characters long, so testing the whole length for a multiple of 4 also
        ' tests the data after it.
        If (Len(txt) Mod 4) <> 0 Then Throw New ArgumentException("Invalid encoded string length", "txt")

        ' Starts at position 17, the first character after the marker.
        For i = 17 To Len(txt) - 1 Step 4
            charCode = Convert.ToInt32(Mid(txt, i, 4), 16)
            s.Add(ChrW(charCode).ToString)
        Next

        ' Restore original culture
        System.Threading.Thread.CurrentThread.CurrentCulture = prevCulture

        Return s.value

    End Function

    ''' <summary>
    ''' "1F" gives 31, and "FFFFFFFF" gives -1 because Convert reads base-16 text as two's
    ''' complement. Text that is not hex gives 0.
    ''' </summary>
    Public Function HexToDec(ByRef sHex As String) As Integer
        Try
            Return Convert.ToInt32(sHex, 16)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Formats as "h:mm AM/PM". 00:07 gives "12:07 AM", 12:30 gives "12:30 PM" and 13:05 gives
    ''' "1:05 PM". Input that is not a date gives "12:00 AM".
    ''' </summary>
    Public Function TimePart(ByRef dtInput As Object) As String
        Dim hr As Integer
        Dim mi As Integer
        Dim min As String = ""
        On Error Resume Next

        If IsDate(dtInput) = False Then Return "12:00 AM"
        Dim dt As Date = dtInput
        hr = Hour(dt)
        mi = Minute(dt)
        If mi < 10 Then
            min = "0" & Convert.ToString(mi)
        Else
            min = Convert.ToString(mi)
        End If
        If hr < 12 Then
            If hr = 0 Then hr = 12
            Return Convert.ToString(hr) & ":" & min & " AM"
        Else
            If hr > 12 Then hr = hr - 12
            Return Convert.ToString(hr) & ":" & min & " PM"
        End If
    End Function
    ''' <summary>
    ''' Note the argument order: source comes before msg here, but the string overload takes msg
    ''' second and the source as sFrom.
    ''' </summary>
    Public Sub WriteMon(ByVal mType As ELogType, ByVal source As String, ByVal msg As String)
        WriteMon([Enum].GetName(GetType(ELogType), mType), msg, "", 0, source)
    End Sub
    ''' <summary>
    ''' Any exception is swallowed, so logging never fails its caller.
    ''' </summary>
    Public Sub WriteMon(ByVal mtype As String, ByVal msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ErrorCode As Integer = 0, Optional ByVal DoSetEvent As Boolean = True)

        Dim sText As String = ""
        Dim DebugText As String = ""

        If LogToConsole = True Then
            Console.WriteLine(Format(Now, "hh:mm:ss:ffff") & ":" & "[" & mtype & "]->" & msg)
        End If

        Try
            ' The debug log is written before the enabled and shutdown checks, so it still
            ' receives entries when normal logging is off.
            If gDebug > 0 Then
                WriteDebugLog($"{Date.Now}~{sFrom}~{mtype}~{msg}", 1073741824, False, False, False, False, False)
            End If

            If gLogEnabled = False Then Exit Sub

            'System is shutting down, no need to log
            If gLogSystem IsNot Nothing AndAlso gLogSystem.ShuttingDown = True Then Exit Sub

            If StringIsNullOrEmpty(color) Then color = ""
            If StringIsNullOrEmpty(msg) Then msg = ""
            If StringIsNullOrEmpty(mtype) Then mtype = ""
            If StringIsNullOrEmpty(sFrom) Then sFrom = ""

            ' The undecoded text is kept for gLogSystem, while the HTML-decoded text goes to the
            ' buffer and to SetLogEvent.
            Dim shtml_org As String = msg
            If shtml_org Is Nothing Then shtml_org = ""

            If Not StringIsNullOrEmpty(msg) Then msg = HttpUtility.HtmlDecode(msg)

            Dim sType_org As String = mtype
            If sType_org Is Nothing Then sType_org = ""
            If Not StringIsNullOrEmpty(mtype) Then mtype = HttpUtility.HtmlDecode(mtype)

            ' An empty source was already turned into "" above, so the current thread's name fills
            ' it in here.
            If StringIsNullOrEmpty(sFrom) Then sFrom = Threading.Thread.CurrentThread.Name

            DebugText = msg
            ' Removing CRLF keeps each buffered entry on a single line, delimited by "~!~" and
            ' ending in the CRLF that the format adds.
            DebugText = Replace(DebugText, vbCrLf, "")

            sText = String.Format("{0} {1}~!~{2}~!~{3}{4}", Date.Now.ToString, sFrom, mtype, DebugText, vbCrLf)

            If gStartingUp Then
                Try
                    WriteStartupLog(sText)
                Catch
                End Try
            End If

            ' Entries are buffered here for the log file and the window (SC_main.FlushLog), and
            ' SetLogEvent is held back until gStartingUp is cleared.
            gLogTempData = gLogTempData & sText

            If gStartingUp = False And DoSetEvent = True Then SetLogEvent(Date.Now, mtype, DebugText, color, Pri, sFrom, ErrorCode)


            If Not gLogSystem Is Nothing Then
                gLogSystem.Add(Date.Now, sType_org, shtml_org, color, Pri, sFrom, ErrorCode)
            End If

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns -1 for an empty ID or a license that is neither registered nor in trial, 999 when
    ''' registered, and otherwise the trial days left, capped at 100. LicenseID is passed to
    ''' WriteMon as the message type.
    ''' </summary>
    Public Function ValidateScriptLicenseReal(ByRef LicenseID As String, ByRef ProductID As String, Optional ByRef bDisplay As Boolean = True) As Integer
        Dim iDaysRemaining As Integer
        Dim sStr As String
        On Error Resume Next

        If Len(LicenseID) = 0 Then
            Return -1
            Exit Function
        End If

        iDaysRemaining = -1

        If clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED Then
            'licence is good
            Return 999
        End If

        If clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.TIME_LIMITED_TRIAL Then
            ' in evaluation period, return days left
            iDaysRemaining = clsRegister.DaysLeftOnTrial(LicenseID)
            sStr = "You have " & Convert.ToString(iDaysRemaining) & " days remaining to evaluate " & ProductID & " (" & LicenseID & ")."
            If bDisplay Then
                WriteMon(LicenseID, sStr)
            End If
            ' The cap means that any count from 100 upward, such as 250, comes back as 100.
            If iDaysRemaining > 99 Then
                Return 100
            Else
                Return iDaysRemaining
            End If
        Else
            sStr = "The trial period for " & ProductID & " (" & LicenseID & ") is over.  Please register it to continue using it. (1)"
            If bDisplay Then
                WriteMon(LicenseID, sStr)
            End If
            Return -1
        End If
        ValidateScriptLicenseReal = iDaysRemaining

    End Function

    Public Sub ShowHelpTopic(ByRef id As Integer)
        'just a place holder for now

    End Sub
    ''' <summary>
    ''' Parses segments such as "\W=20\P=T" into a CONTROL_PARMS that starts from the defaults set
    ''' below. Only the first letter of the key counts, in either case, and a segment without "=" as
    ''' its second character is ignored.
    ''' </summary>
    Public Function ParseAttributes(ByRef attr As String) As CONTROL_PARMS
        Dim i As Integer
        Dim index2 As Integer
        Dim temp As String = ""
        Dim ctl As CONTROL_PARMS

        On Error Resume Next
        With ctl
            .caption = ""
            .ListIndex = -1
            .Multiline = 1
            .NoNewLine = False
            .OnChange = False
            .password = False
            .Sorted = True
            .Visible = True
            .width = -1
            .ExpandColumns = 0
        End With

        ' Input shorter than two characters cannot hold a segment, so the defaults come back
        ' unchanged.
        If Len(attr) < 2 Then
            Return ctl
            Exit Function
        End If
        i = 1
        Dim num As Boolean
        Dim tempLen As Integer

        ' Text before the first backslash is ignored, so "W=20" without a leading backslash leaves
        ' the defaults in place.
        Do While InStr(i, attr, "\") > 0 And i < Len(attr)
            index2 = i
            i = InStr(index2, attr, "\")
            index2 = InStr(i + 1, attr, "\")
            If index2 = 0 Then
                temp = Mid(attr, i + 1)
                temp = temp.Trim
                i = Len(attr)
            Else
                temp = Mid(attr, i + 1, index2 - i - 1)
                temp = temp.Trim
                ' Moving i back to just before the closing backslash lets the next InStr use it as
                ' the opening of the next segment. For "\W=20\P=T" this gives "W=20" and then
                ' "P=T".
                i = index2 - 1
            End If
            If Mid(temp, 2, 1) = "=" Then
                Select Case UCase(Left(temp, 1))
                    Case "C"
                        ' A caption cannot contain a backslash, because a backslash ends the
                        ' segment.
                        If Len(temp) > 2 Then ctl.caption = Mid(temp, 3)
                    Case "E"			 'max columns used in listbox  \E3\  to expand column widths evenly
                        ' Numeric keys (E, L, M, W) accept digits only, so "W=-5" is ignored. An
                        ' empty value passes the check and Val("") sets 0.
                        num = True
                        tempLen = Len(temp)
                        For index2 = 3 To tempLen
                            If InStr("0123456789", Mid(temp, index2, 1)) = 0 Then
                                num = False
                                Exit For
                            End If
                        Next
                        If num Then ctl.ExpandColumns = Val(Mid(temp, 3))

                    Case "L"			 'ListIndex  \L5\
                        num = True
                        tempLen = Len(temp)
                        For index2 = 3 To tempLen
                            If InStr("0123456789", Mid(temp, index2, 1)) = 0 Then
                                num = False
                                Exit For
                            End If
                        Next
                        If num Then ctl.ListIndex = Val(Mid(temp, 3))
                    Case "M" 'multiline attributes
                        num = True
                        tempLen = Len(temp)
                        For index2 = 3 To tempLen
                            If InStr("0123456789", Mid(temp, index2, 1)) = 0 Then
                                num = False
                                Exit For
                            End If
                        Next
                        If num Then ctl.Multiline = Val(Mid(temp, 3))
                    Case "N" 'NoNewLine attributes
                        ' Flag keys are True only when the value starts with T or t; anything
                        ' else, including an empty value, sets False.
                        ctl.NoNewLine = IIf(UCase(Mid(temp, 3, 1)) = "T", True, False)
                    Case "O" 'Onchange attributes
                        ctl.OnChange = IIf(UCase(Mid(temp, 3, 1)) = "T", True, False)
                    Case "P" 'password attributes
                        ctl.password = IIf(UCase(Mid(temp, 3, 1)) = "T", True, False)
                    Case "S" 'sorted attributes
                        ctl.Sorted = IIf(UCase(Mid(temp, 3, 1)) = "T", True, False)
                    Case "V" 'visible attributes
                        ctl.Visible = IIf(UCase(Mid(temp, 3, 1)) = "T", True, False)
                    Case "W" 'CONTROL_PARAMS width of text box
                        num = True
                        tempLen = Len(temp)
                        For index2 = 3 To tempLen
                            If InStr("0123456789", Mid(temp, index2, 1)) = 0 Then
                                num = False
                                Exit For
                            End If
                        Next
                        If num Then ctl.width = Val(Mid(temp, 3))
                End Select
            End If
        Loop
        Return ctl
    End Function

    ''' <summary>
    ''' Each line after the count holds username, encrypted password, rights and page access, each
    ''' hex-encoded so commas can safely separate them.
    ''' </summary>
    Public Sub SaveUsers()
        Dim sLine As String = ""

        Dim usr As Users
        Dim de As DictionaryEntry

        ' thread protection 
        Dim userWriter As StreamWriter = Nothing
        ' The lock serializes saves, because every save shares the same temporary file path.
        SyncLock Global_Utils.SaveUsersLock
            Try
                ' remove any leftover temp file before writing a new one
                If File.Exists(FixPath(gExePath & "\Config\users.cfg.temp")) Then File.Delete(FixPath(gExePath & "\Config\users.cfg.temp"))
            Catch ex As Exception
                WriteMon("Error", "Unable to delete users.cfg temp file, cannot save users: " & ex.Message)
                Exit Sub
            End Try
            Try
                userWriter = New StreamWriter(FixPath(gExePath & "\Config\users.cfg.temp"))
            Catch ex As Exception
                WriteMon("Error", "Could not open user configuration file, user file was NOT saved: " & ex.Message)
                Exit Sub
            End Try
            Try
                userWriter.WriteLine(UserList.Count.ToString)
                For Each de In UserList
                    usr = CType(de.Value, Users)
                    ' Usernames with any character above 255 are written as UTF-8 hex, since
                    ' EncodeHex would clamp those characters. DecodeHex recognizes the preamble on
                    ' reading.
                    sLine = If(usr.username.Any(Function(c) AscW(c) > 255), EncodeHexUTF8(usr.username), EncodeHex(usr.username)) & "," & EncodeHex(CryptoAPI.EncryptData(usr.password, "", "", "")) & "," & EncodeHex(usr.Rights.ToString) & "," & EncodeHex(usr.page_access.ToString)
                    userWriter.WriteLine(sLine)
                Next
                Try
                    ' The writer is closed before copying, so the temporary file is complete when
                    ' it replaces the real one.
                    userWriter.Close()
                Catch : End Try
                ' Replacing users.cfg only after a full write means a failure partway through
                ' leaves the previous file in place. The temporary file stays behind until the
                ' next save deletes it.
                File.Copy(FixPath(gExePath & "\Config\users.cfg.temp"), FixPath(gExePath & "\Config\users.cfg"), True)
            Catch ex As Exception
                WriteMon("Error", "Error saving user configuration file, user file was NOT saved properly: " & ex.Message)
                Try
                    userWriter.Close()
                Catch : End Try
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Adds a single account named "default" with rights &amp;H6 and saves it straight away, so the
    ''' configuration file exists afterwards.
    ''' </summary>
    Public Sub Create_Default_Users()
        Dim user As Users
        WriteMon("Warning", "Users configuration file was not found, creating a new one with default user.")
        user = New Users
        With user
            .username = "default"
            .password = "default"
            .Rights = &H6
        End With
        UserList.Add(user.username, user)
        ' save the users to disk 
        SaveUsers()
    End Sub


End Module
