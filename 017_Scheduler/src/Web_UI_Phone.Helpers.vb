' Builds the HTML pieces of the phone book web page and holds the phone helpers they share. The
' page pieces are the letter tab column, the options form, the sort and filter controls and the
' field picker. The helpers play unread voicemail, clean and format numbers, and find a caller in
' the address book. Most of the page builders first copy the current user's name into the shared
' strUserName field, then read per-user settings from PluginINI under keys made of that name plus
' a suffix. Every form posts back to /hspw?page=phonebook, adds &headstyle=1 when intHeadStyle is
' 1, and carries a hidden ref_page field.
Imports System.IO
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.Web_UI_Util
Imports System.Web
Imports System.Collections.Generic

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Builds a one-column table with one row per tab label, and each row is its own small form.
    ''' Clicking a tab image submits that row's form, which posts the label in the hidden lettertab
    ''' field. strSelLetter marks the current tab: it gets the fixed "over" image and a spacer cell
    ''' with no black background.
    ''' </summary>
    Public Function LetterColumn(ByRef strSelLetter As String) As String

        Dim strBar As String = ""
        Dim strOut As String = ""
        Dim temp As Integer
        Dim showTab As Short

        strOut = strOut & vbCrLf
        strOut = strOut & "<table border=""0"" cellpadding=""0"" cellspacing=""0"">"

        ' Split on single spaces, this gives 28 labels, "All" and "1" first and then A to Z. Each
        ' label is also part of its image file name, tab<label>.gif and tab<label>over.gif.
        strBar = "All 1 A B C D E F G H I J K L M N O P Q R S T U V W X Y Z"

        Dim letters() As String		'Array of letters to display at top
        letters = Split(strBar, " ")

        strUserName = gCurrentUserObj.username
        ' Val of a blank or missing setting is 0, so tabs are filtered through LetterInclude only
        ' when the user's showletters value is exactly 1; any other value shows all 28 tabs.
        intShowLetters = Val(Trim(GetSettingWithFile("", "Settings", strUserName & "showletters", "", PluginINI)))

        For temp = 0 To UBound(letters)

            If intShowLetters = 1 Then
                showTab = LetterInclude(letters(temp))
            Else
                showTab = 1
            End If

            If showTab = 1 Then
                strOut = strOut & HTML_StartRow("", "", Nothing, "", Nothing)

                strOut = strOut & "<form method=""post"" action=""/hspw?page=phonebook"
                If intHeadStyle = 1 Then strOut = strOut & "&headstyle=1"
                strOut = strOut & """>"


                strOut = strOut & "<td style="" border-collapse : collapse; padding: 0.0in;"">"
                strOut = strOut & "<input alt=""" & letters(temp) & """ type=""image"" "
                ' The selected tab shows the highlighted image fixed. The other tabs get
                ' onmouseover/onmouseout handlers that swap between the two images.
                If strSelLetter = letters(temp) Then
                    strOut = strOut & "src=""/images/HomeSeer/ui/ui/Phone/tab" & letters(temp) & "over.gif"" "
                Else
                    strOut = strOut & "onmouseover=""this.src='/images/HomeSeer/ui/ui/Phone/tab" & letters(temp) & "over.gif';"" "
                    strOut = strOut & "onmouseout=""this.src='/images/HomeSeer/ui/ui/Phone/tab" & letters(temp) & ".gif';"" "
                    strOut = strOut & "src=""/images/HomeSeer/ui/ui/Phone/tab" & letters(temp) & ".gif"" "
                End If
                strOut = strOut & "name=""letterimage"">"
                strOut = strOut & "</td>"

                If strSelLetter = letters(temp) Then
                    strOut = strOut & "<td style="" width: 0.01 in; padding: 0.0in;""></td>"
                Else
                    strOut = strOut & "<td style=""background-color: #000000; width: 0.01 in; padding: 0.0in;""></td>"
                End If


                strOut = strOut & AddHidden("ref_page", "hspw")
                strOut = strOut & AddHidden("lettertab", letters(temp))

                strOut = strOut & "</form>"

                strOut = strOut & "</tr>" & vbCrLf

                strOut = strOut & vbCrLf
            End If
        Next

        strOut = strOut & "</table>"
        strOut = strOut & vbCrLf

        LetterColumn = strOut

    End Function

    ''' <summary>
    ''' Builds the options form with four settings: entries per row in column view, and three Yes/No
    ''' choices. Its Save and Cancel buttons post saveoptions or canceloptions.
    ''' </summary>
    Private Function phonebookoptions() As String

        Dim strout As String = ""
        Dim strTRclass As String = ""

        ' The row class is flipped before every data row, so starting from "tableroweven" makes
        ' the first data row "tablerowodd", and the rows then alternate.
        strTRclass = "tableroweven"

        strUserName = gCurrentUserObj.username

        strout = strout & vbCrLf
        strout = strout & "<form method=""post"" action=""/hspw?page=phonebook"
        If intHeadStyle = 1 Then strout = strout & "&headstyle=1"
        strout = strout & """>"
        strout = strout & vbCrLf
        strout = strout & HTML_StartTable(0, 0, 100, "", "full_width_table", Nothing, -1, -1)

        strout = strout & HTML_StartRow("", "", Nothing, "", Nothing)
        strout = strout & "<td colspan=""2"" class=""tableheader"">Options</td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf

        If strTRclass = "tablerowodd" Then
            strTRclass = "tableroweven"
        Else
            strTRclass = "tablerowodd"
        End If
        strout = strout & "<tr class=""" & strTRclass & """>"
        strout = strout & "<td>Column View - Entries Per Row</td>"
        strout = strout & "<td><input type=""text"" class=""formtext"" size=""2"" name=""colWide"" value="""
        ' The stored colWide value defaults to 3 when the user has none, and it is HTML-encoded
        ' because it is written straight into the value attribute.
        strout = strout & HttpUtility.HtmlEncode(GetSettingWithFile("", "Settings", strUserName & "colWide", 3, PluginINI))
        strout = strout & """></td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf

        If strTRclass = "tablerowodd" Then
            strTRclass = "tableroweven"
        Else
            strTRclass = "tablerowodd"
        End If
        strout = strout & "<tr class=""" & strTRclass & """>"
        strout = strout & "<td>Hide Private & Out of Area Record</td>"
        strout = strout & "<td><input type=""radio"" class=""formradio"" name=""hidePrivOOA"" value=""1"""
        ' hidePrivOOA and hideBlocked are module fields, not read from the INI here, so the radio
        ' buttons show whatever values those fields hold when the page is built.
        If hidePrivOOA = 1 Then
            strout = strout & "checked "
        End If
        strout = strout & ">Yes <input type=""radio"" class=""formradio"" name=""hidePrivOOA"" value=""0"""
        If hidePrivOOA = 0 Then
            strout = strout & "checked "
        End If
        strout = strout & ">No</td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf

        If strTRclass = "tablerowodd" Then
            strTRclass = "tableroweven"
        Else
            strTRclass = "tablerowodd"
        End If
        strout = strout & "<tr class=""" & strTRclass & """>"
        strout = strout & "<td>Hide Unused Letter Tabs</td>"
        strout = strout & "<td><input type=""radio"" class=""formradio"" name=""showletters"" value=""1"""
        ' showletters is compared as the strings "1" and "0", with a default of 0. A stored value
        ' other than those two leaves both radio buttons unchecked.
        If GetSettingWithFile("", "Settings", strUserName & "showletters", 0, PluginINI) = "1" Then
            strout = strout & "checked "
        End If
        strout = strout & ">Yes <input type=""radio"" class=""formradio"" name=""showletters"" value=""0"""
        If GetSettingWithFile("", "Settings", strUserName & "showletters", 0, PluginINI) = "0" Then
            strout = strout & "checked "
        End If
        strout = strout & ">No</td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf

        If strTRclass = "tablerowodd" Then
            strTRclass = "tableroweven"
        Else
            strTRclass = "tablerowodd"
        End If
        strout = strout & "<tr class=""" & strTRclass & """>"
        strout = strout & "<td>Hide Blocked Callers</td>"
        strout = strout & "<td><input type=""radio"" class=""formradio"" name=""hideblocked"" value=""1"""
        If hideBlocked = 1 Then
            strout = strout & "checked "
        End If
        strout = strout & ">Yes <input type=""radio"" class=""formradio"" name=""hideblocked"" value=""0"""
        If hideBlocked = 0 Then
            strout = strout & "checked "
        End If
        strout = strout & ">No</td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf

        strout = strout & HTML_StartRow("", "", Nothing, "", Nothing)
        strout = strout & "<td colspan=""2"" align=""center""><input type=""submit"" name=""saveoptions"" class=""formbutton"" value=""Save""><input type=""submit"" name=""canceloptions"" class=""formbutton"" value=""Cancel""></td>"
        strout = strout & "</tr>" & vbCrLf
        strout = strout & vbCrLf
        strout = strout & "</table>"
        strout = strout & AddHidden("ref_page", "hspw")
        strout = strout & "</form>"
        strout = strout & vbCrLf

        phonebookoptions = strout


    End Function

    ''' <summary>
    ''' Plays every unread message in the user's chosen mailbox, newest first, on the playback host.
    ''' It waits for each message to finish, marks it read, and then runs the configured follow-up
    ''' event or script.
    ''' </summary>
    Private Sub PlayAllNewMessages()
        Dim mbox As clsMailbox, mFile As clsMessageFile, thisMBoxName As String
        Dim ikey As Short, counter As Short, mcount As Short

        Dim MSort As New SortedList
        Dim Skipper As DateTime
        Dim tempstring As String = ""

        ' The mailboxes are sorted before one is looked up by name or as the default.
        ghsp.MBSort()
        strUserName = gCurrentUserObj.username

        ' An empty selectmbox setting for this user falls back to the default mailbox.
        thisMBoxName = GetSettingWithFile("", "Settings", strUserName & "selectmbox", "", PluginINI)

        If thisMBoxName = "" Then
            mbox = ghsp.MBGetDefault
        Else
            mbox = ghsp.MBGetByName(thisMBoxName)
        End If

        mcount = mbox.total_messages
        counter = mbox.unread_messages

        If counter > 0 Then
            For Each mFile In mbox.messages
                If Not mFile.HasBeenRead Then
                    Skipper = mFile.mdate
                    ' The key starts with the message time as fixed-width digits, so ordinal
                    ' string order matches time order; for example 2:05:09.50 PM gives "...140509"
                    ' then "50". The file name is appended so that two messages with the same
                    ' timestamp still get different keys, because SortedList.Add throws on a
                    ' duplicate key.
                    tempstring = Format(Skipper, "yyyyMMddHHmmssff") & mFile.FileName
                    MSort.Add(tempstring, mFile)
                End If
            Next
            ' Walking the sorted keys from the highest index down plays the latest message first.
            For ikey = (MSort.Count - 1) To 0 Step -1
                mFile = MSort.GetByIndex(CInt(ikey))

                Dim sFilePath As String = gPhoneApp.gMessagesPath & mFile.FileName
                ' The path is lowercased before the existence check. If no .wav file is found
                ' there, the .mp3 name with the same base is played instead.
                sFilePath = sFilePath.ToLower
                If Not File.Exists(sFilePath) Then
                    sFilePath = Replace(sFilePath, ".wav", ".mp3")
                End If

                gSpeech.REMSpeech.MEDIAPlay(sFilePath, gPhoneApp.gMessagePlaybackHost)

                Dim count = 0
                ' The player is polled every 500 ms while it reports "true". count reaches 120000
                ' after 240 polls, so the wait for one message is capped at about two minutes
                ' before moving on.
                While (gSpeech.REMSpeech.MEDIAFunction(media_operation_values.media_isplaying, "", gPhoneApp.gMessagePlaybackHost) = "true")
                    System.Threading.Thread.Sleep(500)
                    count = count + 500		' In case there's ever a voicemail greeting that's 2 minutes long (yikes)
                    If count = 120000 Then
                        Exit While
                    End If
                End While

                ' A message is marked read only after its playback wait ends, including when that
                ' wait ended on the two-minute cap.
                ghsp.MBMarkRead(mFile.FileName)
            Next
        End If

        If GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI) <> "" Then
            'For backwards compatibility:
            '   if runplaymsgtype is missing, treat the "runplaymsg" value as an event number
            If GetSettingWithFile("", "Settings", "runplaymsgtype", "0", PluginINI) = "0" Then
                Trigger.TriggerEvent_local(CInt(GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI)), "", 0, "", False)
            Else
                tempstring = GetSettingWithFile("", "Settings", "runplaymsg", "", PluginINI)
                ' The script path is run only when it contains something other than spaces.
                If Len(Trim(tempstring)) > 0 Then Trigger.TriggerRunScript(tempstring, True, 1, "", True, "", "", -1, "", Nothing, 0, True)
            End If
        End If

    End Sub
	
    ''' <summary>
    ''' Builds a form fragment with no form element of its own. It holds a sort direction list, a
    ''' Sort button, a category list of "All" plus each entry of arrList, a search text box and a
    ''' Filter button.
    ''' </summary>
    Private Function SearchCriteria(ByRef arrList() As Object, ByRef selList As String) As String

        Dim X As Short
        ' With On Error Resume Next, a statement that fails is skipped and building continues, so
        ' a bad category entry can leave a partial option tag rather than stop the whole fragment.
        On Error Resume Next

        Dim strout As New clsString

        strUserName = gCurrentUserObj.username

        ' Sort direction 1 means Ascending and 2 means Descending; a missing setting defaults to
        ' 1. Any other number leaves neither option marked selected.
        Dim strSortDirection As Short = Val(Trim(GetSettingWithFile("", "Settings", strUserName & "SortDirection", "1", PluginINI)))

        strout.Add(vbCrLf)
        strout.Add("<select class=""formdropdown"" name=""SortDirection"">")
        strout.Add("<option ")
        If strSortDirection = 1 Then
            strout.Add("selected ")
        End If
        strout.Add("value=""1"">Ascending</option>")
        strout.Add("<option ")
        If strSortDirection = 2 Then
            strout.Add("selected ")
        End If
        strout.Add("value=""2"">Descending</option>")
        strout.Add("</select>" & vbCrLf)
        ' The Sort and Filter buttons share the name "sortby", so the posted value, "Sort" or
        ' "Filter", is the only thing that tells the two apart.
        strout.Add("<input type=""submit"" class=""formbutton"" name=""sortby"" value=""Sort"">")
        strout.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & vbCrLf)
        strout.Add("<select class=""formdropdown"" name=""categoryList"">")
        strout.Add("<option value=""All"">All</option>")
        For X = 0 To UBound(arrList)
            strout.Add("<option ")
            ' selList is compared with the raw category value, before HTML encoding, so the
            ' selection matches on the stored text.
            If selList = arrList(X) Then
                strout.Add("selected ")
            End If
            strout.Add("value=""" & HttpUtility.HtmlEncode(CStr(arrList(X))) & """>" & HttpUtility.HtmlEncode(CStr(arrList(X))) & "</option>")
        Next
        strout.Add("</select>" & vbCrLf)
        strout.Add("<input size=""10"" type=""text"" class=""formtext"" name=""searchfor"" value=""" & HttpUtility.HtmlEncode(GetSettingWithFile("", "Settings", strUserName & "SearchCriteria", "", PluginINI)) & """><input type=""submit"" class=""formbutton"" name=""sortby"" value=""Filter"">")
        strout.Add("&nbsp;(Uses Sort Field Selected)")

        strout.Add(vbCrLf)
        SearchCriteria = strout.value

    End Function

    ''' <summary>
    ''' Builds a form with one checkbox per entry in SSFields, checked when the user's stored value
    ''' for that field is 1. Saving posts saveshowfields. This method does not set strUserName
    ''' itself, so its per-user keys use whatever user name an earlier call left in that field.
    ''' </summary>
    Private Function SelectFields() As String
        Dim strTRclass As String = ""
        Dim strFieldNumber As String = ""
        Dim strout As New clsString, counter As Short, fieldVal As Short
        Dim SF As clsSortFields

        strout.Add(vbCrLf)
        strout.Add("<form method=""post"" action=""/hspw?page=phonebook")
        If intHeadStyle = 1 Then strout.Add("&headstyle=1")
        strout.Add(""">")

        strout.Add("<table>")
        strout.Add(HTML_StartRow("", "", Nothing, "", Nothing))
        strout.Add("<td colspan=""2"" class=""tablecolumn"">Please select the fields to display from the list below.</td>")
        strout.Add("</tr>" & vbCrLf)
        strout.Add(vbCrLf)

        strTRclass = "tableroweven"
        ' SSFields is read from index 1 through Count.
        For counter = 1 To SSFields.Count
            SF = CType(SSFields(counter), clsSortFields)
            ' Each checkbox is named "sf" plus the field number, which is also the INI key suffix,
            ' so a posted name can be saved straight back under the same key. Unchecked boxes are
            ' not posted by the browser at all.
            strFieldNumber = "sf" & SF.FieldNumber.ToString
            fieldVal = Val(GetSettingWithFile("", "Settings", strUserName & strFieldNumber, 0, PluginINI))
            If strTRclass = "tablerowodd" Then
                strTRclass = "tableroweven"
            Else
                strTRclass = "tablerowodd"
            End If
            strout.Add("<tr class=""" & strTRclass & """>")
            strout.Add("<td width=""1%;"">")
            strout.Add("<input type=""Checkbox"" ")
            If fieldVal = 1 Then
                strout.Add("checked ")
            End If
            strout.Add("name=""" & strFieldNumber & """ value=""1"">")
            strout.Add("</td><td>" & SF.FieldLabel & "</td>")
            strout.Add("</tr>" & vbCrLf)
            strout.Add(vbCrLf)
        Next
        strout.Add(HTML_StartRow("", "", Nothing, "", Nothing))
        strout.Add("<td colspan=""2"" align=""center"">")
        strout.Add("<input type=""Submit"" name=""saveshowfields"" value=""Save Changes"" class=""formbutton"">")
        strout.Add("</td>")
        strout.Add("</tr>" & vbCrLf)
        strout.Add(vbCrLf)
        strout.Add("</table>")

        strout.Add(AddHidden("ref_page", "hspw"))
        strout.Add("</form>")

        strout.Add(vbCrLf)
        SelectFields = strout.value
    End Function

    ''' <summary>
    ''' Always returns an empty string and never reads text.
    ''' </summary>
    Private Function BuildHeaders(ByRef text As String) As String

        Dim strout As New StringBuilder
        Dim items As String()

        BuildHeaders = ""

    End Function

    ''' <summary>
    ''' Estimates a message's length in seconds from the size of a WAV file. It returns 0 when the
    ''' file can't be read, is shorter than 35 bytes, or has a byte-34 value other than 8 or 16.
    ''' </summary>
    Private Function GetMessageLen(ByRef fname As String) As Short

        Dim fileData As Byte()
        Dim thisSampleRate As Integer

        ' A missing file leaves this one-byte array in place, which then fails the 35-byte check
        ' below and returns 0.
        ReDim fileData(0)

        If File.Exists(fname) Then

            Try
                fileData = File.ReadAllBytes(fname)
            Catch ex As Exception
                Return 0
            End Try

        End If

        ' The value held here is the file's byte count, and the whole file size is what gets
        ' divided.
        thisSampleRate = fileData.Length

        If thisSampleRate < 35 Then Return 0

        ' Byte 34 is where a standard WAV header keeps bits per sample. With 8, an 80000-byte file
        ' gives 80000 / 8000 = 10; with 16, a 160000-byte file gives 160000 / 16000 = 10. The
        ' Double result is rounded when it is stored in the Short return value.
        If fileData(34) = 8 Then					'8 bit
            GetMessageLen = thisSampleRate / 8000
        ElseIf fileData(34) = 16 Then			'16 bit
            GetMessageLen = thisSampleRate / 16000
        End If

    End Function

    ''' <summary>
    ''' Strips formatting from a phone number. For example, "(555) 123-4567" becomes "5551234567".
    ''' Unless illegal_chars_only is True, the listed prefixes that end in a comma are removed
    ''' first. Empty input, or an exception, gives an empty string.
    ''' </summary>
    Private Function CleanNumber(ByRef strNumber As String, Optional illegal_chars_only As Boolean = False) As String
        Dim myNumber As String = ""
        If strNumber = "" Then
            CleanNumber = ""
            Exit Function
        End If

        Try

            myNumber = Replace(strNumber, "-", "")
            If Not illegal_chars_only Then
                ' The comma-terminated prefixes are removed wherever they appear in the string,
                ' not only at the start.
                myNumber = Replace(myNumber, "9,", "")
                myNumber = Replace(myNumber, "*80,", "")
                myNumber = Replace(myNumber, "*81,", "")
                myNumber = Replace(myNumber, "*82,", "")
                myNumber = Replace(myNumber, "*83,", "")
                myNumber = Replace(myNumber, "*84,", "")
                myNumber = Replace(myNumber, "*85,", "")
                myNumber = Replace(myNumber, "*86,", "")
            End If
            myNumber = Replace(myNumber, " ", "")
            myNumber = Replace(myNumber, "(", "")
            myNumber = Replace(myNumber, ")", "")
            myNumber = Replace(myNumber, ".", "")

            CleanNumber = myNumber.Trim()

        Catch ex As Exception

            CleanNumber = ""

        End Try

    End Function

    ''' <summary>
    ''' Looks for strNumber in the address book and returns "first|last|label|number as
    ''' stored|Misc6|announce wav" for the first match, or an empty string when nothing matches or
    ''' the input is blank.
    ''' </summary>
    Private Function CheckAddressBook(ByRef strNumber As String) As String
        Dim SB As New StringBuilder()
        Dim found_record As Short
        Dim counter As Short
        Dim strCallerName As String = ""
        Dim strPhoneNumberHit As String = ""
        Dim strPhoneNumberText As String = ""
        Dim strLastName As String = ""
        Dim strCompany As String = ""
        Dim strNewWav As String = ""
        Dim cur_contact As clsContact = Nothing

        found_record = 0
        ' For each contact, nine number fields are tried in a fixed order: home, home 2, work,
        ' work 2, cell, cell 2, work fax, home fax, pager. The first one whose cleaned last seven
        ' characters equal the last seven of strNumber wins, and that field decides the label.
        ' Only the contact's numbers are cleaned, so strNumber must already be digits for the
        ' comparison to work.
        If strNumber.Trim.Length > 0 Then
            For counter = 1 To PhoneApp.AddressBook.Count
                cur_contact = CType(PhoneApp.AddressBook(counter), clsContact)

                If Right(CleanNumber(cur_contact.home_phone), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Home"
                    strPhoneNumberHit = cur_contact.home_phone
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.home_phone_2), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Home"
                    strPhoneNumberHit = cur_contact.home_phone_2
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.business_phone), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Work"
                    strPhoneNumberHit = cur_contact.business_phone
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.business_phone_2), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Work"
                    strPhoneNumberHit = cur_contact.business_phone_2
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.cell_phone), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Cell"
                    strPhoneNumberHit = cur_contact.cell_phone
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.cell_phone_2), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Cell"
                    strPhoneNumberHit = cur_contact.cell_phone_2
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.fax_work), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Work fax"
                    strPhoneNumberHit = cur_contact.fax_work
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.fax_home), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Home fax"
                    strPhoneNumberHit = cur_contact.fax_home
                    Exit For
                End If
                If Right(CleanNumber(cur_contact.pager_phone), 7) = Right(strNumber, 7) Then
                    found_record = counter
                    strPhoneNumberText = "Pager"
                    strPhoneNumberHit = cur_contact.pager_phone
                    Exit For
                End If
            Next
        Else
            found_record = 0
            strPhoneNumberText = ""
            strPhoneNumberHit = ""
        End If

        If found_record > 0 Then
            ' A contact with blank first and last names is reported by company name in the first
            ' slot, with an empty last-name slot.
            If (cur_contact.First.Trim = "") And (cur_contact.Last.Trim = "") Then
                strCallerName = cur_contact.company_name
                strLastName = ""
            Else
                ' We now have name, see if we also have a category in Misc6 predefined
                strCallerName = cur_contact.First
                strLastName = cur_contact.Last
            End If
            strCompany = cur_contact.Misc6
            strNewWav = cur_contact.announce_local_wav
        End If

        ' found_record holds the 1-based index of the matching contact, so 0 can only mean no
        ' match.
        If found_record = 0 Then
            CheckAddressBook = ""
        Else
            SB.Append(strCallerName)
            SB.Append("|")
            SB.Append(strLastName)
            SB.Append("|")
            SB.Append(strPhoneNumberText)
            SB.Append("|")
            SB.Append(strPhoneNumberHit)
            SB.Append("|")
            SB.Append(strCompany)
            SB.Append("|")
            SB.Append(strNewWav)
            CheckAddressBook = SB.ToString()
        End If

    End Function

    Public Function setLastCaller(Optional ByVal LineNo As Short = 1) As String

        Dim tempString As String = ""
        Dim temp_number As String = ""
        Dim strTemp As String = ""
        Dim foo As String = ""
        Dim tempString2 As New clsString

        temp_number = ghsp.CIDNumber(LineNo)
        tempString = ghsp.CIDName(LineNo)
        SaveSettingWithFile("LastCaller", "CIDName", tempString, PluginINI)
        SaveSettingWithFile("LastCaller", "CIDNumber", CleanNumber(temp_number), PluginINI)
        SaveSettingWithFile("LastCaller", "CallTime", Now(), PluginINI)

        setLastCaller = foo

    End Function

    ''' <summary>
    ''' Adds dashes to a plain digit string by length only: 7 digits give "555-1234", 10 give
    ''' "555-123-4567", and 11 give "1-555-123-4567". Any other length returns an empty string, so
    ''' callers should pass CleanNumber output rather than formatted text.
    ''' </summary>
    Private Function formatPhone(ByRef strNumber As String) As String

        Dim NumLen As Short
        Dim foo As Short = 0
        Dim strout As New clsString

        NumLen = Len(strNumber)
        Select Case NumLen

            Case 7
                strout.Add(Left(strNumber, 3))
                strout.Add("-")
                strout.Add(Right(strNumber, 4))

            Case 10
                strout.Add(Left(strNumber, 3))
                strout.Add("-")
                strout.Add(Mid(strNumber, 4, 3))
                strout.Add("-")
                strout.Add(Right(strNumber, 4))

            Case 11
                strout.Add(Left(strNumber, 1))
                strout.Add("-")
                strout.Add(Mid(strNumber, 2, 3))
                strout.Add("-")
                strout.Add(Mid(strNumber, 5, 3))
                strout.Add("-")
                strout.Add(Right(strNumber, 4))

        End Select

        Return strout.value

    End Function


End Module
