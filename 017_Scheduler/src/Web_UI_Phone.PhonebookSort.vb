' Builds an address-book listing for a pocket or touchscreen display. phonebook_AddUtil is called
' once per contact: it turns a sort-column number into a contact field through the SSFields list,
' then adds the contact to a MySortedContactsWDupes collection, keyed by that field's text.
' Phonebook_PPCOutput then reads that collection by index, forward or backward depending on the
' requested direction. It appends HTML for each contact's non-empty fields to the caller's
' StringBuilder. Both routines rely on module-level state such as intUsePPC, SSFields, gPhoneApp
' and PluginINI, and on settings read through GetSettingWithFile.
Imports System.Net
Imports System.Text
Imports Scheduler.Classes
Imports Scheduler.Global_Utils

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Adds one contact to SortCol under a key taken from the field chosen by SortColumn. All three
    ''' parameters are ByRef, so the caller sees any new collection, any rewritten SortColumn, and
    ''' any null fields on pb that were replaced with "".
    ''' </summary>
    Private Sub phonebook_AddUtil(ByRef SortCol As MySortedContactsWDupes, ByRef pb As clsContact, ByRef SortColumn As String)

        ' Because SortCol is ByRef, the first call can pass Nothing and receive the newly created
        ' collection back.
        If SortCol Is Nothing Then
            SortCol = New MySortedContactsWDupes
        End If
        ' A null contact adds nothing, but the collection has already been created above, so the
        ' caller still gets a usable empty SortCol.
        If pb Is Nothing Then Exit Sub
        If SortColumn Is Nothing Then SortColumn = ""
        Dim SortName As String = ""
        Dim i As Integer, fld As clsSortFields = Nothing
        ' When intUsePPC is 1 the column is forced to "0", and the caller's variable changes too.
        ' If no SSFields entry has FieldNumber 0, the lookup finds nothing and the default
        ' Last,First key below is used.
        If intUsePPC = 1 Then
            'if the PPC is on a Philips, only use the first sort field
            SortColumn = "0"
        End If
        SortName = ""
        ' SSFields is read from Item(1) through Item(Count). The match compares the trimmed column
        ' text with the field number as a string, so " 3 " matches FieldNumber 3 but "03" does
        ' not. The first match ends the loop.
        For i = 1 To SSFields.Count()
            fld = SSFields.Item(i)
            If SortColumn.Trim() = fld.FieldNumber.ToString() Then
                SortName = fld.FieldName
                ' Only a field whose lowercased name contains "flags" goes through this remapping.
                ' Names outside the five listed cases keep their original FieldName.
                If InStr(fld.FieldName.ToLower(), "flags") > 0 Then
                    Select Case fld.FieldName.ToLower()
                        Case "cidflags1"
                            SortName = "SortCIDBlocked"
                        Case "cidflags2"
                            SortName = "SortCIDAnnounce"
                        Case "cidflags8"
                            SortName = "SortCIDGreeting"
                        Case "flags1"
                            SortName = "SortVoiceDial"
                        Case "flags2"
                            SortName = "SortHangup"
                    End Select
                End If
                Exit For
            End If
        Next
        ' Empty when no field matched or the matched field had a blank name. The key then joins
        ' last and first name with a comma, e.g. Last "Smith" and First "Ann" give "Smith,Ann".
        If String.IsNullOrEmpty(SortName.Trim()) Then
            'default to sorting by Last Name
            If pb.First Is Nothing Then pb.First = ""
            ' Null names are replaced on the contact object itself, not only in the key, so the
            ' change lasts after this call.
            If pb.Last Is Nothing Then pb.Last = ""
            SortCol.Add(pb.Last & "," & pb.First, pb)
        Else
            ' The match is case-insensitive because of ToLower. Each branch first replaces a null
            ' field on pb with "" and then uses the field as the key. A name with no Case here
            ' reaches the empty Case Else and the contact is not added.
            Select Case SortName.Trim().ToLower()
                Case "first"
                    If pb.First Is Nothing Then pb.First = ""
                    SortCol.Add(pb.First, pb)
                Case "last"
                    If pb.Last Is Nothing Then pb.Last = ""
                    SortCol.Add(pb.Last, pb)
                Case "company_name"
                    If pb.company_name Is Nothing Then pb.company_name = ""
                    SortCol.Add(pb.company_name, pb)
                Case "home_phone"
                    If pb.home_phone Is Nothing Then pb.home_phone = ""
                    SortCol.Add(pb.home_phone, pb)
                Case "home_phone_2"
                    If pb.home_phone_2 Is Nothing Then pb.home_phone_2 = ""
                    SortCol.Add(pb.home_phone_2, pb)
                Case "business_phone"
                    If pb.business_phone Is Nothing Then pb.business_phone = ""
                    SortCol.Add(pb.business_phone, pb)
                Case "business_phone_2"
                    If pb.business_phone_2 Is Nothing Then pb.business_phone_2 = ""
                    SortCol.Add(pb.business_phone_2, pb)
                Case "cell_phone"
                    If pb.cell_phone Is Nothing Then pb.cell_phone = ""
                    SortCol.Add(pb.cell_phone, pb)
                Case "cell_phone_2"
                    If pb.cell_phone_2 Is Nothing Then pb.cell_phone_2 = ""
                    SortCol.Add(pb.cell_phone_2, pb)
                Case "fax_home"
                    If pb.fax_home Is Nothing Then pb.fax_home = ""
                    SortCol.Add(pb.fax_home, pb)
                Case "fax_work"
                    If pb.fax_work Is Nothing Then pb.fax_work = ""
                    SortCol.Add(pb.fax_work, pb)
                Case "cid_group_category"
                    If pb.cid_group_category Is Nothing Then pb.cid_group_category = ""
                    SortCol.Add(pb.cid_group_category, pb)
                Case "cid_name"
                    If pb.cid_name Is Nothing Then pb.cid_name = ""
                    SortCol.Add(pb.cid_name, pb)
                Case "custom1"
                    If pb.custom1 Is Nothing Then pb.custom1 = ""
                    SortCol.Add(pb.custom1, pb)
                Case "custom2"
                    If pb.custom2 Is Nothing Then pb.custom2 = ""
                    SortCol.Add(pb.custom2, pb)
                ' The key is the text FormatLastCalled produces, which is the same text printed
                ' under "Last Called" in the output, not the raw LastCalled value.
                Case "lastcalled"
                    SortCol.Add(FormatLastCalled(pb.LastCalled), pb)
                Case "email_address"
                    If pb.email_address Is Nothing Then pb.email_address = ""
                    SortCol.Add(pb.email_address, pb)
                Case "email_address_2"
                    If pb.email_address_2 Is Nothing Then pb.email_address_2 = ""
                    SortCol.Add(pb.email_address_2, pb)
                Case "email_address_3"
                    If pb.email_address_3 Is Nothing Then pb.email_address_3 = ""
                    SortCol.Add(pb.email_address_3, pb)
                Case "business_city"
                    If pb.business_city Is Nothing Then pb.business_city = ""
                    SortCol.Add(pb.business_city, pb)
                Case "home_city"
                    If pb.home_city Is Nothing Then pb.home_city = ""
                    SortCol.Add(pb.home_city, pb)
                Case "business_state_province"
                    If pb.business_state_province Is Nothing Then pb.business_state_province = ""
                    SortCol.Add(pb.business_state_province, pb)
                Case "home_state_province"
                    If pb.home_state_province Is Nothing Then pb.home_state_province = ""
                    SortCol.Add(pb.home_state_province, pb)
                Case "business_postal_code"
                    If pb.business_postal_code Is Nothing Then pb.business_postal_code = ""
                    SortCol.Add(pb.business_postal_code, pb)
                Case "home_postal_code"
                    If pb.home_postal_code Is Nothing Then pb.home_postal_code = ""
                    SortCol.Add(pb.home_postal_code, pb)
                Case "misc1"
                    If pb.Misc1 Is Nothing Then pb.Misc1 = ""
                    SortCol.Add(pb.Misc1, pb)
                Case "misc2"
                    If pb.Misc2 Is Nothing Then pb.Misc2 = ""
                    SortCol.Add(pb.Misc2, pb)
                Case "misc3"
                    If pb.Misc3 Is Nothing Then pb.Misc3 = ""
                    SortCol.Add(pb.Misc3, pb)
                Case "misc4"
                    If pb.Misc4 Is Nothing Then pb.Misc4 = ""
                    SortCol.Add(pb.Misc4, pb)
                Case "misc5"
                    If pb.Misc5 Is Nothing Then pb.Misc5 = ""
                    SortCol.Add(pb.Misc5, pb)
                Case "misc6"
                    If pb.Misc6 Is Nothing Then pb.Misc6 = ""
                    SortCol.Add(pb.Misc6, pb)
                ' Intentionally empty: unrecognised sort names leave SortCol unchanged for this
                ' contact.
                Case Else
            End Select
        End If
    End Sub

    '************************************************************************************************
    'PPC-specific output   
    '************************************************************************************************
    Private Sub Phonebook_PPCOutput(ByRef fs As StringBuilder, ByRef SortCol As MySortedContactsWDupes, ByRef intSortDirection As Short)
        'Purpose:   To output the contacts into a PPC-readable format
        'Accepts:   fs - A StringBuilder object passed in by the caller - on entry it contains the HTML to display the web page.
        '               On Exit the StringBuilder object will also contain the PPC-specific columns 
        '           SortCol - A Sorted list of Contacts, with the sort order determined by the sort code 
        '           intSortDirection - an integer indicating the direction to sort.  1 = Ascending, 2 = Descending
        'Returns:   none
        'Notes:     The StringBuilder object is passed in as a pointer so modifications made to the StringBuilder object within this
        '           function are propagated outside of the function
        'Modified:  2007-01-10

        Dim i As Integer, intStart As Integer, intEnd As Integer, intIncr As Integer
        Dim strColor As String = ""
        Dim pb As clsContact = Nothing
        ' With no builder there is nowhere to write. A null SortCol is replaced by an empty one,
        ' so only the header row and the closing tags are produced.
        If fs Is Nothing Then Exit Sub
        If SortCol Is Nothing Then SortCol = New MySortedContactsWDupes
        Try
            ' The header cell colour comes from the titleColor key of the PocketPC section in
            ' hspi_touchpad.ini, with #ffffff as the default.
            fs.Append("<table>")
            fs.Append(HTML_StartRow("", "", HTML_Align.None, "", HTML_VertAlign.None))
            fs.Append("<td bgcolor=""")
            fs.Append(GetSettingWithFile("", "PocketPC", "titleColor", "#ffffff", "hspi_touchpad.ini"))
            fs.Append("""><font size=""4""><b>Address Book</b></font></td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)

            ' An empty collection skips the loop entirely. The closing td, tr and table tags after
            ' the loop are still appended.
            If SortCol.Count() > 0 Then
                ' Only 2 means descending; every other value, including 0, walks ascending. With
                ' three contacts, descending visits indexes 2, 1, 0 and ascending visits 0, 1, 2.
                If intSortDirection = 2 Then
                    intStart = SortCol.CountMinusOne()
                    intEnd = 0
                    intIncr = -1
                Else
                    intStart = 0
                    intEnd = SortCol.CountMinusOne()
                    intIncr = 1
                End If
                'now do the output in the requested sort order
                For i = intStart To intEnd Step intIncr
                    ' Indexes run from 0 to CountMinusOne, matching the bounds set above. A
                    ' Nothing entry is skipped without writing anything.
                    pb = SortCol.GetByIndex(i)
                    If pb Is Nothing Then Continue For
                    fs.Append("<tr valign=""top"" bgcolor=""")
                    ' The cell colour is read from the settings file again for every contact, so a
                    ' change to tablecell affects each row as it is written.
                    strColor = GetSettingWithFile("", "PocketPC", "tablecell", "#ffffff", "hspi_touchpad.ini")
                        fs.Append(strColor)
                        fs.Append(""">")
                        fs.Append("<td>")
                        ' Names and group are always written, even when empty. The Group label
                        ' appears on every contact.
                        fs.Append(WebUtility.HtmlEncode(pb.First))
                        fs.Append(" ")
                        fs.Append(WebUtility.HtmlEncode(pb.Last))
                        fs.Append("<br/>")
                        fs.Append("Group: ")
                        fs.Append(WebUtility.HtmlEncode(pb.cid_group_category))
                        fs.Append("<br/>")
                        ' VB string comparison treats Nothing as equal to "", so null fields count
                        ' as empty in these tests. The label is printed once, followed by each
                        ' non-empty number on its own line. Phone numbers pass through CleanNumber
                        ' before encoding, but the fax and pager fields further down do not.
                        If (pb.home_phone <> "" Or pb.home_phone_2 <> "") Then
                            fs.Append("Home: ")
                            If pb.home_phone <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.home_phone, False)))
                                fs.Append("<br/>")
                            End If
                            If pb.home_phone_2 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.home_phone_2, False)))
                                fs.Append("<br/>")
                            End If
                        End If
                        If (pb.cell_phone <> "" Or pb.cell_phone_2 <> "") Then
                            fs.Append("Cell: ")
                            If pb.cell_phone <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.cell_phone, False)))
                                fs.Append("<br/>")
                            End If
                            If pb.cell_phone_2 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.cell_phone_2, False)))
                                fs.Append("<br/>")
                            End If
                        End If
                        If pb.fax_home <> "" Then
                            fs.Append("Fax: ")
                            fs.Append(WebUtility.HtmlEncode(pb.fax_home))
                            fs.Append("<br/>")
                        End If
                        If (pb.business_phone <> "" Or pb.business_phone_2 <> "") Then
                            fs.Append("Work: ")
                            If pb.business_phone <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.business_phone, False)))
                                fs.Append("<br/>")
                            End If
                            If pb.business_phone_2 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(CleanNumber(pb.business_phone_2, False)))
                                fs.Append("<br/>")
                            End If
                        End If
                        If pb.fax_work <> "" Then
                            fs.Append("Fax: ")
                            fs.Append(WebUtility.HtmlEncode(pb.fax_work))
                            fs.Append("<br/>")
                        End If
                        If pb.pager_phone <> "" Then
                            fs.Append("Pager: ")
                            fs.Append(WebUtility.HtmlEncode(pb.pager_phone))
                            fs.Append("<br/>")
                            If pb.pager_pin <> "" Then
                                fs.Append("Pin: ")
                                fs.Append(WebUtility.HtmlEncode(pb.pager_pin))
                                fs.Append("<br/>")
                            End If
                        End If
                        ' The Last Called line is always written, and the text from
                        ' FormatLastCalled is appended without HtmlEncode.
                        fs.Append("Last Called: ")
                        fs.Append(FormatLastCalled(pb.LastCalled))
                        fs.Append("<br/>")
                        If (pb.email_address <> "" Or pb.email_address_2 <> "" Or pb.email_address_3 <> "") Then
                            fs.Append("EMail: ")
                            If pb.email_address <> "" Then
                                ' Email addresses are appended as DisplayEmailAddress returns
                                ' them, without passing through HtmlEncode here.
                                fs.Append(DisplayEmailAddress(pb.email_address))
                                fs.Append("<br/>")
                            End If
                            If pb.email_address_2 <> "" Then
                                fs.Append(DisplayEmailAddress(pb.email_address_2))
                                fs.Append("<br/>")
                            End If
                            If pb.email_address_3 <> "" Then
                                fs.Append(DisplayEmailAddress(pb.email_address_3))
                                fs.Append("<br/>")
                            End If
                        End If
                        ' The home block appears if any of these seven fields has text. The city
                        ' line is built piece by piece: "Austin", "TX" and "78701" give "Austin,
                        ' TX 78701". A postal code alone gives "78701" with no leading space.
                        If (pb.home_address_1 <> "" Or pb.home_address_2 <> "" Or pb.home_address_3 <> "" Or pb.home_city <> "" Or _
                            pb.home_state_province <> "" Or pb.home_postal_code <> "" Or pb.home_country <> "") Then
                            fs.Append("Home Address<br/>")
                            If pb.home_address_1 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.home_address_1))
                                fs.Append("<br/>")
                            End If
                            If pb.home_address_2 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.home_address_2))
                                fs.Append("<br/>")
                            End If
                            If pb.home_address_3 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.home_address_3))
                                fs.Append("<br/>")
                            End If
                            If pb.home_city <> "" Then fs.Append(WebUtility.HtmlEncode(pb.home_city))
                            If pb.home_city <> "" And pb.home_state_province <> "" Then fs.Append(", ")
                            If pb.home_state_province <> "" Then fs.Append(WebUtility.HtmlEncode(pb.home_state_province))
                            If pb.home_postal_code <> "" And (pb.home_city <> "" Or pb.home_state_province <> "") Then fs.Append(" ")
                            If Not pb.home_postal_code = "" Then fs.Append(WebUtility.HtmlEncode(pb.home_postal_code))
                            ' This line break is always appended once the home block is shown,
                            ' even when city, state and postal code are all empty.
                            fs.Append("<br/>")
                            If pb.home_country <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.home_country))
                                fs.Append("<br/>")
                            End If
                        End If
                        ' A company name alone is enough to open the work block.
                        If (pb.company_name <> "" Or pb.business_address_1 <> "" Or pb.business_address_2 <> "" Or pb.business_address_3 <> "" Or _
                            pb.business_city <> "" Or pb.business_state_province <> "" Or pb.business_postal_code <> "" Or pb.business_country <> "") Then
                            fs.Append("Work Address<br>")
                            If pb.company_name <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.company_name))
                                fs.Append("<br/>")
                            End If
                            If pb.business_address_1 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.business_address_1))
                                fs.Append("<br/>")
                            End If
                            If pb.business_address_2 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.business_address_2))
                                fs.Append("<br/>")
                            End If
                            If pb.business_address_3 <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.business_address_3))
                                fs.Append("<br/>")
                            End If
                            If pb.business_city <> "" Then fs.Append(WebUtility.HtmlEncode(pb.business_city))
                            If pb.business_city <> "" And pb.business_state_province <> "" Then fs.Append(", ")
                            If pb.business_state_province <> "" Then fs.Append(WebUtility.HtmlEncode(pb.business_state_province))
                            If pb.business_postal_code <> "" And (pb.business_city <> "" Or pb.business_state_province <> "") Then fs.Append(" ")
                            ' Unlike the home block, the work city line ends with a break only
                            ' when something was written on it. With only a country set, no empty
                            ' line appears.
                            If pb.business_postal_code <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.business_postal_code))
                                fs.Append("<br/>")
                            ElseIf pb.business_city <> "" Or pb.business_state_province <> "" Then
                                fs.Append("<br/>")
                            End If
                            If pb.business_country <> "" Then
                                fs.Append(WebUtility.HtmlEncode(pb.business_country))
                                fs.Append("<br/>")
                            End If
                        End If
                        ' Trim is called directly on custom1 and custom2, so they must not be
                        ' Nothing here. An exception stops this contact and the remaining ones and
                        ' goes to the Catch below. The labels from gCustomLabel are trimmed but
                        ' not encoded.
                        If pb.custom1.Trim() <> "" Then
                            fs.Append(gPhoneApp.gCustomLabel(1).Trim())
                            fs.Append(" ")
                            fs.Append(WebUtility.HtmlEncode(pb.custom1.Trim()))
                            fs.Append("<br/>")
                        End If
                        If pb.custom2.Trim() <> "" Then
                            fs.Append(gPhoneApp.gCustomLabel(2).Trim())
                            fs.Append(" ")
                            fs.Append(WebUtility.HtmlEncode(pb.custom2.Trim()))
                            fs.Append("<br/>")
                        End If
                        ' Each Misc label is read from the MiscFields section of PluginINI, with
                        ' an empty default. A missing label therefore leaves the line starting
                        ' with ": ". Only Misc1 to Misc5 are printed here.
                        If pb.Misc1 <> "" Then
                            fs.Append(GetSettingWithFile("", "MiscFields", "Misc1", "", PluginINI))
                            fs.Append(": ")
                            fs.Append(WebUtility.HtmlEncode(pb.Misc1))
                            fs.Append("<br/>")
                        End If
                        If pb.Misc2 <> "" Then
                            fs.Append(GetSettingWithFile("", "MiscFields", "Misc2", "", PluginINI))
                            fs.Append(": ")
                            fs.Append(WebUtility.HtmlEncode(pb.Misc2))
                            fs.Append("<br/>")
                        End If
                        If pb.Misc3 <> "" Then
                            fs.Append(GetSettingWithFile("", "MiscFields", "Misc3", "", PluginINI))
                            fs.Append(": ")
                            fs.Append(WebUtility.HtmlEncode(pb.Misc3))
                            fs.Append("<br/>")
                        End If
                        If pb.Misc4 <> "" Then
                            fs.Append(GetSettingWithFile("", "MiscFields", "Misc4", "", PluginINI))
                            fs.Append(": ")
                            fs.Append(WebUtility.HtmlEncode(pb.Misc4))
                            fs.Append("<br/>")
                        End If
                        If pb.Misc5 <> "" Then
                            fs.Append(GetSettingWithFile("", "MiscFields", "Misc5", "", PluginINI))
                            fs.Append(": ")
                            fs.Append(WebUtility.HtmlEncode(pb.Misc5))
                            fs.Append("<br/>")
                        End If
                    Next
            End If

            ' These closing tags are appended once after the loop, whether or not any contact was
            ' written.
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append("</table>")
        Catch ex As Exception
            ' The exception is logged through WriteMon and not rethrown. fs keeps whatever was
            ' appended before the failure, so the caller may receive partial HTML without closing
            ' tags.
            WriteMon("Error", "Exception generating touchscreen output for Address book: " & ex.Message, "", 0, "", 0, True)
        End Try
    End Sub

End Module
