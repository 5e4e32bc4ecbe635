' Builds HTML fragments for the phone web page and assembles the call history shown on it.
' PagePermissions renders a posted form with one checkbox per page, and reads each box's state
' from the plugin INI section "permission_<user>". phoneCIDOptions renders a preferences form from
' per-user keys in the "Settings" section. GenerateCallLog reads callers.log from its last line
' backwards and turns Caller ID and Info lines into clsCallLog objects. GenerateCallLog_AddUtil
' files each object into a MySortedCallLogWDupes keyed by the chosen sort field. Both form
' builders assign the module-level strUserName, and GenerateCallLog builds its setting keys from
' it, so it reflects whichever of them ran last.
Imports System.Web
Imports Scheduler.Classes
Imports Scheduler.Classes.clsJQuery
Imports System.Web.UI.HtmlControls

Partial Module Web_UI_Phone

    'Global to hold the selected users name on phone...

    Private Function PagePermissions(ByRef strHSUser As String) As String
        ' Any runtime error makes execution continue at the next statement instead of aborting, so
        ' the form is still returned even if a settings read fails.
        On Error Resume Next

        Dim sbPerm As New clsString

        ' The permission lookups below use strUserName rather than the parameter. The value also
        ' stays set for later callers such as GenerateCallLog.
        strUserName = strHSUser

        sbPerm.Add("<form method=""post"" action=""hspw")

        If intHeadStyle = 1 Then sbPerm.Add("?headstyle=1")

        sbPerm.Add(""">")

        sbPerm.Add(HTML_StartTable(0, 0, 100, , "full_width_table"))
        sbPerm.Add("<tr class=""tableheader"">")
        sbPerm.Add("<td colspan=""2"">")
        ' The user name is encoded because it is inserted as HTML text inside the header cell.
        sbPerm.Add(HttpUtility.HtmlEncode(strHSUser))
        sbPerm.Add("</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tablecolumn"">")
        sbPerm.Add("<td width='250'>Can Access</td>")
        sbPerm.Add("<td>Page</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tablerowodd"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_answer"" ")

        ' A box is checked only when the stored value is exactly "1"; a missing key falls back to
        ' "0", leaving it unchecked. For user "bob" the lookup is section "permission_bob", key
        ' "page_answer".
        If GetSettingWithFile("", "permission_" & strUserName, "page_answer", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        ' Browsers post a checkbox only when it is checked, so a submitted form carries
        ' page_answer=1 for checked boxes and omits the field otherwise.
        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>Messages</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tableroweven"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_callerid"" ")

        If GetSettingWithFile("", "permission_" & strUserName, "page_callerid", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>Caller ID</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tablerowodd"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_phonebook"" ")

        If GetSettingWithFile("", "permission_" & strUserName, "page_phonebook", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>Address Book</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tablerowodd"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_vboxadmin"" ")

        If GetSettingWithFile("", "permission_" & strUserName, "page_vboxadmin", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>Mailbox Admin</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tableroweven"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_useradmin"" ")

        If GetSettingWithFile("", "permission_" & strUserName, "page_useradmin", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>User Admin</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("<tr class=""tablerowodd"">")
        sbPerm.Add("<td><input type=""checkbox"" class=""formradio"" name=""page_admin"" ")

        If GetSettingWithFile("", "permission_" & strUserName, "page_admin", "0", PluginINI) = "1" Then sbPerm.Add("checked ")

        sbPerm.Add("value=""1""></td>")
        sbPerm.Add("<td>Admin</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add(HTML_StartRow)
        sbPerm.Add("<td align=""center"" colspan=""2"">")
        ' A submit button's name and value are posted only when that button is used to send the
        ' form, which tells this save apart from other posts to the same page.
        sbPerm.Add("<input type=""submit"" class=""formbutton"" name=""pagepermissionsave"" value=""Save Changes"">")
        sbPerm.Add("</td>")
        sbPerm.Add("</tr>" & vbCrLf)
        sbPerm.Add(vbCrLf)

        sbPerm.Add("</table>")
        ' The hidden fields post the page identity and the user these checkboxes belong to,
        ' because the checkbox names themselves carry no user.
        sbPerm.Add(AddHidden("ref_page", "hspw"))
        sbPerm.Add(AddHidden("selecteduser", strHSUser))
        sbPerm.Add("</form>")

        Return sbPerm.value

    End Function

    'Creates page options for hspw,  like history count, caller id type,
    'how calls are shown, etc....
    Private Function phoneCIDOptions() As String

        ' Reused for two different settings below; each read overwrites the previous one before
        ' its select list is built.
        Dim sCalls As String = ""

        Dim stb As New clsString
        stb.Add(vbCrLf)

        ' This form always edits the currently logged-in user's preferences, and it overwrites the
        ' shared strUserName that GenerateCallLog later reads.
        strUserName = gCurrentUserObj.username

        stb.Add("<form method=""post"" action=""/hspw")

        If intHeadStyle = 1 Then stb.Add("?headstyle=1")
        stb.Add(""">")

        stb.Add(HTML_StartTable(0, 0, 100, , "full_width_table"))
        stb.Add(HTML_StartRow)

        stb.Add("<td colspan=""2"" class=""tableheader"">Preferences</td>")

        stb.Add("</tr>" & vbCrLf)
        stb.Add(vbCrLf)

        stb.Add("<tr class=""tablerowodd"">")
        stb.Add("<td>How many calls to display in Caller ID History</td>")
        stb.Add("<td><input type=""text"" name=""callhistnum"" value=""")
        ' Per-user keys are the user name joined directly to the key name with no separator: "bob"
        ' gives "bobcallhistory". If the key is absent, the default is "50".
        stb.Add(HttpUtility.HtmlAttributeEncode(GetSettingWithFile("", "Settings", strUserName & "callhistory", "50", PluginINI)))
        stb.Add("""></td>")

        stb.Add("</tr>" & vbCrLf)
        stb.Add(vbCrLf)

        stb.Add("<tr class=""tableroweven"">")
        stb.Add("<td>Page Style</td>")
        stb.Add("<td>")

        ' The default "1" preselects Caller ID Box when the user has never saved a view.
        sCalls = GetSettingWithFile("", "Settings", strUserName & "calleridview", "1", PluginINI)

        stb.Add("<select name=""calleridview"" class=""formdropdown"">")
        stb.Add("<option value=""1"" ")

        If sCalls = "1" Then stb.Add("selected ")

        stb.Add(">Caller ID Box</option>" & vbCrLf)

        stb.Add("<option value=""2"" ")
        If sCalls = "2" Then stb.Add("selected ")

        stb.Add(">Caller ID List</option>" & vbCrLf)
        stb.Add("</select>" & vbCrLf)
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add(vbCrLf)

        stb.Add("<tr class=""tablerowodd"">")
        stb.Add("<td>Call Types</td>")
        stb.Add("<td>")

        ' The default here is "0", which matches no option, so nothing is marked selected and the
        ' browser shows the first entry (Incoming). GenerateCallLog reads the same key with
        ' default "1".
        sCalls = GetSettingWithFile("", "Settings", strUserName & "calleridtype", "0", PluginINI)

        stb.Add("<select name=""calleridtype"" class=""formdropdown"">")
        stb.Add(vbCrLf)
        stb.Add("<option value=""1"" ")
        If sCalls = "1" Then stb.Add("selected")
        stb.Add(">Incoming</option>")
        stb.Add(vbCrLf)
        stb.Add("<option value=""2"" ")
        If sCalls = "2" Then stb.Add("selected")
        stb.Add(">Outgoing</option>")
        stb.Add(vbCrLf)
        stb.Add("<option value=""3"" ")
        If sCalls = "3" Then stb.Add("selected")
        stb.Add(">Both</option>")
        stb.Add(vbCrLf)
        stb.Add("</select></td></tr>" & vbCrLf)
        stb.Add(vbCrLf)

        stb.Add(HTML_StartRow)
        stb.Add("<td align=""center"" colspan=""2"">")
        ' Only the clicked submit button's name is posted, which is how Save and Cancel can be
        ' told apart.
        stb.Add("<input type=""submit"" name=""saveadminoptions"" class=""formbutton"" value=""Save"">")
        stb.Add("<input type=""submit"" name=""cancelchange"" class=""formbutton"" value=""Cancel"">")
        stb.Add("</td>")
        stb.Add("</tr>" & vbCrLf)
        stb.Add(vbCrLf)

        stb.Add("</table>")
        stb.Add(AddHidden("ref_page", "hspw"))
        stb.Add("</form>")
        stb.Add(vbCrLf)

        Return stb.value

    End Function
    ''' <summary>
    ''' Picks the sort key for one entry and adds it to the collection. The collection is passed
    ''' ByRef, so one created here is seen by the caller. A Nothing entry is ignored. A Nothing,
    ''' empty or unrecognised SortBy falls back to the date key. A Nothing key field is replaced by
    ''' "" on the entry itself, so the entry is changed as well as filed.
    ''' </summary>
    Private Sub GenerateCallLog_AddUtil(ByVal SortBy As String, ByRef LogEntry As clsCallLog, ByRef arrCalls As MySortedCallLogWDupes)
        If arrCalls Is Nothing Then arrCalls = New MySortedCallLogWDupes

        If LogEntry Is Nothing Then Exit Sub

        If SortBy Is Nothing Then SortBy = "date"
        If String.IsNullOrEmpty(SortBy.Trim) Then SortBy = "date"

        ' Trim and ToLower make " Name " and "NAME" match the "name" case.
        Select Case SortBy.Trim.ToLower
            Case "date"
                ' Misc holds the call time as a fixed-width, year-first digit string
                ' (yyyyMMddHHmmssff), so ordering by this text matches ordering by time.
                If LogEntry.Misc Is Nothing Then LogEntry.Misc = ""
                arrCalls.Add(LogEntry.Misc, LogEntry)
            Case "name"
                If LogEntry.CallFromFull Is Nothing Then LogEntry.CallFromFull = ""
                arrCalls.Add(LogEntry.CallFromFull, LogEntry)
            Case "number"
                If LogEntry.CallNumber Is Nothing Then LogEntry.CallNumber = ""
                arrCalls.Add(LogEntry.CallNumber, LogEntry)
            Case "type"
                If LogEntry.NumType Is Nothing Then LogEntry.NumType = ""
                arrCalls.Add(LogEntry.NumType, LogEntry)
            Case Else
                If LogEntry.Misc Is Nothing Then LogEntry.Misc = ""
                arrCalls.Add(LogEntry.Misc, LogEntry)
        End Select

    End Sub
    ''' <summary>
    ''' Builds the call history for the current strUserName. It walks callers.log from the last line
    ''' backwards and stops once the configured number of entries has been added or after 10000 loop
    ''' passes. Every entry is filed through GenerateCallLog_AddUtil using SortBy.
    ''' </summary>
    Private Function GenerateCallLog(ByVal SortBy As String) As MySortedCallLogWDupes

        Dim sbText As New clsString

        Dim sNumber As String = ""
        Dim sCalls As String = ""
        Dim sCall As String = ""
        Dim sName As String
        Dim sTel As String
        Dim sb() As String
        Dim Temp() As String
        Dim TempName() As String
        Dim BookEntry() As String
        Dim iLocalCallLength As Integer
        Dim objCallLog As clsCallLog
        Dim arrCalls As New MySortedCallLogWDupes
        ' Errors from malformed lines or failed conversions do not abort the list; execution
        ' resumes at the following statement.
        On Error Resume Next

        'Get the users call history...
        sCalls = getFile(gExePath & "\Data\HSPhone\Callers.log")

        ' An empty or whitespace-only read produces a single placeholder entry instead of an empty
        ' list, and a message is written to the log.
        If sCalls.Trim.Length = 0 Then
            WriteMon("HSPhone", "The callers.log file is missing from the HomeSeer directory.", "")
            objCallLog = New clsCallLog
            With objCallLog
                .CallFrom = "Missing callers.log"
                .CallFromFull = .CallFrom
                .CallNumber = ""
                .NumType = ""
                .InPBook = False
                .Display = ""
                .CallDateTime = Now
                ' Misc is filled so the placeholder still has a usable key when sorted by date.
                .Misc = Format(Now, "yyyyMMddHHmmssff")
            End With
            sNumber = "" 'There isn't a number for the missing file...
            Call GenerateCallLog_AddUtil(SortBy, objCallLog, arrCalls)

        Else


            ' Val turns non-numeric text into 0, which makes the loop below never run and returns
            ' an empty list. A value of "30" allows at most 30 entries.
            Dim iMax As Int16 = CShort(Val(Trim(GetSettingWithFile("", "Settings", strUserName & "callhistory", 50, PluginINI))))
            ' When intUsePPC is 1, the history is capped at 25 entries regardless of the user
            ' setting.
            If intUsePPC = 1 Then iMax = 25

            ' m limits the loop to 10000 passes. It is the only thing that ends the loop when the
            ' file runs out of lines before iMax entries are found.
            Dim m As Int16 = 10000
            ' calleridtype is used as bit flags: 1 means incoming, 2 means outgoing, 3 means both.
            ' With 3, (3 And 1) sets iIn and (3 And 2) sets iOut; with the default "1", only
            ' incoming calls are listed.
            Dim iCallType As Int16 = CShort(GetSettingWithFile("", "Settings", strUserName & "calleridtype", "1", PluginINI))
            Dim iIn As Int16 = 0
            Dim iOut As Int16 = 0

            If iCallType And 1 Then iIn = 1
            If iCallType And 2 Then iOut = 1
            ' When intUsePPC is 1, outgoing calls are always included, whatever calleridtype says.
            If intUsePPC = 1 Then iOut = 1

            '"~!~" is used as a seperator in in the callers.log file.
            'The "~!~" is placed in the file without spaces, so after it is parsed, we
            'cant add spaces because it will mess up the file names used by the program to
            'generate the buttons on the page.
            Temp = Split(sCalls, vbCrLf)
            ' Starting at the highest index means the last lines of the file are examined first.
            iLocalCallLength = UBound(Temp)

            Do While iMax > 0

                If Not (iLocalCallLength < 0) Then
                    sCall = Temp(iLocalCallLength)
                    iLocalCallLength = iLocalCallLength - 1
                    ' Field 0 is parsed as the date, field 1 is the record kind ("Caller ID" or
                    ' "Info"), and field 2 holds the call details.
                    sb = Split(sCall, "~!~")

                    ' A line without the separator is skipped, but the pass still counts against
                    ' m.
                    If UBound(sb) > 0 Then
                        If sb(1) = "Caller ID" Then
                            'Incoming call...
                            If iIn = 1 Then
                                ' Splitting on "Name:" leaves the number portion in element 0 and
                                ' the caller name text in element 1.
                                TempName = Split(sb(2), "Name:")

                                'TempName(0) holds either the number alone or an extension text
                                'followed by the number. Keep only the part from "Number:" on,
                                'so the name and extension are removed and just the number stays.
                                TempName(0) = Mid(TempName(0), InStr(TempName(0), "Number:"))

                                ' For example "Number: 5551234" becomes "5551234" before
                                ' CleanNumber normalises it for the address book lookup.
                                sNumber = Replace(TempName(0), "Number: ", "")
                                sNumber = CleanNumber(sNumber, False)

                                ' An empty result is treated as not found. Otherwise the result is
                                ' a "|"-separated record read below as first name, last name,
                                ' number type, number and display value.
                                sName = CheckAddressBook(sNumber)

                                objCallLog = New clsCallLog
                                ' The entry counts toward iMax as soon as the incoming call is
                                ' accepted, before its fields are filled.
                                iMax = CShort(iMax - 1)

                                If sName = "" Then

                                    'Incoming caller is NOT in the phone book...
                                    sTel = formatPhone(sNumber)

                                    sName = Trim(TempName(1))
                                    sName = Replace(sName, """", "")
                                    ' A bare "O" name on a call that has a number is replaced with
                                    ' "Unknown".
                                    If Trim(sTel) <> "" And Trim(sName) = "O" Then
                                        sName = "Unknown"
                                    End If


                                    ' The list view ("2") keeps the whole name. Other views cut
                                    ' names longer than 15 characters to 15 plus "...", so a
                                    ' 20-character name shows as 18 characters. CallFromFull
                                    ' always keeps the whole name.
                                    If GetSettingWithFile("", "Settings", strUserName & "calleridview", "", PluginINI) = "2" Then
                                        objCallLog.CallFrom = sName
                                        objCallLog.CallFromFull = sName
                                    Else
                                        If Len(sName) > 15 Then
                                            objCallLog.CallFrom = Left(sName, 15) & "..."
                                        Else
                                            objCallLog.CallFrom = sName
                                        End If
                                        objCallLog.CallFromFull = sName
                                    End If

                                    objCallLog.CallNumber = sTel
                                    objCallLog.NumType = "Number"
                                    objCallLog.InPBook = False
                                    objCallLog.Display = "" 'Unkown

                                Else

                                    'Incoming caller IS in the phone book...
                                    BookEntry = Split(sName, "|")
                                    sName = Trim(BookEntry(0) & " " & BookEntry(1))

                                    If GetSettingWithFile("", "Settings", strUserName & "calleridview", "", PluginINI) = "2" Then
                                        objCallLog.CallFrom = sName
                                        objCallLog.CallFromFull = sName
                                    Else
                                        If Len(sName) > 15 Then
                                            objCallLog.CallFrom = Left(sName, 15) & "..."
                                        Else
                                            objCallLog.CallFrom = sName
                                        End If
                                    End If
                                    ' The full name is stored after the branch, so it is set
                                    ' whichever view is chosen.
                                    objCallLog.CallFromFull = sName
                                    objCallLog.CallNumber = BookEntry(3)
                                    objCallLog.NumType = BookEntry(2)
                                    objCallLog.InPBook = True
                                    objCallLog.Display = BookEntry(4)
                                End If
                                objCallLog.CallDirection = "Incoming"
                                sbText.Reset()

                                ' If the date field does not parse, CallDateTime and Misc stay
                                ' unset. AddUtil then files the entry under "" when sorting by
                                ' date.
                                If IsDate(sb(0)) Then
                                    objCallLog.CallDateTime = CDate(sb(0))
                                    objCallLog.Misc = Format(CDate(sb(0)), "yyyyMMddHHmmssff")
                                End If


                                Call GenerateCallLog_AddUtil(SortBy, objCallLog, arrCalls)

                            End If

                        ElseIf sb(1) = "Info" Then
                            'Outgoing call...
                            If iOut = 1 Then
                                ' Only Info lines containing one of these phrases are outgoing calls. The
                                ' test is case-insensitive, and other Info lines neither add an
                                ' entry nor use up iMax.
                                If InStr(LCase(sb(2)), "outgoing call, number:") > 0 OrElse (InStr(LCase(sb(2)), "outgoing call:") > 0 AndAlso InStr(sb(2), "(") > 0) Then
                                    'Possible a+ outgoing call...
                                    Dim bIsValidType As Short = 0

                                    objCallLog = New clsCallLog
                                    ' As with incoming calls, the entry counts against iMax as
                                    ' soon as the line is accepted.
                                    iMax = CShort(iMax - 1)

                                    Dim strCLogName_temp As String
                                    If InStr(sb(2), "(") = 0 Then
                                        sTel = Replace(sb(2), "Outgoing call, Number: ", "").Trim
                                        Dim strNumberOnly As String = sTel
                                        ' The number is taken as the text up to the first space
                                        ' after the prefix is removed.
                                        strNumberOnly = strNumberOnly.Substring(0, strNumberOnly.IndexOf(" "))
                                        If Len(strNumberOnly) > 15 Then
                                            ' Numbers longer than 15 characters are shortened to
                                            ' 12 plus "...", giving 15 characters for display.
                                            strNumberOnly = Left(strNumberOnly, 12) & "..."
                                        End If
                                        objCallLog.CallNumber = strNumberOnly

                                        ' Dashes and spaces are removed so the lookup compares
                                        ' digits only, e.g. "555-1234" becomes "5551234".
                                        strNumberOnly = Replace(strNumberOnly, "-", "")
                                        strNumberOnly = Replace(strNumberOnly, " ", "")

                                        strCLogName_temp = CheckAddressBook(strNumberOnly)
                                        BookEntry = Split(strCLogName_temp, "|")

                                        objCallLog.CallFrom = BookEntry(0) & " " & BookEntry(1)
                                        objCallLog.CallFromFull = objCallLog.CallFrom

                                        ' An empty number type means the lookup found no entry, so
                                        ' the number is kept as logged. A found entry replaces it
                                        ' with the address book number.
                                        If BookEntry(2) = "" Then
                                            objCallLog.NumType = "Number"
                                            objCallLog.InPBook = False
                                        Else
                                            objCallLog.NumType = BookEntry(2)
                                            objCallLog.InPBook = True
                                            objCallLog.CallNumber = BookEntry(3)
                                        End If
                                        objCallLog.Display = ""
                                        objCallLog.CallDirection = "Outgoing"
                                        bIsValidType = 1
                                    Else
                                        ' For "Outgoing call: Office (555-1234)", element 1 gives
                                        ' "555-1234" once ")" is removed, and element 0 gives the
                                        ' caller text.
                                        TempName = Split(sb(2), "(")
                                        sTel = TempName(1)
                                        sTel = Replace(sTel, ")", "")
                                        objCallLog.CallNumber = sTel

                                        sTel = TempName(0)
                                        ' The first two removals cover two casings of the prefix,
                                        ' and the third removal is case-insensitive. Trim then
                                        ' drops the space that preceded "(", e.g. leaving
                                        ' "Office".
                                        sTel = Replace(sTel, "Outgoing Call: ", "")
                                        sTel = Replace(sTel, "Outgoing call: ", "")
                                        sTel = Replace(sTel, "Outgoing call, Number: ", "", 1, -1, CompareMethod.Text)
                                        sTel = Trim(sTel)
                                        objCallLog.CallFrom = sTel
                                        objCallLog.CallFromFull = sTel
                                        objCallLog.NumType = "Number"
                                        objCallLog.InPBook = True
                                        objCallLog.Display = ""
                                        objCallLog.CallDirection = "Outgoing"
                                        bIsValidType = 1
                                    End If

                                    'Set date, if provided
                                    If bIsValidType = 1 Then
                                        If IsDate(sb(0)) Then
                                            objCallLog.CallDateTime = CDate(sb(0))
                                            objCallLog.Misc = Format(CDate(sb(0)), "yyyyMMddHHmmssff")
                                        End If
                                    End If
                                    ' The entry is added even when no date was parsed.
                                    Call GenerateCallLog_AddUtil(SortBy, objCallLog, arrCalls)
                                End If
                            End If
                        End If
                    End If
                End If
                ' m drops on every pass, including passes over skipped lines and passes after the
                ' file is exhausted. Reaching 0 forces iMax to 0 and ends the loop.
                m = CShort(m - 1)
                If m = 0 Then iMax = 0
            Loop

        End If
        ' The collection is created at declaration, so the caller receives an object even when no
        ' line qualified.
        Return arrCalls

    End Function


End Module
