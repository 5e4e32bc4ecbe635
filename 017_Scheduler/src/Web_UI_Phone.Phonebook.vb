' Builds the HTML address book page for the web interface, filtering, copying and sorting the
' phone system's contacts for the current user. Phonebook reads that user's saved view, letter,
' category, search and sort settings from the plugin INI. It then walks every address book entry
' and passes each one to Phonebook_FilterInclude. Each entry that passes is copied into a new
' clsContact, masked for the guest user, and added to a sorted list; the distinct categories are
' collected as it goes. The list is then handed to the PPC, single-line or multi-column renderer,
' or the field-selection form is shown. The filter depends on the module fields hidePrivOOA and
' hideBlocked, which Phonebook sets before its loop.
Option Strict Off
Option Explicit On

Imports System.Text
Imports Scheduler.Classes


Partial Module Web_UI_Phone

#Region "Address Book Phone Book"

    ''' <summary>
    ''' Returns 1 to show a contact and 0 to hide it. The letter test runs first, then the search
    ''' test, which can replace its result, then the category and hide rules, which can only clear
    ''' it. strSearchValue and SF are ByRef, so the caller sees the last field value examined and
    ''' the last SSFields entry visited.
    ''' </summary>
    Private Function Phonebook_FilterInclude(ByRef objPhoneBook As clsContact, ByRef strSelLetter As String, ByRef strSearchFor As String, ByRef strSearchValue As String, ByRef SortColumn As String, ByRef selCatList As String, ByRef SF As clsSortFields) As Integer
        Dim blnIncludeinList As Integer = 0
        Dim strTempSearchValue As String = ""
        ' Null letter and search arguments become empty strings, so the comparisons below run
        ' without null checks; an empty search term skips the search block entirely.
        If strSelLetter Is Nothing Then strSelLetter = ""
        If strSearchFor Is Nothing Then strSearchFor = ""

        Try
            ' Nothing converts to 0 for this Integer result, so a missing contact is simply left
            ' out.
            If objPhoneBook Is Nothing Then Return Nothing

            ' Compares the first character of the last name, ignoring case. For example, Last
            ' "smith" with letter "S" gives "S" = "S", so the contact is included.
            If UCase(Left(objPhoneBook.Last, 1)) = UCase(strSelLetter) Then
                blnIncludeinList = 1
            End If

            ' Letter "1" is the bucket for everything that does not start with a-z. Last "3M"
            ' gives "3", InStr finds no "3" in the alphabet and returns 0, so the contact is
            ' included.
            If strSelLetter = "1" Then
                If InStr("abcdefghijklmnopqrstuvwxyz", LCase(Left(objPhoneBook.Last, 1))) = 0 Then
                    blnIncludeinList = 1
                End If
                ' An empty last name needs this separate test because InStr with an empty search
                ' string returns 1, not 0, so the check above would not catch it.
                If objPhoneBook.Last = "" Then
                    blnIncludeinList = 1
                End If
            End If
            ' "all" in any case includes every contact at this stage; the category and hide rules
            ' below can still remove it.
            If strSelLetter.ToLower = "all" Then
                blnIncludeinList = 1
            End If

            ' Once a search term is set, the letter result above no longer counts. Inclusion then
            ' depends only on whether the field chosen by the sort column contains the search
            ' text.
            If strSearchFor <> "" Then
                Dim c As Integer = SSFields.Count
                For i As Integer = 1 To c
                    SF = CType(SSFields.Item(i), clsSortFields)
                    ' The result is cleared on every pass, including passes for fields that are
                    ' not the sort column. A non-match therefore leaves the contact hidden,
                    ' whatever the letter test decided.
                    blnIncludeinList = 0
                    ' Only the SSFields entry whose FieldNumber equals the trimmed sort column is
                    ' searched. For example, with SortColumn " 2 ", the entry with FieldNumber 2
                    ' is used, and its FieldName picks the contact property below.
                    If SF.FieldNumber.ToString = SortColumn.Trim Then
                        Select Case SF.FieldName.ToLower
                            Case "first"
                                strSearchValue = objPhoneBook.First
                            Case "last"
                                strSearchValue = objPhoneBook.Last
                            Case "business_phone"
                                strSearchValue = objPhoneBook.business_phone
                            Case "business_phone_2"
                                strSearchValue = objPhoneBook.business_phone_2
                            Case "cell_phone"
                                strSearchValue = objPhoneBook.cell_phone
                            Case "cell_phone_2"
                                strSearchValue = objPhoneBook.cell_phone_2
                            Case "home_phone"
                                strSearchValue = objPhoneBook.home_phone
                            Case "home_phone_2"
                                strSearchValue = objPhoneBook.home_phone_2
                            Case "custom1"
                                strSearchValue = objPhoneBook.custom1
                            Case "custom2"
                                strSearchValue = objPhoneBook.custom2
                            Case "email_address"
                                strSearchValue = objPhoneBook.email_address
                            Case "email_address_2"
                                strSearchValue = objPhoneBook.email_address_2
                            Case "email_address_3"
                                strSearchValue = objPhoneBook.email_address_3
                            Case "company_name"
                                strSearchValue = objPhoneBook.company_name
                            Case "fax_home"
                                strSearchValue = objPhoneBook.fax_home
                            Case "fax_work"
                                strSearchValue = objPhoneBook.fax_work
                            Case "business_city"
                                strSearchValue = objPhoneBook.business_city
                            Case "home_city"
                                strSearchValue = objPhoneBook.home_city
                            Case "business_state_province"
                                strSearchValue = objPhoneBook.business_state_province
                            Case "home_state_province"
                                strSearchValue = objPhoneBook.home_state_province
                            Case "business_postal_code"
                                strSearchValue = objPhoneBook.business_postal_code
                            Case "home_postal_code"
                                strSearchValue = objPhoneBook.home_postal_code
                            Case "cid_name"
                                strSearchValue = objPhoneBook.cid_name
                            Case "lastcalled"
                                ' The last-called date is searched in its general date/time text
                                ' form, so the search text must match how that date is formatted.
                                strSearchValue = FormatDateTime(objPhoneBook.LastCalled, vbGeneralDate)
                            Case "cidflags1"
                                ' Flag columns are searched as display text rather than numbers:
                                ' cidflags bit &H1 gives "Yes", and a contact without the bit
                                ' gives "". Each case also stores the 0/1 result in the matching
                                ' Sort* property of the live contact.
                                objPhoneBook.SortCIDBlocked = IIf((objPhoneBook.cidflags And &H1) = &H1, 1, 0)
                                If objPhoneBook.SortCIDBlocked = 1 Then
                                    strSearchValue = "Yes"
                                Else
                                    strSearchValue = ""
                                End If
                            Case "cidflags2"
                                objPhoneBook.SortCIDAnnounce = IIf((objPhoneBook.cidflags And &H2) = &H2, 1, 0)
                                If objPhoneBook.SortCIDAnnounce = 1 Then
                                    strSearchValue = "Yes"
                                Else
                                    strSearchValue = ""
                                End If
                            Case "cidflags8"
                                ' The greeting bit &H8 reads "Custom" instead of "Yes", so
                                ' searching "cust" finds contacts with this bit set.
                                objPhoneBook.SortCIDGreeting = IIf((objPhoneBook.cidflags And &H8) = &H8, 1, 0)
                                If objPhoneBook.SortCIDGreeting = 1 Then
                                    strSearchValue = "Custom"
                                Else
                                    strSearchValue = ""
                                End If
                            Case "flags2"
                                ' These two cases test the separate flags field, bit &H2 for
                                ' SortHangup and bit &H1 for SortVoiceDial, not cidflags.
                                objPhoneBook.SortHangup = IIf((objPhoneBook.flags And &H2) = &H2, 1, 0)
                                If objPhoneBook.SortHangup = 1 Then
                                    strSearchValue = "Yes"
                                Else
                                    strSearchValue = ""
                                End If
                            Case "flags1"
                                objPhoneBook.SortVoiceDial = IIf((objPhoneBook.flags And &H1) = &H1, 1, 0)
                                If objPhoneBook.SortVoiceDial = 1 Then
                                    strSearchValue = "Yes"
                                Else
                                    strSearchValue = ""
                                End If
                            Case "cid_group_category"
                                strSearchValue = objPhoneBook.cid_group_category
                        End Select
                        ' Guests search the same placeholder text the page shows them in these fields.
                        If gCurrentUserObj.username = "guest" Then
                            Select Case SF.FieldName.ToLower
                                Case "home_phone"
                                    strSearchValue = "Phone numbers hidden"
                                Case "email_address"
                                    strSearchValue = "E-mail address hidden"
                                Case "business_phone", "business_phone_2", "cell_phone", "cell_phone_2", "home_phone_2", "email_address_2", "email_address_3", "fax_home", "fax_work"
                                    strSearchValue = ""
                            End Select
                        End If
                        ' Matching is a case-insensitive substring test. Searching "smi" in
                        ' "Smith" upper-cases both, InStr returns 1, and the loop stops at this
                        ' field. If no case matched the field name, strSearchValue keeps whatever
                        ' value it already held.
                        If InStr(UCase(strSearchValue), UCase(strSearchFor)) > 0 Then
                            blnIncludeinList = 1
                            Exit For
                        End If
                    End If
                Next
            End If

            ' An empty category or "all" in any case disables the category filter. Any other value
            ' must equal the contact's cid_group_category, ignoring case, or the contact is
            ' hidden.
            If selCatList <> "" Then
                If selCatList.Trim.ToLower <> "all" Then
                    If LCase(selCatList) <> LCase(objPhoneBook.cid_group_category) Then blnIncludeinList = 0
                End If
            End If
            ' Masking cidflags with &H20 gives 32 only when that bit is set, and &H40 gives 64.
            ' Comparing the string form of the masked value is therefore a bit test for each flag.
            If hidePrivOOA = 1 Then
                If Convert.ToString(objPhoneBook.cidflags And &H20) = "32" Then blnIncludeinList = 0 'O = Out Of Area
                If Convert.ToString(objPhoneBook.cidflags And &H40) = "64" Then blnIncludeinList = 0 'U = Private
            End If

            ' With hideBlocked on, any contact whose MiscNum1 has bit &H1 set is hidden, even if
            ' it matched the letter, search and category.
            If hideBlocked = 1 Then
                If Convert.ToString(objPhoneBook.MiscNum1 And &H1) = "1" Then blnIncludeinList = 0
            End If

            ' Only 0 or 1 is returned; the caller compares the result to 1.
            Return blnIncludeinList

        Catch ex As Exception
            ' A failure is logged through WriteMon and the contact is left out, so one bad record
            ' does not stop the page from being built.
            WriteMon("Error", "Exception filtering address book entries for display: " & ex.Message, "", 0, "", 0, True)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Returns the finished HTML for the phone book page. modifyfields is non-empty when the user
    ''' has just applied single-line field choices, and it forces the field-selection view. Every
    ''' display choice comes from per-user INI keys whose names are the user name followed by a
    ''' suffix.
    ''' </summary>
    Private Function Phonebook(ByRef modifyfields As String) As String 'creates the phone book page

        Dim stb As New StringBuilder
        Dim alSortedContacts As New MySortedContactsWDupes
        Dim intPageSec As Integer
        Dim selCategory As String
        Dim strSortColumn As String
        Dim strSortDirection As Short
        Dim strSelLetter As String
        Dim strSelView As String
        Dim strWorkLine As String
        Dim strSearchFor As String
        Dim str As String = ""
        Dim intNumEl, i, intNumCat, x, intNumCats, boolTempInclude As Integer
        Dim intFound As Integer
        Dim tmpLastRecord As clsContact = Nothing
        Dim CIDRec As clsContact = Nothing
        Dim intIncludeinList, intNumOfRings As Integer
        Dim SearchValue As String = ""
        Dim Loopctrl As Integer
        Dim strCatList As String = ""
        Dim SF As clsSortFields = Nothing
        Dim SingleDialCT As Short = 0
        Dim IsPPC As Integer = 0

        ' With Resume Next active, a failing statement is skipped and building continues, so a bad
        ' record or setting yields a partial page rather than an exception to the caller.
        On Error Resume Next

        strUserName = gCurrentUserObj.username

        Dim parms() As Object
        Dim boolguest As Integer '= 0 don't block private info, 1 = block private info

        ' A security level of 0 returns only the access-denied table; nothing is read from the
        ' address book.
        intPageSec = GetPageSecurity("page_phonebook")

        stb = New StringBuilder
        If intPageSec = 0 Then
            stb.Append(vbCrLf)
            stb.Append("<table>")
            stb.Append("<tr class=""tableheader"">")
            stb.Append("<td>Security Check</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)
            stb.Append("<tr class=""tablerowodd"">")
            stb.Append("<td>You (" & strUserName & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)
            stb.Append("</table>")
            stb.Append(vbCrLf)
            Phonebook = stb.ToString
            Exit Function
        End If


        ' The defaults come into play when the user has no saved values: sort column "2",
        ' ascending direction 1, letter "A", multi-column view "2" and no search term.
        selCategory = GetSettingWithFile("", "Settings", strUserName & "lastcategory", "", PluginINI)
        strSortColumn = GetSettingWithFile("", "Settings", strUserName & "Sortcolumn", "2", PluginINI)
        ' The stored "All" becomes an empty category, which the filter treats as no category
        ' restriction.
        If selCategory = "All" Then selCategory = "" 'if a category was selected remember it (so default picks it)
        strSortDirection = Val(Trim(GetSettingWithFile("", "Settings", strUserName & "SortDirection", "1", PluginINI))) 'default to text entries sorted ascending
        strSelLetter = GetSettingWithFile("", "Settings", strUserName & "lastletter", "A", PluginINI) 'start out showing entries starting with A
        strSelView = GetSettingWithFile("", "Settings", strUserName & "SelectView", "2", PluginINI)
        strSearchFor = GetSettingWithFile("", "Settings", strUserName & "SearchCriteria", "", PluginINI) 'search term, default to none
        ' The single-line view needs at least one field flagged "1" under that user's
        ' sf<FieldNumber> key. strWorkLine only records whether any are flagged, as a comma list
        ' such as "first,last".
        If strSelView = "1" Then
            'If the view is single line, use the fields they selected
            strWorkLine = ""
            Dim c As Integer = SSFields.Count
            For Loopctrl = 1 To c
                SF = CType(SSFields.Item(Loopctrl), clsSortFields)
                str = "sf" & SF.FieldNumber.ToString
                strCatList = GetSettingWithFile("", "Settings", strUserName & str, "0", PluginINI)
                If strCatList = "1" Then 'if this field is selected add it to the string
                    If Len(strWorkLine) Then
                        strWorkLine = strWorkLine & "," & SF.FieldName
                    Else
                        strWorkLine = strWorkLine & SF.FieldName
                    End If
                End If
            Next
            ' With no fields chosen, the view falls back to "0", which shows the field-selection
            ' form instead of an empty table.
            If strWorkLine = "" Then
                strSelView = "0"
            End If
        End If


        If modifyfields <> "" Then strSelView = "0" 'they clicked apply settings (selecting fields on single line view), redraw packe so columns change


        ' Guest status is fixed for the whole page; it decides below whether personal details are
        ' copied or replaced with placeholders.
        If strUserName = "guest" Then
            boolguest = 1
        Else
            boolguest = 0
        End If
        ReDim parms(0)
        ' Address book entries are read by index from 1 to ADRCount.
        intNumEl = gHSP.ADRCount()
        'sort is set up as follows.
        'there is an array of the categories
        'get the first person record who's category is not blank,
        'starting with the one that is the same as the stored setting for category and A (so it will list that category first)
        'loop through the categories, for each category run through the address book display all entries for that category (when A= was selected also) sorted on preference direction and column
        'next category get next category alphabetic, move through address book, displaying those in that category sorted
        'repeat until all categories are displayed and all address book entries are shown
        intNumCat = -1
        ' x counts entries in the stored category, and intFound becomes 1 once any entry passes
        ' the filter. Both go to the display routines.
        x = 0
        intFound = 0
        ' These module fields must be set before the loop, because Phonebook_FilterInclude reads
        ' them for every entry.
        hidePrivOOA = Convert.ToInt16(GetSettingWithFile("", "Settings", strUserName & "hidePrivOOA", "0", PluginINI)) 'HIDE PRIVATE OR OUT OF AREA CALLs IN INCOMING CALL LIST
        hideBlocked = Convert.ToInt16(GetSettingWithFile("", "Settings", strUserName & "hideblocked", "0", PluginINI))

        ' A single pass both filters entries and collects the category list, so categories of
        ' hidden entries still appear in parms.
        For i = 1 To intNumEl 'loop through all address book entries (filter, store the rightr ones, build the category list)
            CIDRec = gHSP.ADRGet(i)
            intIncludeinList = Phonebook_FilterInclude(CIDRec, strSelLetter, strSearchFor, SearchValue, strSortColumn, selCategory, SF)
            If intIncludeinList = 1 Then
                intNumOfRings = 0
                If CIDRec.answer_rings = True Then

                    intNumOfRings = CIDRec.answer_rings_count
                    If intNumOfRings = 0 Then
                        intNumOfRings = gPhoneApp.GetLineRef(1).gNumRings
                    End If
                Else
                    intNumOfRings = 0
                End If

                ' Each included entry is copied into a new clsContact, so the guest masking and
                ' Sort* values below change only the copy, not the live address book record.
                tmpLastRecord = New clsContact
                If CIDRec Is Nothing = False Then
                    tmpLastRecord.First = CIDRec.First
                    tmpLastRecord.Last = CIDRec.Last
                    tmpLastRecord.Ref = CIDRec.Ref
                Else
                    tmpLastRecord.Ref = gPhoneApp.gDataBases.GenContactRef()
                End If

                ' For guests, phones and e-mails become "Phone numbers hidden" or "E-mail address
                ' hidden" in the first field and blank elsewhere, and addresses become "Addresses
                ' hidden"; LastCalled is not copied. These placeholders match what the filter
                ' searches for guests.
                If boolguest = 0 Then
                    tmpLastRecord.home_phone = CIDRec.home_phone
                    tmpLastRecord.business_phone = CIDRec.business_phone
                    tmpLastRecord.cell_phone = CIDRec.cell_phone
                    tmpLastRecord.email_address = CIDRec.email_address
                    tmpLastRecord.business_phone_2 = CIDRec.business_phone_2
                    tmpLastRecord.cell_phone_2 = CIDRec.cell_phone_2
                    tmpLastRecord.email_address_2 = CIDRec.email_address_2
                    tmpLastRecord.email_address_3 = CIDRec.email_address_3
                    tmpLastRecord.home_phone_2 = CIDRec.home_phone_2
                    tmpLastRecord.fax_home = CIDRec.fax_home
                    tmpLastRecord.fax_work = CIDRec.fax_work
                    tmpLastRecord.pager_phone = CIDRec.pager_phone
                    tmpLastRecord.pager_pin = CIDRec.pager_pin

                    tmpLastRecord.home_address_1 = CIDRec.home_address_1
                    tmpLastRecord.home_address_2 = CIDRec.home_address_2
                    tmpLastRecord.home_address_3 = CIDRec.home_address_3
                    tmpLastRecord.business_address_1 = CIDRec.business_address_1
                    tmpLastRecord.business_address_2 = CIDRec.business_address_2
                    tmpLastRecord.business_address_3 = CIDRec.business_address_3

                    tmpLastRecord.LastCalled = CIDRec.LastCalled


                Else
                    tmpLastRecord.home_phone = "Phone numbers hidden"
                    tmpLastRecord.business_phone = ""
                    tmpLastRecord.cell_phone = ""
                    tmpLastRecord.email_address = "E-mail address hidden"
                    tmpLastRecord.business_phone_2 = ""
                    tmpLastRecord.cell_phone_2 = ""
                    tmpLastRecord.email_address_2 = ""
                    tmpLastRecord.email_address_3 = ""
                    tmpLastRecord.home_phone_2 = ""
                    tmpLastRecord.fax_home = ""
                    tmpLastRecord.fax_work = ""
                    tmpLastRecord.pager_phone = ""
                    tmpLastRecord.pager_pin = ""

                    tmpLastRecord.home_address_1 = "Addresses hidden"
                    tmpLastRecord.home_address_2 = ""
                    tmpLastRecord.home_address_3 = ""
                    tmpLastRecord.business_address_1 = ""
                    tmpLastRecord.business_address_2 = ""
                    tmpLastRecord.business_address_3 = ""

                End If

                ' These fields are copied for every user; only phones, e-mails, pager details,
                ' street addresses and LastCalled depend on guest status.
                tmpLastRecord.answer_rings_count = intNumOfRings
                tmpLastRecord.cidflags = CIDRec.cidflags
                tmpLastRecord.flags = CIDRec.flags
                tmpLastRecord.custom1 = CIDRec.custom1
                tmpLastRecord.custom2 = CIDRec.custom2
                tmpLastRecord.cid_name = CIDRec.cid_name
                tmpLastRecord.announce_local_wav = CIDRec.announce_local_wav
                tmpLastRecord.announcement = CIDRec.announcement

                tmpLastRecord.company_name = CIDRec.company_name
                tmpLastRecord.cid_group_category = CIDRec.cid_group_category

                tmpLastRecord.home_city = CIDRec.home_city
                tmpLastRecord.home_state_province = CIDRec.home_state_province
                tmpLastRecord.home_postal_code = CIDRec.home_postal_code
                tmpLastRecord.home_country = CIDRec.home_country
                tmpLastRecord.business_city = CIDRec.business_city
                tmpLastRecord.business_state_province = CIDRec.business_state_province
                tmpLastRecord.business_postal_code = CIDRec.business_postal_code
                tmpLastRecord.business_country = CIDRec.business_country

                tmpLastRecord.EnableRingPattern = CIDRec.EnableRingPattern
                tmpLastRecord.RingOn = CIDRec.RingOn
                tmpLastRecord.RingOff = CIDRec.RingOff
                tmpLastRecord.RingDelay = CIDRec.RingDelay

                tmpLastRecord.Misc1 = CIDRec.Misc1
                tmpLastRecord.Misc2 = CIDRec.Misc2
                tmpLastRecord.Misc3 = CIDRec.Misc3
                tmpLastRecord.Misc4 = CIDRec.Misc4
                tmpLastRecord.Misc5 = CIDRec.Misc5
                tmpLastRecord.Misc6 = CIDRec.Misc6
                tmpLastRecord.MiscNum1 = CIDRec.MiscNum1
                tmpLastRecord.MiscNum2 = CIDRec.MiscNum2
                tmpLastRecord.MiscNum3 = CIDRec.MiscNum3
                tmpLastRecord.MiscNum4 = CIDRec.MiscNum4

                intFound = 1
            End If
            boolTempInclude = 1
            ' Compares every entry's category to the stored one, ignoring case, whether or not the
            ' entry passed the filter.
            If LCase(CIDRec.cid_group_category) = LCase(selCategory) Then
                x = x + 1
            End If
            ' parms collects distinct, non-blank categories in first-seen order, ignoring case.
            ' For example, "Work", "work", "Family" and "" give {"Work", "Family"}. parms(0)
            ' starts empty and is overwritten by the first category, because intNumCat begins at
            ' -1.
            For intNumCats = 0 To UBound(parms)
                If LCase(parms(intNumCats)) = LCase(CIDRec.cid_group_category) Then
                    boolTempInclude = 0
                    Exit For
                End If
            Next
            ' Blank categories are never added to the list.
            If CIDRec.cid_group_category = "" Then
                boolTempInclude = 0
            End If

            If (boolTempInclude = 1) Then
                intNumCat = intNumCat + 1
                ReDim Preserve parms(intNumCat)
                parms(intNumCat) = CIDRec.cid_group_category
            End If
            ' The Sort* values are reset and then rebuilt from the same bits the filter tests, so
            ' the copy carries 0/1 values for the blocked, announce, greeting, voice dial and
            ' hang-up columns.
            tmpLastRecord.SortCIDAnnounce = 0
            tmpLastRecord.SortCIDBlocked = 0
            tmpLastRecord.SortCIDGreeting = 0
            tmpLastRecord.SortHangup = 0
            tmpLastRecord.SortVoiceDial = 0

            If (tmpLastRecord.cidflags And &H1) = &H1 Then tmpLastRecord.SortCIDBlocked = 1
            If (tmpLastRecord.cidflags And &H2) = &H2 Then tmpLastRecord.SortCIDAnnounce = 1
            If (tmpLastRecord.cidflags And &H8) = &H8 Then tmpLastRecord.SortCIDGreeting = 1
            If (tmpLastRecord.flags And &H1) = &H1 Then tmpLastRecord.SortVoiceDial = 1
            If (tmpLastRecord.flags And &H2) = &H2 Then tmpLastRecord.SortHangup = 1

            ' Only entries that passed the filter are added to the sorted list, together with the
            ' user's sort column.
            If intIncludeinList = 1 Then phonebook_AddUtil(alSortedContacts, tmpLastRecord, strSortColumn) 'add to sorted contacts list

        Next

        stb = New StringBuilder

        ' With intUsePPC set to 1, Phonebook_PPCOutput writes the whole body, and none of the
        ' table, form or view switch below is produced.
        If intUsePPC = 1 Then
            Phonebook_PPCOutput(stb, alSortedContacts, strSortDirection)
        Else

            ' Head style 1 leaves out the style sheets, and the form action below keeps
            ' headstyle=1 so that later posts render the same way.
            If intHeadStyle <> 1 Then
                stb.Append(AppendStyleSheets(gCurrentUserObj.username))
            End If

            stb.Append(vbCrLf)
            stb.Append("<table class=""phonebookcolor"">")
            stb.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None))
            stb.Append("<td class=""tableheader"" colspan=""2"">Address Book</td>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)
            stb.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None))
            stb.Append("<form method=""post"" action=""/hspw?page=phonebook")
            If intHeadStyle = 1 Then
                stb.Append("&headstyle=1")
            End If
            stb.Append(""">")

            stb.Append("<td colspan=""2"" align=""right"">")
            ' Changing the view list submits the form immediately. "1" is the single-line view and
            ' "2" the multi-column view; "0" has no option and is reached only through the
            ' fallbacks above.
            stb.Append("<select onchange=""submit()"" name=""SelectView"">")
            stb.Append("<option ")
            If strSelView = "1" Then
                stb.Append("selected ")
            End If
            stb.Append("value=""1"">View Single line</option>")

            stb.Append("<option ")
            If strSelView = "2" Then
                stb.Append("selected ")
            End If
            stb.Append("value=""2"">View Multi Column</option>")
            stb.Append("</select>")
            stb.Append("<input type=""submit"" value=""Address Book Options"" class=""formbutton"" name=""editoptions"">")
            stb.Append("</td>")
            stb.Append(AddHidden("ref_page", "hspw"))
            stb.Append("</form>")
            stb.Append("</tr>" & vbCrLf)
            stb.Append(vbCrLf)

            ' The view value picks the renderer. "1" gives the single-line display, "0" the
            ' field-selection form, and any other value, including the default "2", the
            ' multi-column display.
            If strSelView = "1" Then 'single line view
                Phonebook_SingleLineDisplay(stb, strSelLetter, intFound, SF, strSortColumn, parms, selCategory, alSortedContacts, strSortDirection)
            ElseIf strSelView = "0" Then  'define the single line view format...
                stb.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None))
                stb.Append("<td colspan=""2"">")
                stb.Append(SelectFields())
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
                stb.Append(vbCrLf)
            Else 'full display
                ' The full display also receives the guest flag, the x count and SingleDialCT by
                ' reference, and its result decides whether the dial iframe is added.
                Phonebook_FullDisplay(stb, strSelLetter, intFound, SF, strSortColumn, parms, selCategory, alSortedContacts, strSortDirection, boolguest, IsPPC, SingleDialCT, x)
            End If

            stb.Append("</table>")
            ' The hidden iframe named dialframe loads the simple page; it is added only when
            ' SingleDialCT comes back as 1.
            If SingleDialCT = 1 Then ' used If multiple clicks To phone numbers in phone book
                stb.Append("<iframe style=""display: none;"" height=""0"" width=""0"" src=""/hspw?page=simple"" name=""dialframe"" id=""dialframe""></iframe>")
            End If
        End If
        stb.Append(vbCrLf)
        Phonebook = stb.ToString


    End Function

#End Region


End Module
