' Builds the HTML form for adding a new address book contact or editing an existing one, and
' returns the whole form as one string. It first walks every contact to collect the distinct
' caller group categories for a dropdown. It then picks the contact to show: in add mode a new
' clsContact seeded from the passed name and number, in edit mode one fetched by reference, or a
' placeholder when the lookup fails. The rest appends table rows section by section, turning
' contact fields and flag bits into named inputs. Ring-pattern rows appear only when a modem name
' contains "Hi-Phone", and misc rows only for labels set in the plugin INI.
Imports System.Text
Imports Scheduler.Classes
Imports HomeSeerAPI

Partial Module Web_UI_Phone

    ''' <summary>
    ''' Returns the complete form markup; none of the ByRef arguments is assigned here, so callers
    ''' see them unchanged. strPBAction chooses between the add layout and the edit layout. editid
    ''' is the contact reference used for the lookup and for the hidden editid and deleteid fields.
    ''' addnewname and addnewnumber only matter in add mode.
    ''' </summary>
    Private Function EditAddressBook(ByRef strPBAction As String, ByRef editid As Integer, ByRef addnewname As String, ByRef addnewnumber As String) As String

        Dim stb As New StringBuilder
        Dim cEdit As clsContact = Nothing
        Dim cCheck As clsContact = Nothing
        ' Short counters cap the contact and category loops at 32767.
        Dim h, i, pbcgi, k, flags, p As Short
        Dim Names As String()
        Dim Categories() As String

        Dim strTemp As String = ""
        Dim miscstr As String = ""
        Dim ModemHiPhone As Boolean = False

        ' Any runtime error below is skipped and execution moves to the next statement, so the
        ' page still renders with whatever was appended before the failing call.
        On Error Resume Next

        ' Contacts are read by position from 1 to the count, so ADRGet is used here with 1-based
        ' indexes.
        k = gHSP.ADRCount()

        ' Categories starts with one unset element, and pbcgi starts at -1. The first distinct
        ' category therefore lands in index 0 and overwrites that element rather than growing the
        ' array.
        ReDim Categories(0)
        pbcgi = -1
        For i = 1 To k
            cCheck = gHSP.ADRGet(i)

            ' flags is reused here as a "not seen yet" marker: 1 means the category is new, and 0
            ' means it is already listed or blank.
            flags = 1
            For p = 0 To UBound(Categories)
                ' Duplicates are compared case-insensitively, so the first spelling seen is the
                ' one kept. Example: contacts with groups "Family", "family", "" and "Work" give
                ' Categories = {"Family", "Work"}.
                If LCase(Categories(p)) = LCase(cCheck.cid_group_category) Then
                    flags = 0
                    Exit For
                End If
            Next

            ' A blank category is never added, even when it is the first value seen.
            If cCheck.cid_group_category = "" Then flags = 0

            If flags = 1 Then
                pbcgi = pbcgi + 1
                ReDim Preserve Categories(pbcgi)
                Categories(pbcgi) = cCheck.cid_group_category
            End If
        Next

        ' A fresh builder is started here; nothing was appended to the earlier one.
        stb = New StringBuilder

        ' start form
        stb.Append("<form method=""post"" action=""")
        ' With intHeadStyle 1 the form posts to "?headstyle=1"; otherwise the action attribute is
        ' empty, which in HTML posts back to the current page URL.
        If intHeadStyle = 1 Then stb.Append("?headstyle=1")
        stb.Append(""">")
        If strPBAction.ToLower.Trim = "add" Then
            ' Add mode gets only the add and cancel buttons. The clicked button's name is what the
            ' form posts to signal the chosen action.
            stb.Append(FormButton("addnewentry", "Add To Address Book"))
            stb.Append(FormButton("canceledit", "Cancel"))
        Else
            ' An edit with a reference below 1 is logged but still rendered. The contact shown
            ' then comes from the ADRNew branch further down.
            If editid < 1 Then
                WriteMon("Error", "Invalid edit ID passed to EditAddressBook: " & editid.ToString)
            Else
                ' This lookup is by ref, the same one the form body makes again at 106 when it
                ' fetches the contact.
                cEdit = gHSP.ADRGetByRef(editid)
            End If
            ' In edit mode the reference goes out twice, as editid for saving and as deleteid for
            ' the Delete button. The display name is also sent so the delete step has a readable
            ' label.
            stb.Append(AddHidden("editid", editid.ToString))
            stb.Append(FormButton("editentry", "Save Changes"))
            stb.Append(FormButton("canceledit", "Cancel"))
            ' The browser confirm dialog cancels the submit when the user clicks Cancel, so
            ' deleteOne is posted only after confirmation.
            stb.Append("<input class=""formbutton"" type=""submit"" name=""deleteOne"" value=""Delete"" onClick=""return confirm('Click Ok to confirm deleting this entry from the Address Book.')"">" & vbCrLf)
            stb.Append(AddHidden("Name", cEdit.First & " " & cEdit.Last))
            stb.Append(AddHidden("deleteid", editid.ToString))
            stb.Append(vbCrLf)
        End If

        ' Every row below spans 8 columns in total: the section headers span 8, and the label and
        ' input cells add up to 8. Any new row must keep that sum for the table to stay aligned.
        stb.Append(HTML_StartTable(, 0, 100, , "full_width_table"))
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableheader", 8))

        If strPBAction.Trim.ToLower = "add" Then
            cEdit = New clsContact
            stb.Append("Add ")

            ' With no name passed, First, Last and cid_name keep the new contact's defaults, but
            ' the number is still copied to home_phone.
            If addnewname <> "" Then
                ' A comma is read as "Last, First". Example: "Smith, John" gives Last "Smith" and
                ' First " John" with its leading space kept. Anything after a second comma is
                ' ignored, while cid_name keeps the full string.
                If InStr(addnewname, ",") > 0 Then
                    Names = Split(addnewname, ",")
                    cEdit.Last = Names(0)
                    cEdit.First = Names(1)
                Else
                    cEdit.First = addnewname
                End If
                cEdit.cid_name = addnewname
            End If
            cEdit.home_phone = addnewnumber

            cEdit.RingOn = 2 '2/10 of a second
            cEdit.RingOff = 3 '3/10 of a second
            cEdit.RingDelay = 10 ' one second (10/10)
            cEdit.EnableRingPattern = False 'no default pattern in the non-hi phone modems

            ' Bit 1 of flags is what checks the voice-dialing box further down, so new entries
            ' start enabled.
            cEdit.flags = 1 'active in voice dialing
        Else
            stb.Append("Edit ")

            ' The contact is fetched again here regardless of the earlier lookup. The form fields
            ' are filled from this result.
            cEdit = Nothing
            If editid > 0 Then
                cEdit = gHSP.ADRGetByRef(editid)
            Else
                cEdit = gHSP.ADRNew()
            End If
            ' When the lookup returns nothing, a placeholder gets a freshly generated reference.
            ' The error text is put in Last so it shows in the last-name box instead of a blank
            ' form.
            If cEdit Is Nothing Then
                cEdit = New clsContact
                cEdit.Ref = gPhoneApp.gDataBases.GenContactRef
                cEdit.Last = "Invalid ID of " & editid.ToString & " passed to PhoneBookEdit."
            End If
        End If

        stb.Append("Address Book entry")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(vbCrLf)

        ' Any one modem whose name contains "Hi-Phone" is enough to turn on the ring-pattern rows.
        ' The scan stops at the first match.
        For h = 0 To UBound(gPhoneApp.gModems)
            If InStr(gPhoneApp.gModems(h).gModemName, "Hi-Phone") > 0 Then
                ModemHiPhone = True
                Exit For
            End If
        Next

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("Identification")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Name (First/Last)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "first", cEdit.First, 20))
        stb.Append("&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "last", cEdit.Last, 20))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Last Called")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        ' Last Called is displayed as plain text, not as an input, so it is not posted back with
        ' the form.
        stb.Append(FormatLastCalled(cEdit.LastCalled))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Company")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "company_name", cEdit.company_name, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Caller Group")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        ' The caller group has two inputs: an empty text box for typing a new group, and a
        ' dropdown of existing groups. Both are posted under different names.
        stb.Append(FormTextBox("", "cid_group_category", "", 16))
        stb.Append("<select name=""cid_group_category_old"" class=""formdropdown"">")
        stb.Append("<option value=""""></option>")
        For pbcgi = 0 To UBound(Categories)
            stb.Append("<option ")
            ' The contact's current group is preselected with a case-insensitive match, so a
            ' contact stored as "family" selects the listed "Family".
            If LCase(Categories(pbcgi)) = LCase(cEdit.cid_group_category) Then stb.Append("selected ")
            stb.Append("value=""")
            ' Category text comes from stored contact data and is HTML-encoded for both the value
            ' and the visible label.
            stb.Append(System.Net.WebUtility.HtmlEncode(Categories(pbcgi)))
            stb.Append(""">")
            stb.Append(System.Net.WebUtility.HtmlEncode(Categories(pbcgi)))
            stb.Append("</option>")
        Next
        stb.Append("</select>")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("Custom Fields")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        ' The labels for the two custom fields come from gPhoneApp.gCustomLabel indexes 1 and 2,
        ' and both labels and values are trimmed before display.
        stb.Append(gPhoneApp.gCustomLabel(1).Trim)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "custom1", cEdit.custom1.Trim, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append(gPhoneApp.gCustomLabel(2).Trim)
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "custom2", cEdit.custom2.Trim, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Display Image (filename)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        ' The input is named display_image, but its value is read from Misc6.
        stb.Append(FormTextBox("", "display_image", cEdit.Misc6, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("E-Mail Addresses")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("E-Mail Address 1")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "email_address", cEdit.email_address, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("E-Mail Address 2")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "email_address_2", cEdit.email_address_2, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("E-Mail Address 3")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "email_address_3", cEdit.email_address_3, 55))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("Phone Numbers and Caller ID Matching Information")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Home Phone (1 and 2)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "home_phone", cEdit.home_phone, 14))
        stb.Append("&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "home_phone_2", cEdit.home_phone_2, 14))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Work Phone (1 and 2)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "business_phone", cEdit.business_phone, 14))
        stb.Append("&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "business_phone_2", cEdit.business_phone_2, 14))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Cell Phone (1 and 2)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "cell_phone", cEdit.cell_phone, 14))
        stb.Append("&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "cell_phone_2", cEdit.cell_phone_2, 14))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT, True))
        stb.Append("Fax Phone (Home and Work)")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "fax_home", cEdit.fax_home, 14))
        stb.Append("&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "fax_work", cEdit.fax_work, 14))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Pager")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "pager_phone", cEdit.pager_phone, 14))
        stb.Append("&nbsp;&nbsp;")
        stb.Append("Pin: ")
        stb.Append(FormTextBox("", "pager_pin", cEdit.pager_pin, 8))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Caller ID Name Match")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "cid_name", cEdit.cid_name, 20))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("Addresses")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        ' The address block splits the 8 columns into two halves of 4: home on the left and work
        ' on the right. Each half has a 1-column label cell and a 3-column input cell.
        stb.Append(HTML_StartCell("tableroweven", 4, HTML_Align.CENTER))
        stb.Append("<b>Home</b>")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 4, HTML_Align.CENTER))
        stb.Append("<b>Work</b>")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("Address: ")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "home_address_1", cEdit.home_address_1, 40))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("Address: ")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "business_address_1", cEdit.business_address_1, 40))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "home_address_2", cEdit.home_address_2, 40))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "business_address_2", cEdit.business_address_2, 40))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "home_address_3", cEdit.home_address_3, 40))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "business_address_3", cEdit.business_address_3, 40))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("City, State/Province")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT, True))
        stb.Append(FormTextBox("", "home_city", cEdit.home_city, 20))
        stb.Append("&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "home_state_province", cEdit.home_state_province, 12))
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("City, State/Province")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT, True))
        stb.Append(FormTextBox("", "business_city", cEdit.business_city, 20))
        stb.Append("&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "business_state_province", cEdit.business_state_province, 12))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT, True))
        stb.Append("Country / Postal Code")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT, True))
        stb.Append(FormTextBox("", "home_country", cEdit.home_country, 20))
        stb.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "home_postal_code", cEdit.home_postal_code, 10))
        stb.Append("</td>")

        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT, True))
        stb.Append("Country / Postal Code")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT, True))
        stb.Append(FormTextBox("", "business_country", cEdit.business_country, 20))
        stb.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
        stb.Append(FormTextBox("", "business_postal_code", cEdit.business_postal_code, 10))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablecolumn", 8))
        stb.Append("Caller ID and Voice Recognition Options")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Enabled for voice dialing")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 6, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        ' A nonzero result of And counts as True. Bit 1 of flags is voice dialing and bit 2 is
        ' hang up after the greeting.
        If cEdit.flags And 1 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""vrenable"">")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Answer This Caller After Number of Rings")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        ' New entries default to answering, because the box is also checked whenever the action is
        ' exactly "add".
        If cEdit.answer_rings Or strPBAction = "add" Then stb.Append("checked ")
        stb.Append("value=""1"" name=""answer_rings"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Answer After Rings: ")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
        stb.Append(FormTextBox("", "answer_rings_count", cEdit.answer_rings_count.ToString, 3))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Announce This Caller")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        ' cidflags bits map to checkboxes: 1 hang up on caller, 2 announce, 8 special greeting, 16
        ' popup, 32 private number, 64 out of area. Example: cidflags 10 (8 + 2) checks announce
        ' and special greeting only.
        If cEdit.cidflags And 2 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""announce"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Announcement Text or WAV File")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 3, HTML_Align.LEFT))
        stb.Append(FormTextArea("", "announce_local_wav", cEdit.announce_local_wav, 4, 32))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Play Special Greeting To Caller")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.cidflags And 8 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""specann"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Greeting Text or WAV File")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
        stb.Append(FormTextArea("", "announcement", cEdit.announcement, 4, 32))
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Hang Up After Playing Special Greeting")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.flags And 2 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""hangup"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 5, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Hang Up On This Caller")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.cidflags And 1 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""blocked"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 5, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Pop Up a Caller ID Information Message")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.cidflags And 16 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""popup"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 5, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
        stb.Append("Treat As Private Caller ID Number")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.cidflags And 32 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""privateCID"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tablerowodd", 5, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        stb.Append(HTML_StartRow)
        stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
        stb.Append("Treat As Out-Of-Area Number")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 1, HTML_Align.LEFT))
        stb.Append("<input type=""checkbox"" ")
        If cEdit.cidflags And 64 Then stb.Append("checked ")
        stb.Append("value=""1"" name=""outareaCID"">")
        stb.Append("</td>")
        stb.Append(HTML_StartCell("tableroweven", 5, HTML_Align.LEFT))
        stb.Append("&nbsp;")
        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)

        ' The ring-pattern rows are sent only when a Hi-Phone modem was found. Without one,
        ' RingON, RingOFF, RingDelay and EnableRingPattern are absent from the post.
        If ModemHiPhone = True Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tablerowodd", 2, HTML_Align.LEFT))
            stb.Append("Use A Special Ring Pattern")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
            stb.Append("<input type=""checkbox"" ")
            If cEdit.EnableRingPattern Then stb.Append("checked ")
            stb.Append("value=""1"" name=""EnableRingPattern"">")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 5, HTML_Align.CENTER))
            stb.Append("Ring Pattern To Use<br>A value of 1 = 1/10th of a second")
            stb.Append("</td>")

            stb.Append("</tr>" & vbCrLf)

            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tablerowodd", 3, HTML_Align.LEFT))
            stb.Append("&nbsp;")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
            stb.Append("&nbsp;")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.CENTER))
            stb.Append("Ring On Time<br>")
            ' Ring times are in tenths of a second. New entries show the defaults 2, 3 and 10,
            ' that is 0.2 s on, 0.3 s off and 1 s delay.
            stb.Append(FormTextBox("", "RingON", cEdit.RingOn.ToString, 3))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.CENTER))
            stb.Append("Ring Off Time<br>")
            stb.Append(FormTextBox("", "RingOFF", cEdit.RingOff.ToString, 3))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.CENTER))
            stb.Append("Ring Pattern Delay<br>")
            stb.Append(FormTextBox("", "RingDelay", cEdit.RingDelay.ToString, 3))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 1, HTML_Align.LEFT))
            stb.Append("&nbsp;")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

        End If

        ' The five labels are trimmed and joined only to test whether any is non-blank. The
        ' "Miscellaneous Fields" header appears when at least one label has visible text.
        miscstr = GetSettingWithFile("", "MiscFields", "Misc1", "", PluginINI).Trim & _
                    GetSettingWithFile("", "MiscFields", "Misc2", "", PluginINI).Trim & _
                    GetSettingWithFile("", "MiscFields", "Misc3", "", PluginINI).Trim & _
                    GetSettingWithFile("", "MiscFields", "Misc4", "", PluginINI).Trim & _
                    GetSettingWithFile("", "MiscFields", "Misc5", "", PluginINI).Trim
        If miscstr.Length > 0 Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tablecolumn", 8))
            stb.Append("Miscellaneous Fields")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        ' Each label is reread untrimmed, so a label made only of spaces gets its own row here but
        ' does not count toward the section header above.
        miscstr = GetSettingWithFile("", "MiscFields", "Misc1", "", PluginINI)
        If miscstr <> "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
            stb.Append(miscstr)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
            ' A type setting of exactly "1" renders a multi-line text area. Any other value,
            ' including a missing setting, renders a single-line box.
            If GetSettingWithFile("", "MiscFields", "Misc1type", "", PluginINI) = "1" Then
                stb.Append(FormTextArea("", "misc1", cEdit.Misc1, 4, 40))
            Else
                stb.Append(FormTextBox("", "misc1", cEdit.Misc1, 40))
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        miscstr = GetSettingWithFile("", "MiscFields", "Misc2", "", PluginINI)
        If miscstr <> "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
            stb.Append(miscstr)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
            If GetSettingWithFile("", "MiscFields", "Misc2type", "", PluginINI) = "1" Then
                stb.Append(FormTextArea("", "misc2", cEdit.Misc2, 4, 40))
            Else
                stb.Append(FormTextBox("", "misc2", cEdit.Misc2, 40))
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        miscstr = GetSettingWithFile("", "MiscFields", "Misc3", "", PluginINI)
        If miscstr <> "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
            stb.Append(miscstr)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
            If GetSettingWithFile("", "MiscFields", "Misc3type", "", PluginINI) = "1" Then
                stb.Append(FormTextArea("", "misc3", cEdit.Misc3, 4, 40))
            Else
                stb.Append(FormTextBox("", "misc3", cEdit.Misc3, 40))
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        miscstr = GetSettingWithFile("", "MiscFields", "Misc4", "", PluginINI)
        If miscstr <> "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
            stb.Append(miscstr)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
            If GetSettingWithFile("", "MiscFields", "Misc4type", "", PluginINI) = "1" Then
                stb.Append(FormTextArea("", "misc4", cEdit.Misc4, 4, 40))
            Else
                stb.Append(FormTextBox("", "misc4", cEdit.Misc4, 40))
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        miscstr = GetSettingWithFile("", "MiscFields", "Misc5", "", PluginINI)
        If miscstr <> "" Then
            stb.Append(HTML_StartRow)
            stb.Append(HTML_StartCell("tableroweven", 2, HTML_Align.LEFT))
            stb.Append(miscstr)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablerowodd", 6, HTML_Align.LEFT))
            If GetSettingWithFile("", "MiscFields", "Misc5type", "", PluginINI) = "1" Then
                stb.Append(FormTextArea("", "misc5", cEdit.Misc5, 4, 40))
            Else
                stb.Append(FormTextBox("", "misc5", cEdit.Misc5, 40))
            End If
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)
        End If

        stb.Append("</table>" & vbCrLf)

        ' Buttons and hidden fields are repeated below the table so the form can be submitted from
        ' either end. This test compares the action exactly to "add".
        If strPBAction = "add" Then
            stb.Append(FormButton("addnewentry", "Add To Address Book"))
            stb.Append(FormButton("canceledit", "Cancel"))
        Else
            stb.Append(FormButton("editentry", "Save Changes"))
            stb.Append(FormButton("canceledit", "Cancel"))
            stb.Append("<input class=""formbutton"" type=""submit"" name=""deleteOne"" value=""Delete"" onClick=""return confirm('Click Ok to confirm deleting this entry from the Address Book.')"">" & vbCrLf)
            stb.Append(AddHidden("Name", cEdit.First & " " & cEdit.Last))
            stb.Append(AddHidden("deleteid", editid.ToString))
            stb.Append(vbCrLf)
        End If

        stb.Append(vbCrLf)
        ' The fixed ref_page value is posted with every submit of this form.
        stb.Append(AddHidden("ref_page", "hspw"))
        stb.Append("</form>" & vbCrLf)
        stb.Append(vbCrLf)
        Return stb.ToString
    End Function

End Module
