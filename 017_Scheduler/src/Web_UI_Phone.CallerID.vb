' Builds the HTML for the caller ID section of the phone web UI. It is compiled only when CONFIG
' is not "MAC". CallerIDBox first checks page security, then loads the sorted call log through
' GenerateCallLog. It renders one of three layouts: a compact table when intUsePPC is 1, a
' sortable list with per-row dial and add forms when the user's "calleridview" setting is "2", or
' a graphic phone panel. The graphic panel is driven by a JavaScript array of calls, which is
' registered through confPage.AddScript and updates spans whose ids the markup supplies.
' CallerHtml and CallerJs are the escaping helpers applied to call-log text placed in markup and
' in JavaScript string literals.
#If CONFIG <> "MAC" Then
Imports System.Runtime.InteropServices
Imports Scheduler.Classes

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns the section's HTML and may register a script block on confPage. strOrderBy is passed
    ''' to GenerateCallLog and compared with "date", "name", "number" and "type" for the header
    ''' links. strOrderDir is taken ByRef, so the default of "d" set below also reaches the caller's
    ''' variable. intCaller is only printed as the "Selected" counter.
    ''' </summary>
    Private Function CallerIDBox(ByRef intCaller As Short, ByRef strOrderBy As String, ByRef strOrderDir As String, ByRef confPage As Web_Server.confPageBuilder) As String

        Dim sStrBuild As New Text.StringBuilder
        ' Holds the log returned by GenerateCallLog. The instance created here is replaced by that
        ' result.
        Dim cLog As New MySortedCallLogWDupes
        ' Receives the generated array and navigation functions only in the graphic view.
        ' Otherwise it stays empty, but it is still wrapped in a script tag later.
        Dim scriptLines As String = ""
        Dim trColor As String = ""

        ' After the data pass, this holds the entry whose values fill the graphic panel's spans
        ' when the page first loads.
        Dim objCall As clsCallLog = Nothing

        ' Any runtime error from here on skips to the next statement instead of aborting. Err is
        ' checked once at the end and its description is logged, so partially built HTML can still
        ' be returned.
        On Error Resume Next

        ' strUserName is assigned here rather than declared locally. It prefixes the per-user
        ' setting keys such as "calleridview" and "ppcshowanswer".
        strUserName = gCurrentUserObj.username

        Dim thisSecurity As Web_Server.PageSecurity

        thisSecurity = GetPageSecurity("page_callerid")

        ' A security value of 0 returns only the access-denied table and exits before the error
        ' check at the end.
        If thisSecurity = 0 Then
            sStrBuild.Append(vbNewLine)
            sStrBuild.Append("<table>")
            sStrBuild.Append("<tr class=""tableheader"">")
            sStrBuild.Append("<td>")
            sStrBuild.Append("Security Check")
            sStrBuild.Append("</td>")
            sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

            sStrBuild.Append("<tr class=""tablerowodd"">")
            sStrBuild.Append("<td>")
            sStrBuild.Append("You (" & strUserName & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.")
            sStrBuild.Append("</td>")
            sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

            sStrBuild.Append("</table>")
            sStrBuild.Append(vbCrLf)
            CallerIDBox = sStrBuild.ToString
            Exit Function
        End If

        'retrieve history for sort order

        cLog = GenerateCallLog(strOrderBy)

        ' Nothing is tested first so that Trim is never called on it. A blank or whitespace-only
        ' value falls back to "d" on the next line, which means descending order.
        If strOrderDir Is Nothing Then strOrderDir = "d"
        If String.IsNullOrEmpty(strOrderDir.Trim) Then strOrderDir = "d"

        ' Starts a fresh builder that will hold the script text: the caller array first, then the
        ' functions appended after it.
        sStrBuild = New Text.StringBuilder

        'Output history

        Dim strTemp As Short = CShort(cLog.Count)
        ' strTemp is the entry count, not text. It is reused later as the literal total in the
        ' navigation functions and in the "Total" counter, and as the test for whether history
        ' exists.
        If strTemp > 0 Then

            ' In list view no JavaScript array is built. objCall gets a blank entry, which the
            ' selection step below replaces with a real log entry.
            If GetSettingWithFile("", "Settings", strUserName & "calleridview", "", PluginINI) = "2" Then

                'don't initialize array if it's going to be empty

                'update call display info
                objCall = New clsCallLog
                objCall.CallFrom = ""
                objCall.CallFromFull = ""

            Else

                ' Each inner array follows a fixed index layout read by the functions below: 0
                ' date, 1 time, 2 short name, 3 number, 4 padded number type, 5 "Yes"/"No" in
                ' phone book, 6 display image, 7 direction, 8 full name.
                sStrBuild.Append("var aCallerArray = new Array( ")
                Dim intLoopStart As Integer
                Dim intLoopEnd As Integer
                Dim intLoopStep As Integer

                ' Descending order walks from the last log index down to 0, so aCallerArray[0] is
                ' the last log entry. For example, with 3 entries, "d" visits rows 2, 1, 0 and "a"
                ' visits rows 0, 1, 2.
                If strOrderDir.Trim.ToLower = "d" Then
                    intLoopStart = cLog.CountMinusOne
                    intLoopEnd = 0
                    intLoopStep = -1
                Else
                    intLoopStart = 0
                    intLoopEnd = cLog.CountMinusOne
                    intLoopStep = 1
                End If

                For intRow As Short = CShort(intLoopStart) To CShort(intLoopEnd) Step CShort(intLoopStep)

                    objCall = cLog.GetByIndex(intRow)

                    If objCall IsNot Nothing Then

                        ' CallFrom is HTML-encoded and then JS-escaped because showMe writes it
                        ' through innerHTML. CallNumber is only JS-escaped because showMe inserts
                        ' it as a text node.
                        sStrBuild.Append("new Array(""" & Format(objCall.CallDateTime, "ddd, MMM d, yyyy") & """,""" & FormatDateTime(objCall.CallDateTime, DateFormat.LongTime) & """,""" & CallerJs(CallerHtml(Trim(objCall.CallFrom))) & """,""" & CallerJs(objCall.CallNumber) & """,""")
                        ' Pads short number types with non-breaking spaces up to six characters.
                        ' For example, "Cell" (4) becomes two spaces plus "Cell". Types of 6 or
                        ' more characters pass unchanged. Types shorter than 3 characters append
                        ' nothing, leaving the field empty.
                        If Len(objCall.NumType) < 6 Then
                            If Len(objCall.NumType) = 3 Then
                                sStrBuild.Append("&nbsp;&nbsp;&nbsp;" & CallerJs(CallerHtml(objCall.NumType)))
                            ElseIf Len(objCall.NumType) = 4 Then
                                Call sStrBuild.Append("&nbsp;&nbsp;" & CallerJs(CallerHtml(objCall.NumType)))
                            ElseIf Len(objCall.NumType) = 5 Then
                                Call sStrBuild.Append("&nbsp;" & CallerJs(CallerHtml(objCall.NumType)))
                            End If
                        Else
                            Call sStrBuild.Append(CallerJs(CallerHtml(objCall.NumType)))
                        End If
                        ' Display goes only through CallerJs because showMe uses it as an image
                        ' src. The full name at index 8 is what phonebookadd offers to save.
                        sStrBuild.Append(""",""" & IIf(objCall.InPBook, "Yes", "No") & """,""" & CallerJs(objCall.Display) & """,""" & CallerJs(CallerHtml(objCall.CallDirection)) & """,""" _
                        & CallerJs(objCall.CallFromFull) & """)")
                        ' A comma separates inner arrays and is left off after the row equal to
                        ' intLoopEnd, which is the last row in walk order.
                        If intRow <> intLoopEnd Then sStrBuild.Append(",")
                        sStrBuild.Append(vbCrLf)
                    End If
                Next
                sStrBuild.Append(");" & vbCrLf & vbNewLine)

            End If

        Else 'create no history message entry

            'define call display info
            objCall = New clsCallLog
            ' The placeholder entry fills the graphic panel's static spans when the log is empty.
            ' No JavaScript array is emitted in that case.
            objCall.CallFrom = "No history"
            objCall.CallFromFull = "No history"
            objCall.NumType = "Number"
            objCall.InPBook = False
            objCall.CallDateTime = Now

        End If

        'display the latest log entry
        If strTemp > 0 Then
            ' Picks the entry that the script order places first: the last index when descending,
            ' index 0 when ascending. The static panel then matches aCallerArray[0].
            If cLog.Count > 0 Then
                If strOrderDir.Trim.ToLower = "d" Then
                    objCall = cLog.GetByIndex(cLog.CountMinusOne)
                Else
                    objCall = cLog.GetByIndex(0)
                End If
            End If
        End If

        ' The empty Then branch means list view emits no functions, and scriptLines stays empty.
        If GetSettingWithFile("", "Settings", strUserName & "calleridview", "", PluginINI) = "2" Then
        Else

            ' phonebookadd reads the selected position from the currentCaller span text, which is
            ' one-based and zero-padded. JavaScript coerces "03" - 1 to 2, so it reads
            ' aCallerArray[2]. It then takes the name from index 8 and the number from index 3.
            sStrBuild.Append("function phonebookadd() {" & vbCrLf)
            sStrBuild.Append(" intMessage = currentCaller.innerHTML;" & vbCrLf)
            sStrBuild.Append(" strName = aCallerArray[intMessage-1][8];" & vbCrLf)
            sStrBuild.Append(" strNumb = aCallerArray[intMessage-1][3];" & vbCrLf)
            sStrBuild.Append(" if (strNumb.toString().length == 0) { " & vbCrLf)
            sStrBuild.Append("  alert('The phone number is not available for ' + strName + '.  You can not add this caller to the address book.'); " & vbCrLf)
            sStrBuild.Append(" } else {" & vbCrLf)
            sStrBuild.Append("  intAnswer = confirm('Click Ok to add ' + strName + ' to the HomeSeer Phone address book.\n The phone number is ' + strNumb + '.');" & vbCrLf)
            sStrBuild.Append("  if (intAnswer) {" & vbCrLf)
            ' gPhoneEditAfterAdd chooses between opening the phone book add page in a new window
            ' and requesting the add action directly.
            If gPhoneEditAfterAdd Then
                Call sStrBuild.Append("window.open('/hspw?page=addphonebook&name=' + encodeURIComponent(strName) + '&number=' + encodeURIComponent(strNumb), 'Edit');" & vbCrLf)
            Else
                ' Assigning a src to the playMessage element makes the browser request the action
                ' URL while the page stays where it is.
                Call sStrBuild.Append("playMessage.src='/hspw?no_page_gen=1&doaction=addpb&name=' + encodeURIComponent(strName) + '&number=' + encodeURIComponent(strNumb); " & vbCrLf)
            End If

            sStrBuild.Append("  } else { " & vbCrLf)
            sStrBuild.Append("   return false; " & vbCrLf)
            sStrBuild.Append("  }" & vbCrLf)
            sStrBuild.Append(" }" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)

            'javascript function to dial the currently displayed number
            sStrBuild.Append("function dialthisnumber()" & vbCrLf)
            sStrBuild.Append("{" & vbCrLf)
            ' dialthisnumber uses the same one-based lookup and asks for confirmation before it
            ' requests the dial action for the number at index 3.
            sStrBuild.Append("intMessage = currentCaller.innerHTML;" & vbCrLf)
            sStrBuild.Append("strNumb = aCallerArray[intMessage-1][3];" & vbCrLf)
            sStrBuild.Append("intAnswer = confirm('Click Ok to dial ' + strNumb + '.\n Please pick up the phone to talk to this caller.');" & vbCrLf)
            sStrBuild.Append("if (intAnswer) " & vbCrLf)
            sStrBuild.Append("{ playMessage.src='/hspw?no_page_gen=1&doaction=dialnum&number=' + encodeURIComponent(strNumb);}" & vbCrLf)
            sStrBuild.Append("else" & vbCrLf)
            sStrBuild.Append("{ return false; }" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)

            'javascript to advance to the next message
            sStrBuild.Append("function nextMessage() {" & vbCrLf)
            ' nextMessage increments the position and wraps past the server-supplied total back to
            ' 1. For example, with a total of 12, "12" becomes 13, then 1, then "01". The leading
            ' zero is put back so the span keeps two digits.
            sStrBuild.Append("intMessage = currentCaller.innerHTML;" & vbCrLf)
            sStrBuild.Append("intMessage++;" & vbCrLf)
            ' strTemp is written in as a literal, so the wrap bound is fixed to the count at
            ' render time.
            sStrBuild.Append("if (intMessage > " & strTemp & ") {" & vbCrLf)
            sStrBuild.Append("intMessage = 1;}" & vbCrLf)
            sStrBuild.Append("if (intMessage.toString().length < 2) {" & vbCrLf)
            sStrBuild.Append("intMessage = '0' + intMessage; }" & vbCrLf)
            sStrBuild.Append("currentCaller.innerHTML = intMessage;" & vbCrLf)
            sStrBuild.Append("showMe(intMessage);" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)

            'javascript to go back to the previous message
            sStrBuild.Append("function prevMessage() {" & vbCrLf)
            sStrBuild.Append("intMessage = currentCaller.innerHTML;" & vbCrLf)
            sStrBuild.Append("intMessage--;" & vbCrLf)
            ' prevMessage wraps below 1 to the total. For example, with a total of 5, "01" becomes
            ' 0, then 5, and is shown as "05".
            sStrBuild.Append("if (intMessage < 1) {" & vbCrLf)
            sStrBuild.Append("intMessage = " & strTemp & ";}" & vbCrLf)
            sStrBuild.Append("if (intMessage.toString().length < 2) {" & vbCrLf)
            sStrBuild.Append("intMessage = '0' + intMessage; }" & vbCrLf)
            sStrBuild.Append("currentCaller.innerHTML = intMessage;" & vbCrLf)
            sStrBuild.Append("showMe(intMessage);" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)

            'javascript to display all the info about a caller
            sStrBuild.Append("function showMe(intMessage) {" & vbCrLf)
            ' showMe receives the one-based position and reads the array fields using the index
            ' layout above.
            sStrBuild.Append("strDate = aCallerArray[intMessage-1][0];" & vbCrLf)
            sStrBuild.Append("strTime = aCallerArray[intMessage-1][1];" & vbCrLf)
            sStrBuild.Append("strName = aCallerArray[intMessage-1][2];" & vbCrLf)
            sStrBuild.Append("strNumb = aCallerArray[intMessage-1][3];" & vbCrLf)
            sStrBuild.Append("strDir = aCallerArray[intMessage-1][7];" & vbCrLf)
            sStrBuild.Append("strInPBk = aCallerArray[intMessage-1][5];" & vbCrLf)
            ' The add button is hidden when the caller is already in the phone book or has no
            ' number. The dial button is hidden only when the number is empty.
            sStrBuild.Append("if (strInPBk == 'Yes' || strNumb == '') { " & vbCrLf)
            sStrBuild.Append("phoneBook.style.display='none'; " & vbCrLf)
            sStrBuild.Append("} else {" & vbCrLf)
            sStrBuild.Append(" phoneBook.style.display='';" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)
            sStrBuild.Append("if (strNumb == '') {" & vbCrLf)
            sStrBuild.Append("dialnumber.style.display='none'; " & vbCrLf)
            sStrBuild.Append("} else {" & vbCrLf)
            sStrBuild.Append("dialnumber.style.display=''; " & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)
            sStrBuild.Append(" strImage = aCallerArray[intMessage-1][6];" & vbCrLf)
            sStrBuild.Append(" strCallType = aCallerArray[intMessage-1][4];" & vbCrLf)
            sStrBuild.Append(" if (strImage != '') {" & vbCrLf)
            sStrBuild.Append("displayImage.src=strImage;" & vbCrLf)
            sStrBuild.Append("displayImage.style.display='';" & vbCrLf)
            sStrBuild.Append("} else {" & vbCrLf)
            sStrBuild.Append("displayImage.style.display='none';" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)
            ' The name goes in through innerHTML, which is why it was HTML-encoded on the server.
            ' The number span is cleared and then given a text node, so markup in the number is
            ' never parsed.
            sStrBuild.Append("callerinfo.innerHTML = strName;" & vbCrLf)
            sStrBuild.Append("callernumber.innerHTML = '';" & vbCrLf)
            sStrBuild.Append("callernumber.appendChild(document.createTextNode(strNumb));" & vbCrLf)
            sStrBuild.Append("calldt.innerHTML = strDate;" & vbCrLf)
            sStrBuild.Append("calltm.innerHTML = strTime;" & vbCrLf)
            sStrBuild.Append("callnumtype.innerHTML = strCallType;" & vbCrLf)
            sStrBuild.Append("calldir.innerHTML = strDir;" & vbCrLf)
            sStrBuild.Append("}" & vbCrLf)

            ' Captures the whole script, meaning the array from the first pass plus these
            ' functions. This works because the builder was not reset between the two.
            scriptLines = sStrBuild.ToString
        End If

        'start building string of whatever it is for display
        sStrBuild = New Text.StringBuilder
        ' A new builder for the visible markup, kept separate from the captured script text.
        sStrBuild.Append(vbCrLf)

        ' The compact layout lists every entry in a plain table and registers no script.
        If intUsePPC = 1 Then
            sStrBuild.Append("<table>")
            sStrBuild.Append(HTML_StartRow)
            ' The title color comes from the touchpad settings file and defaults to white.
            sStrBuild.Append("<td colspan=""5"" bgcolor=""" & GetSettingWithFile("", "PocketPC", "titleColor", "#ffffff", "hspi_touchpad.ini") & """><font size=""4""><b>Caller ID</b></font></td>")
            sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

            If strTemp = 0 Then
                sStrBuild.Append("<tr><td colspan=""5"">No Call History available</td></tr>")
                sStrBuild.Append(vbCrLf)
            Else
                Dim intLoopStart As Integer
                Dim intLoopEnd As Integer
                Dim intLoopStep As Integer

                If strOrderDir.Trim.ToLower = "d" Then
                    intLoopStart = cLog.CountMinusOne
                    intLoopEnd = 0
                    intLoopStep = -1
                Else
                    intLoopStart = 0
                    intLoopEnd = cLog.CountMinusOne
                    intLoopStep = 1
                End If

                ' Uses the same direction rule as the script array, so both layouts list entries
                ' in the same order.
                For intRow As Short = CShort(intLoopStart) To CShort(intLoopEnd) Step CShort(intLoopStep)

                    objCall = cLog.GetByIndex(intRow)

                    If objCall IsNot Nothing Then
                        trColor = GetSettingWithFile("", "PocketPC", "tablecell", "#ffffff", "hspi_touchpad.ini")
                        sStrBuild.Append("<tr valign=""top"" bgcolor=""" & trColor & """>")
                        ' Commas are removed from the "ddd, MMM d, yyyy" date. Date, time, full
                        ' name, type with number, and direction are stacked in a single cell
                        ' separated by line breaks.
                        sStrBuild.Append("<td>" & Replace(Format(objCall.CallDateTime, "ddd, MMM d, yyyy"), ",", "") & "<br>" & FormatDateTime(objCall.CallDateTime, DateFormat.LongTime) & "<br>" & CallerHtml(objCall.CallFromFull) & "<br>" & CallerHtml(objCall.NumType) & ": " & CallerHtml(objCall.CallNumber) & "<br>" & CallerHtml(objCall.CallDirection) & "</td>")
                        sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)
                        If objCall.Display <> "" Then


                            ' The setting text is used directly as the condition, so Visual
                            ' Basic's implicit string-to-Boolean conversion decides whether the
                            ' display image row is added.
                            If GetSettingWithFile("", "Settings", strUserName & "ppcshowanswer", "", PluginINI) Then
                                sStrBuild.Append("<tr bgcolor=""" & trColor & """>")
                                sStrBuild.Append("<td>")
                                sStrBuild.Append("<img src=""" & CallerHtml(objCall.Display) & """>")
                                sStrBuild.Append("</td>")
                                sStrBuild.Append("</tr>" & vbCrLf)
                            End If


                        End If
                    End If
                Next
            End If

            sStrBuild.Append("</table>")
        Else

            'fun telephone graphics

            sStrBuild.Append(vbCrLf)
            ' The script tag is registered on confPage even in list view, where scriptLines is
            ' empty.
            sStrBuild.Append("<script type=""text/javascript"">" & vbCrLf)
            sStrBuild.Append(scriptLines & vbCrLf)
            sStrBuild.Append(vbCrLf & "</script>" & vbCrLf)
            confPage.AddScript(sStrBuild.ToString)
            ' Resetting Length reuses the builder, so the markup returned below excludes the
            ' script text already handed to AddScript.
            sStrBuild.Length = 0

            If GetSettingWithFile("", "Settings", strUserName & "calleridview", "", PluginINI) = "2" Then
                sStrBuild.Append(HTML_StartTable())
                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td class=""tableheader"" colspan=""7"">Caller ID</td>")
                sStrBuild.Append("</tr>" & vbCrLf)
                sStrBuild.Append(vbCrLf)

                sStrBuild.Append("<tr class=""tablecolumn"">")
                sStrBuild.Append("<td colspan=""2"">Function</td>")
                sStrBuild.Append("<td>Direction</td>")
                ' Each header link toggles its column's direction: it requests "d" only when that
                ' column is the current sort and is ascending, and "a" otherwise. For example,
                ' with name ascending, Name links to "d" while Date links to "a". A headstyle of 1
                ' is carried into every link.
                sStrBuild.Append("<td><a href=""/hspw?page=callerid&calleridsort=date")
                If strOrderBy = "date" And strOrderDir = "a" Then sStrBuild.Append("&orderdir=d") Else sStrBuild.Append("&orderdir=a")
                If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                sStrBuild.Append(""">Date</a></td>")
                sStrBuild.Append("<td><a href=""/hspw?page=callerid&calleridsort=name")
                If strOrderBy = "name" And strOrderDir = "a" Then sStrBuild.Append("&orderdir=d") Else sStrBuild.Append("&orderdir=a")
                If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                sStrBuild.Append(""">Name</a></td>")
                sStrBuild.Append("<td><a href=""/hspw?page=callerid&calleridsort=number")
                If strOrderBy = "number" And strOrderDir = "a" Then sStrBuild.Append("&orderdir=d") Else sStrBuild.Append("&orderdir=a")
                If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                sStrBuild.Append(""">Number</a></td>")
                sStrBuild.Append("<td><a href=""/hspw?page=callerid&calleridsort=type")
                If strOrderBy = "type" And strOrderDir = "a" Then sStrBuild.Append("&orderdir=d") Else sStrBuild.Append("&orderdir=a")
                If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                sStrBuild.Append(""">Type</a></td>")
                sStrBuild.Append("</tr>" & vbCrLf)
                sStrBuild.Append(vbCrLf)

                If strTemp = 0 Then
                    sStrBuild.Append("<tr class=""tablerowodd"">")
                    sStrBuild.Append("<td colspan=""7"">No Call History available</td>")
                    sStrBuild.Append("</tr>" & vbCrLf)
                    sStrBuild.Append(vbCrLf)
                Else

                    Dim intLoopStart As Integer
                    Dim intLoopEnd As Integer
                    Dim intLoopStep As Integer

                    If strOrderDir.Trim.ToLower = "d" Then
                        intLoopStart = cLog.CountMinusOne
                        intLoopEnd = 0
                        intLoopStep = -1
                    Else
                        intLoopStart = 0
                        intLoopEnd = cLog.CountMinusOne
                        intLoopStep = 1
                    End If

                    For intRow As Short = CShort(intLoopStart) To CShort(intLoopEnd) Step CShort(intLoopStep)
                        objCall = cLog.GetByIndex(intRow)

                        If objCall IsNot Nothing Then
                            sStrBuild.Append("<tr class=""" & "tablecell" & """ valign=""top"">")
                            ' The dial form is emitted only for a non-blank number. It posts
                            ' doaction "dialnum" with the number as hidden fields.
                            If Trim(objCall.CallNumber) = "" Then
                                sStrBuild.Append("<td></td>")
                            Else
                                sStrBuild.Append("<form method=""post"" action=""/hspw?page=callerid")
                                If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                                sStrBuild.Append(""">")
                                sStrBuild.Append("<td height=""27px;"">")
                                If objCall.CallNumber <> "" Then sStrBuild.Append("<input type=""image"" name=""dialanumber"" src=""/images/HomeSeer/ui/ui/Phone/dial.gif"" border=""0"" alt=""Dial the currently selected number"">")
                                sStrBuild.Append("</td>")
                                sStrBuild.Append(Web_UI_Util.AddHidden("ref_page", "hspw"))
                                sStrBuild.Append(Web_UI_Util.AddHidden("doaction", "dialnum"))
                                sStrBuild.Append(Web_UI_Util.AddHidden("number", objCall.CallNumber))
                                sStrBuild.Append("</form>")
                            End If

                            ' The add form is left out when the caller is already in the phone
                            ' book or has no number. Otherwise it posts the full name and number
                            ' with doaction "addpb".
                            If objCall.InPBook = True Then
                                sStrBuild.Append("<td></td>")
                            Else
                                If Trim(objCall.CallNumber) = "" Then
                                    sStrBuild.Append("<td></td>")
                                Else
                                    sStrBuild.Append("<form method=""post"" action=""/hspw?page=callerid")
                                    If intHeadStyle = 1 Then sStrBuild.Append("&headstyle=1")
                                    sStrBuild.Append(""">")
                                    sStrBuild.Append("<td><input type=""image"" name=""calleridaddphonebook"" src=""/images/HomeSeer/ui/ui/Phone/add.gif"" border=""0"" alt=""Add this caller to the HomeSeer Phone Address Book"" name=""addpbook""></td>")
                                    sStrBuild.Append(Web_UI_Util.AddHidden("ref_page", "hspw"))
                                    sStrBuild.Append(Web_UI_Util.AddHidden("name", objCall.CallFromFull))
                                    sStrBuild.Append(Web_UI_Util.AddHidden("doaction", "addpb"))
                                    sStrBuild.Append(Web_UI_Util.AddHidden("number", objCall.CallNumber))
                                    ' When gPhoneEditAfterAdd is set, a hidden page field is added
                                    ' so the post also names the "editinphonebook" page.
                                    If gPhoneEditAfterAdd Then sStrBuild.Append(AddHidden("page", "editinphonebook"))
                                    sStrBuild.Append("</form>")
                                End If
                            End If

                            sStrBuild.Append("<td>")
                            ' Any direction other than exactly "Incoming" is shown as "Outgoing".
                            If objCall.CallDirection = "Incoming" Then
                                sStrBuild.Append("Incoming")
                            Else
                                sStrBuild.Append("Outgoing")
                            End If
                            sStrBuild.Append("</td>")
                            sStrBuild.Append("<td>")
                            sStrBuild.Append(FormatDateTime(objCall.CallDateTime, DateFormat.GeneralDate))
                            sStrBuild.Append("</td>")
                            sStrBuild.Append("<td>")
                            sStrBuild.Append(CallerHtml(objCall.CallFromFull))
                            sStrBuild.Append("</td>")
                            sStrBuild.Append("<td>")
                            sStrBuild.Append(CallerHtml(objCall.CallNumber))
                            sStrBuild.Append("</td>")
                            sStrBuild.Append("<td>")
                            ' The number type is shown only when there is a number.
                            If objCall.CallNumber <> "" Then sStrBuild.Append(CallerHtml(objCall.NumType))
                            sStrBuild.Append("</td>")

                            sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)
                        End If
                    Next
                End If

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td colspan=""6"" align=""right"">")
                sStrBuild.Append("<form method=""post"" action=""/hspw")
                If intHeadStyle = 1 Then sStrBuild.Append("?headstyle=1")
                sStrBuild.Append(""">")
                sStrBuild.Append(Web_UI_Util.AddHidden("ref_page", "hspw"))
                sStrBuild.Append("</form>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)


                sStrBuild.Append("</table>" & vbCrLf)
                sStrBuild.Append("<bgsound id=""playMessage""/>")
                sStrBuild.Append(vbCrLf)
            Else
                ' Graphic panel: a fixed-size table over a background image. Its spans carry the
                ' ids that showMe updates.
                sStrBuild.Append("<style>" & vbCrLf)
                sStrBuild.Append(".messagetext {font-size : 12pt; color: white; }")
                sStrBuild.Append(vbCrLf)
                sStrBuild.Append("td {padding-left : 3px; padding-right : 3px; font-family : Verdana, Arial, sans-serif; font-size : 8pt; }")
                sStrBuild.Append(vbCrLf)
                sStrBuild.Append("</style>" & vbCrLf)

                ' The first row of blank images fixes the seven column widths at 17, 40, 10, 125,
                ' 125, 40 and 20 pixels.
                sStrBuild.Append("<table border=""0"" cellspacing=""0"" cellpadding=""0"" style=""width: 410; height: 310; background-repeat : no-repeat; background-image: url(/images/HomeSeer/ui/ui/Phone/callerid.gif);"">")
                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td><img width=""17"" height=""49"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""40"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""10"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""125"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""125"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""40"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td><img width=""20"" height=""1"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append("<tr valign=""top"">")
                sStrBuild.Append("<td><img width=""1"" height=""105"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td align=""right""><input type=""image"" ")
                ' The navigation handlers are attached only when history exists, because
                ' aCallerArray is emitted only then.
                If strTemp > 0 Then sStrBuild.Append("onclick=""nextMessage()"" ")
                sStrBuild.Append("name=""playnext"" src=""/images/HomeSeer/ui/ui/Phone/next.gif""><br>")
                sStrBuild.Append("<input type=""image"" ")
                If strTemp > 0 Then sStrBuild.Append("onclick=""prevMessage()"" ")
                sStrBuild.Append("name=""playprev"" src=""/images/HomeSeer/ui/ui/Phone/prev.gif""></td>")
                sStrBuild.Append("<td></td>")
                sStrBuild.Append("<td colspan=""2"">")
                sStrBuild.Append("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                sStrBuild.Append("<tr valign=""top"">")
                sStrBuild.Append("<td width=""70px"" align=""right"" class=""messagetext"">Caller:</td>")
                sStrBuild.Append("<td nowrap class=""messagetext"">")
                sStrBuild.Append(" <span id=""callerinfo"">")
                ' The initial span contents come from objCall, which is either the first entry in
                ' array order or the no-history placeholder.
                sStrBuild.Append(CallerHtml(objCall.CallFrom))
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td align=""righnowrap t"" class=""messagetext"">")
                sStrBuild.Append("<span id=""callnumtype"">")
                ' Uses the same padding rule as the script array, so the first render and showMe
                ' display the type the same way.
                If Len(objCall.NumType) < 6 Then
                    If Len(objCall.NumType) = 3 Then
                        sStrBuild.Append("&nbsp;&nbsp;&nbsp;" & CallerHtml(objCall.NumType))
                    ElseIf Len(objCall.NumType) = 4 Then
                        Call sStrBuild.Append("&nbsp;&nbsp;" & CallerHtml(objCall.NumType))
                    ElseIf Len(objCall.NumType) = 5 Then
                        Call sStrBuild.Append("&nbsp;" & CallerHtml(objCall.NumType))
                    End If
                Else
                    Call sStrBuild.Append(CallerHtml(objCall.NumType))
                End If
                sStrBuild.Append("</span>:")
                sStrBuild.Append("</td>")
                sStrBuild.Append("<td nowrap class=""messagetext"">")
                sStrBuild.Append("<span id=""callernumber"">")
                sStrBuild.Append(CallerHtml(objCall.CallNumber))
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td align=""right"" class=""messagetext"">Called:</td>")
                sStrBuild.Append("<td nowrap class=""messagetext"">")
                sStrBuild.Append("<span id=""calldt"">")
                sStrBuild.Append(Format(objCall.CallDateTime, "ddd, MMM d, yyyy"))
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td align=""right"" class=""messagetext"">Time:</td>")
                sStrBuild.Append("<td nowrap class=""messagetext"">")
                sStrBuild.Append("<span id=""calltm"">")
                sStrBuild.Append(FormatDateTime(objCall.CallDateTime, DateFormat.LongTime))
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td align=""right"" class=""messagetext"">Dir:</td>")
                sStrBuild.Append("<td nowrap class=""messagetext"">")
                sStrBuild.Append("<span id=""calldir"">")
                sStrBuild.Append(CallerHtml(objCall.CallDirection))
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append("</table>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("<td colspan=""2""></td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append("<tr valign=""top"">")
                sStrBuild.Append("<td><img width=""1"" height=""140"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td colspan=""2""></td>")
                sStrBuild.Append("<td>")
                sStrBuild.Append("<span id=""currentCaller"" style=""color: Red;"">")
                ' Pads a single-digit counter with a leading zero, matching the two-digit form the
                ' navigation functions write. For example, 7 is shown as "07".
                If Len(CStr(intCaller)) = 1 Then sStrBuild.Append("0")
                sStrBuild.Append(intCaller)
                sStrBuild.Append("</span> Selected<br>")
                sStrBuild.Append("<span style=""color: Red;"">")
                ' The total gets the same zero padding.
                If Len(CStr(strTemp)) = 1 Then sStrBuild.Append("0")
                sStrBuild.Append(strTemp)
                sStrBuild.Append("</span> Total")
                sStrBuild.Append("<br><br>")
                sStrBuild.Append("<span id=""phoneBook"" style=""display='")
                ' The initial visibility of the add and dial buttons follows the same rules that
                ' showMe applies on navigation.
                If objCall.CallNumber = "" Or objCall.InPBook = True Then sStrBuild.Append("none")
                sStrBuild.Append("'"">")
                sStrBuild.Append("<input type=""image"" src=""/images/HomeSeer/ui/ui/Phone/add.gif"" border=""0"" onclick=""phonebookadd()"" alt=""Add this caller to the HomeSeer Phone Address Book"" name=""addpbook"">")
                sStrBuild.Append("</span>")
                sStrBuild.Append("<span id=""dialnumber"" style=""display='")
                If objCall.CallNumber = "" Then sStrBuild.Append("none")
                sStrBuild.Append("';"">")
                sStrBuild.Append("<input type=""image"" name=""dialanumber"" onclick=""dialthisnumber();return false;"" src=""/images/HomeSeer/ui/ui/Phone/dial.gif"" border=""0"" alt=""Dial the currently selected number"">")
                sStrBuild.Append("</span>")
                sStrBuild.Append("<br><br>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("<td colspan=""2"">")
                sStrBuild.Append("<span>")
                ' The image is hidden when Display is empty. showMe toggles the same element
                ' later.
                sStrBuild.Append("<img id=""displayImage"" src=""" & CallerHtml(objCall.Display) & """ style=""display='")
                If objCall.Display = "" Then sStrBuild.Append("none")
                sStrBuild.Append("';"" border=""0"">")
                sStrBuild.Append("</span>")
                sStrBuild.Append("</td>")
                sStrBuild.Append("<td></td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)

                sStrBuild.Append(HTML_StartRow)
                sStrBuild.Append("<td><img width=""1"" height=""25"" src=""/images/HomeSeer/ui/ui/Phone/blank.gif""></td>")
                sStrBuild.Append("<td colspan=""6""></td>")
                sStrBuild.Append("</tr>" & vbCrLf & vbNewLine)


                sStrBuild.Append("</table>" & vbCrLf)
                ' playMessage is the element whose src phonebookadd and dialthisnumber set in
                ' order to request actions.
                sStrBuild.Append("<bgsound id=""playMessage""/>")
                sStrBuild.Append(vbCrLf)


            End If

        End If

        ' The result is assigned before the error check, so whatever was built is returned even
        ' after an error.
        CallerIDBox = sStrBuild.ToString

        'Handle errors here
        If Err.Number <> 0 Then
            ' Only the error description is logged, with no record of which step failed.
            WriteMon("Error", "Building Caller ID table: " & Err.Description)
        End If

    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Any other value is passed to WebUtility.HtmlEncode so that
    ''' markup characters are shown as text.
    ''' </summary>
    Private Function CallerHtml(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Escapes text for use inside a single- or double-quoted JavaScript string literal. Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Function CallerJs(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' Sized to the input length as a starting capacity. Escapes only make the output longer.
        Dim sb As New Text.StringBuilder(value.Length)
        For Each ch As Char In value
            Dim code As Integer = AscW(ch)
            ' A backslash and both quote characters get a backslash prefix so they cannot end the
            ' literal.
            If ch = "\"c Then
                sb.Append("\\")
            ElseIf ch = """"c Then
                sb.Append("\""")
            ElseIf ch = "'"c Then
                sb.Append("\'")
            ElseIf code < 32 OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "&"c OrElse code = &H2028 OrElse code = &H2029 Then
                sb.Append("\u").Append(code.ToString("x4"))
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString
    End Function

End Module
#End If
