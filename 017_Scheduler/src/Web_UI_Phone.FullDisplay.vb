' Builds the HTML for the address book's full card view and appends it to a caller-supplied
' StringBuilder. The single routine writes one outer table row: a letter index on the left, and on
' the right a nested table. That table holds a sort-and-filter form, then a grid of contact cards,
' then a count line and footer buttons. Each card can carry its own dial, edit and delete forms,
' all posting back to the phonebook page. The module-level intHeadStyle flag is echoed into every
' form action. The ByRef dial flags hand state back to the caller. Every stored contact value
' passes through the HTML-encoding helper before it is written.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Text

Imports Scheduler.Classes
Imports System.Data.SQLite

Imports HSCF


Partial Module Web_UI_Phone

    ''' <summary>
    ''' Wraps WebUtility.HtmlEncode so that characters such as &lt;, &amp; and quotes in stored
    ''' contact data show as text. Without it they could close a tag or end a value="..." attribute
    ''' early. The card code uses it both for visible text and for the radio button values.
    ''' </summary>
    Private Function HtmlEncodeField(ByVal value As String) As String
        Return Global.System.Net.WebUtility.HtmlEncode(value)
    End Function

    ''' <summary>
    ''' Appends the full card layout to fs and changes several ByRef arguments along the way. SF
    ''' ends up holding the last sort field looked up. intShowDialButton reflects the last card
    ''' written. intShowIFrame is set to 1 once any Dial button is emitted and is otherwise left
    ''' alone. intRC of zero produces a single "no entries" row instead of the grid. intByCat is
    ''' used as the total in the count line only when a category filter is selected.
    ''' </summary>
    Private Sub Phonebook_FullDisplay(ByRef fs As StringBuilder, ByRef strSelLetter As String, _
                       ByRef intRC As Integer, ByRef SF As clsSortFields, _
                       ByRef SortColumn As String, ByRef arrCatList() As Object, ByRef SelCatList As String, _
                       ByRef SortCol As MySortedContactsWDupes, ByRef intSortDirection As Int16, _
                       ByRef intHideInfo As Int16, ByRef intShowDialButton As Int16, ByRef intShowIFrame As Int16, _
                       ByRef intByCat As Integer)

        ' Without a builder or a category list there is nothing to write, so the routine returns
        ' with no output. Null strings become empty and a null collection becomes an empty one, so
        ' the comparisons and Count calls below cannot hit Nothing. Because these are ByRef, the
        ' caller's variables are replaced too.
        If fs Is Nothing Then Exit Sub
        If strSelLetter Is Nothing Then strSelLetter = ""
        If SortColumn Is Nothing Then SortColumn = ""
        If arrCatList Is Nothing Then Exit Sub
        If SelCatList Is Nothing Then SelCatList = ""
        If SortCol Is Nothing Then SortCol = New MySortedContactsWDupes

        Dim desc As String = ""
        ' first, last and step1 are the loop bounds, chosen from the sort direction so one For
        ' loop serves both ascending and descending order.
        Dim first As Integer
        Dim last As Integer
        Dim step1 As Integer
        Dim CS As clsContact = Nothing
        ' Number of cards per grid row. It drives the cell width, the colspan of full-width rows
        ' and when a row is closed.
        Dim intColWide As Integer
        ' Counts the cards placed in the current grid row. It resets to 0 each time a row fills
        ' up, and any leftover value decides how much padding the last row needs.
        Dim colcounter As Integer
        Dim UserDefinedLabel As String = ""

        Try
            ' Reads a per-user key (the user name followed by "colWide") from the Settings section
            ' of the plugin INI, defaulting to "3". Val turns the trimmed text into a number. With
            ' 3, each card cell is Int(100/3) = 33% wide, and full-width rows span 3 + 3 + 1 = 7
            ' columns: one content cell and one 1px divider per card, plus the leading divider.
            intColWide = Val(Trim(GetSettingWithFile("", "Settings", strUserName & "colWide", "3", PluginINI)))

            ' Client-side toggle used by the "Play special Greeting" and "Announce caller" rows.
            ' From the clicked cell it goes to the parent row's next sibling row and flips its
            ' display between none and shown. It has to be written before the cards so the onclick
            ' handlers can find it.
            fs.Append("<script language=""JavaScript"">" & _
                "function togglemessage(source) { " & _
                "target = source.parentElement.nextElementSibling.style; " & _
                "if (target.display == 'none') " & _
                "{ " & _
                "target.display = ''; " & _
                "} " & _
                "else " & _
                "{ " & _
                "target.display = 'none'; " & _
                "} " & _
                "}" & _
                "</script>")

            ' Outer row of the page. The first cell holds the letter index for strSelLetter, and
            ' the second opens the nested table that contains everything else down to the closing
            ' tags at the end.
            fs.Append("<tr valign=""top"">")
            fs.Append("<td>")
            fs.Append(LetterColumn(strSelLetter))
            fs.Append("</td><td>")
            fs.Append("<table>")
            fs.Append(HTML_StartRow())
            ' Form for the sort dropdown, the category search controls and Add New. When
            ' intHeadStyle is 1 the query string carries headstyle=1 so the posted page keeps the
            ' same header style.
            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
            fs.Append(""">")
            ' Makes the control cell span the whole card grid, twice the column count plus one.
            ' For example, 4 columns give colspan 9.
            fs.Append("<td colspan=""" & CType(intColWide + intColWide + 1, String) & """>")

            ' Dropdown of sort fields. Each option's number and label come from SSFields. An
            ' option is marked selected when its field number equals Val(SortColumn). Val of an
            ' empty string is 0, so then nothing is preselected unless a field number is 0.
            fs.Append("<select name=""Sortcolumn"" class=""formdropdown"">")
            fs.Append("<option ")
            SF = SSFields("last")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("first")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("company_name")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("home_phone")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("business_phone")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("cell_phone")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("<option ")
            SF = SSFields("home_city")
            If Val(SortColumn) = SF.FieldNumber Then
                fs.Append("selected ")
            End If
            fs.Append("value=""" & SF.FieldNumber & """>" & SF.FieldLabel & "</option>")
            fs.Append("</select>")
            ' Category filter controls built from the full category list, with SelCatList marking
            ' the current choice.
            fs.Append(SearchCriteria(arrCatList, SelCatList))
            fs.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
            fs.Append("<input type=""submit"" class=""formbutton"" name=""addnew"" value=""Add New"">")
            fs.Append("</td>")

            ' Every form on this page carries ref_page=hspw as a hidden field alongside its submit
            ' button.
            fs.Append(AddHidden("ref_page", "hspw"))
            fs.Append("</form>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)

            ' An empty book gets one fixed row spanning three columns, and the grid code is
            ' skipped entirely.
            If intRC = 0 Then
                fs.Append("<tr class=""tablerowodd""><td colspan=""3"">No Address Book Entries</td></tr>")
                fs.Append(vbCrLf)
            Else
                colcounter = 0
                ' Direction 2 walks the sorted collection from its last index down to 0, and any
                ' other value walks upward. With 5 entries, direction 2 visits 4, 3, 2, 1, 0. An
                ' empty collection skips the loop, and the padding and count code below then run
                ' with colcounter at 0.
                If SortCol.Count() > 0 Then
                    If intSortDirection = 2 Then
                        first = SortCol.CountMinusOne
                        last = 0
                        step1 = -1
                    Else
                        first = 0
                        last = SortCol.CountMinusOne
                        step1 = 1
                    End If

                    For i1 As Integer = first To last Step step1

                        ' A missing entry is skipped before colcounter is advanced, so it leaves
                        ' no empty cell in the grid.
                        CS = SortCol.GetByIndex(i1)
                        If CS Is Nothing Then
                            Continue For
                        End If

                        ' The first card of each grid row opens the tr and writes the 1px black
                        ' divider that sits left of the first card.
                        colcounter = colcounter + 1
                        If colcounter = 1 Then
                            fs.Append("<tr valign=""top"" class=""")
                            fs.Append("tablecell")
                            fs.Append(""">")
                            fs.Append("<td bgcolor=""black"" width=""1px""></td>")
                        End If

                        ' When details are shown, each card opens its own dial form. It posts into
                        ' the frame named dialframe after a confirm prompt. intShowDialButton is
                        ' reset to 0 here so that the first phone number in this card is written
                        ' as the checked radio. The form is closed in the button area at the
                        ' bottom of the card.
                        If intHideInfo = 0 Then
                            fs.Append(vbCrLf)
                            fs.Append("<form method=""post"" target=""dialframe"" onsubmit=""return confirm('Click Ok to dial the selected number');"" action=""/hspw?page=phonebook")
                            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
                            fs.Append(""">")
                            fs.Append(vbCrLf)
                            intShowDialButton = 0
                        End If

                        ' Each card cell gets an equal integer share of the width. For example, 4
                        ' columns give Int(100/4) = 25%.
                        fs.Append("<td width=""" & Int(100 / intColWide) & "%"">")

                        fs.Append("<table width=""100%"">")
                        fs.Append(HTML_StartRow())
                        ' The name header's CSS class comes from the contact's category,
                        ' lower-cased with spaces removed. For example, "Family Friends" gives
                        ' class header_familyfriends.
                        fs.Append("<td colspan=""2"" nowrap class=""header_" & HtmlEncodeField(LCase(Replace(CS.cid_group_category, " ", ""))) & """>")

                        If Convert.ToDouble(SortColumn) = 1 Then
                            fs.Append(HtmlEncodeField(CS.First))
                            fs.Append(" ")
                            fs.Append(HtmlEncodeField(CS.Last))
                        Else
                            fs.Append(HtmlEncodeField(CS.Last))
                            If CS.Last <> "" And CS.First <> "" Then
                                fs.Append(", ")
                            End If
                            fs.Append(HtmlEncodeField(CS.First))
                        End If

                        fs.Append("</td>")
                        fs.Append("</tr>" & vbCrLf)
                        fs.Append(vbCrLf)

                        ' Each address line gets its own full-width row, and only when it is not
                        ' empty.
                        If CS.home_address_1 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.home_address_1))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.home_address_2 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.home_address_2))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.home_address_3 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.home_address_3))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' The locality row appears when any of city, state or postal code is set.
                        ' City "Springfield", state "IL" and postal "62701" give "Springfield, IL
                        ' 62701". The country goes on a new line, but only inside this block, so a
                        ' country with no city, state or postal code is not shown.
                        If CS.home_city <> "" Or CS.home_state_province <> "" Or CS.home_postal_code <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.home_city))
                            If CS.home_city <> "" And CS.home_state_province <> "" Then
                                fs.Append(", ")
                            End If
                            fs.Append(HtmlEncodeField(CS.home_state_province))
                            If CS.home_postal_code <> "" Then
                                fs.Append(" ")
                                fs.Append(HtmlEncodeField(CS.home_postal_code))
                            End If

                            If CS.home_country <> "" Then
                                fs.Append("<br/>")
                                fs.Append(HtmlEncodeField(CS.home_country))
                            End If

                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' Every phone-type field becomes a labelled radio named num2dial, so
                        ' within one card's dial form only one number can be chosen. The id is
                        ' num_ plus the loop index plus a letter from a to i per field, which
                        ' keeps ids apart between cards. The first number written while
                        ' intShowDialButton is 0 gets checked. Setting the flag to 1 afterwards
                        ' leaves later radios unchecked and later enables the Dial button.
                        If CS.home_phone <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Home</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "a" & """>")
                            fs.Append(HtmlEncodeField(CS.home_phone))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.home_phone))
                            fs.Append("""" & " id=""num_" & i1.ToString & "a")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' Second home number, handled like the first but with id suffix b. It is
                        ' checked only if it is the first number written in the card.
                        If CS.home_phone_2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Home</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "b" & """>")
                            fs.Append(HtmlEncodeField(CS.home_phone_2))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.home_phone_2))
                            fs.Append("""" & " id=""num_" & i1.ToString & "b")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' Home fax is offered as a dial choice the same way, with suffix c.
                        If CS.fax_home <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Fax</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "c" & """>")
                            fs.Append(HtmlEncodeField(CS.fax_home))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.fax_home))
                            fs.Append("""" & " id=""num_" & i1.ToString & "c")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If


                        ' The business block repeats the home layout: company name, address lines,
                        ' locality, then the work numbers with suffixes d to f.
                        If CS.company_name <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.company_name))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.business_address_1 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.business_address_1))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.business_address_2 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.business_address_2))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.business_address_3 <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.business_address_3))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' Same rule as the home locality row: the row needs a city, state or
                        ' postal code, the comma needs both city and state, and the country is
                        ' shown only inside this row.
                        If CS.business_city <> "" Or CS.business_state_province <> "" Or CS.business_postal_code <> "" Then
                            fs.Append("<tr><td colspan=""2"">")
                            If CS.business_city <> "" Then
                                fs.Append(HtmlEncodeField(CS.business_city))
                            End If
                            If CS.business_city <> "" And CS.business_state_province <> "" Then
                                fs.Append(", ")
                            End If
                            If CS.business_state_province <> "" Then
                                fs.Append(HtmlEncodeField(CS.business_state_province))
                            End If
                            If CS.business_postal_code <> "" Then
                                fs.Append(" ")
                                fs.Append(HtmlEncodeField(CS.business_postal_code))
                            End If

                            If CS.business_country <> "" Then
                                fs.Append("<br/>")
                                fs.Append(HtmlEncodeField(CS.business_country))
                            End If

                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' First work number, suffix d. It is checked if no home number was written
                        ' before it in this card.
                        If CS.business_phone <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Work</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "d" & """>")
                            fs.Append(HtmlEncodeField(CS.business_phone))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.business_phone))
                            fs.Append("""" & " id=""num_" & i1.ToString & "d")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' Second work number, suffix e. Unlike the other number rows, its cell
                        ' ends with " *" after the radio.
                        If CS.business_phone_2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Work</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "e" & """>")
                            fs.Append(HtmlEncodeField(CS.business_phone_2))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.business_phone_2))
                            fs.Append("""" & " id=""num_" & i1.ToString & "e")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append(" *</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        If CS.fax_work <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Fax</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "f" & """>")
                            fs.Append(HtmlEncodeField(CS.fax_work))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.fax_work))
                            fs.Append("""" & " id=""num_" & i1.ToString & "f")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' Cell numbers use suffixes g and h and follow the same checked-first rule
                        ' as the other number rows.
                        If CS.cell_phone <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Cell</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "g" & """>")
                            fs.Append(HtmlEncodeField(CS.cell_phone))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.cell_phone))
                            fs.Append("""" & " id=""num_" & i1.ToString & "g")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        If CS.cell_phone_2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Cell</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "h" & """>")
                            fs.Append(HtmlEncodeField(CS.cell_phone_2))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.cell_phone_2))
                            fs.Append("""" & " id=""num_" & i1.ToString & "h")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' Pager number, suffix i, the last number that can be dialled from a card.
                        If CS.pager_phone <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Pager</td><td nowrap>")
                            fs.Append("<label for=""num_" & i1.ToString & "i" & """>")
                            fs.Append(HtmlEncodeField(CS.pager_phone))
                            fs.Append("</label> <input type=""radio"" name=""num2dial"" class=""formradio"" value=""")
                            fs.Append(HtmlEncodeField(CS.pager_phone))
                            fs.Append("""" & " id=""num_" & i1.ToString & "i")
                            If intShowDialButton = 1 Then
                                fs.Append(""">")
                            Else
                                fs.Append(""" checked" & ">")
                            End If
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                            intShowDialButton = 1
                        End If
                        ' The PIN row depends on the pager number as well, so a PIN stored without
                        ' a pager number is not shown.
                        If CS.pager_phone <> "" And CS.pager_pin <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Pin</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.pager_pin))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' Unlike the other rows, Last Called is written for every card, even when
                        ' empty. Its text comes from FormatLastCalled rather than the HTML
                        ' encoder.
                        fs.Append("<tr><td class=""boldheader"">Last Called</td><td nowrap>")
                        fs.Append(FormatLastCalled(CS.LastCalled))
                        fs.Append("</td></tr>")
                        fs.Append(vbCrLf)

                        ' Up to three e-mail rows are rendered through DisplayEmailAddress, each
                        ' only when that address is set.
                        If CS.email_address <> "" Then
                            fs.Append("<tr><td class=""boldheader"">E-mail</td><td nowrap>")
                            fs.Append(DisplayEmailAddress(CS.email_address))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.email_address_2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">E-mail</td><td nowrap>")
                            fs.Append(DisplayEmailAddress(CS.email_address_2))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.email_address_3 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">E-mail</td><td nowrap>")
                            fs.Append(DisplayEmailAddress(CS.email_address_3))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' Caller-ID match text and category each get a row only when set. The
                        ' category here is the same value that set the header class above.
                        If CS.cid_name <> "" Then
                            fs.Append("<tr><td class=""boldheader"">Match on</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.cid_name))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        If CS.cid_group_category <> "" Then
                            fs.Append("<tr><td nowrap class=""boldheader"">Category</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.cid_group_category))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If


                        ' A custom field is shown only when both a label is configured in the
                        ' hsphone section of settings.ini and the contact has a value. The label
                        ' is read once for the test and again for the output.
                        If GetSettingWithFile("", "hsphone", "gCustomLabel1", "", "settings.ini") <> "" And CS.custom1 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">" & GetSettingWithFile("", "hsphone", "gCustomLabel1", "", "settings.ini") & "</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.custom1))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' Second custom field, following the same label-and-value rule with the
                        ' gCustomLabel2 key.
                        If GetSettingWithFile("", "hsphone", "gCustomLabel2", "", "settings.ini") <> "" And CS.custom2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">" & GetSettingWithFile("", "hsphone", "gCustomLabel2", "", "settings.ini") & "</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.custom2))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' cidflags is a bit set tested with And. Bit 8 greeting, 2 announce, 1
                        ' block, 32 private and 64 out of area each add a row. For example,
                        ' cidflags 10 (8 + 2) shows both the greeting and announce rows. The
                        ' greeting and announce rows are clickable headers followed by a hidden
                        ' row holding the text, which togglemessage reveals.
                        If (CS.cidflags And 8) = 8 Then
                            fs.Append("<tr><td nowrap class=""adbfeaturelink"" colspan=""2"" onclick=""togglemessage(this);"">")
                            fs.Append("Play special Greeting</td></tr>")
                            fs.Append(vbCrLf)
                            fs.Append("<tr style=""display: none;""><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.announcement))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' The announce row reveals the announce_local_wav value in its hidden row,
                        ' in the same header-and-hidden-row pattern as the greeting.
                        If (CS.cidflags And 2) = 2 Then
                            fs.Append("<tr valign=""top""><td class=""adbfeaturelink"" colspan=""2"" onclick=""togglemessage(this);"">")
                            fs.Append("Announce caller</td></tr>")
                            fs.Append(vbCrLf)
                            fs.Append("<tr style=""display: none;""><td colspan=""2"">")
                            fs.Append(HtmlEncodeField(CS.announce_local_wav))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' The block, private and out-of-area rows are plain feature labels with no
                        ' hidden detail.
                        If (CS.cidflags And 1) = 1 Then
                            fs.Append("<tr><td class=""adbfeature"" colspan=""2"">Block calls</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' flags is a second bit set on the contact. Bit 1 adds the voice calling
                        ' row and bit 2 adds the hang-up row.
                        If (CS.flags And 1) = 1 Then
                            fs.Append("<tr><td nowrap class=""adbfeature"" colspan=""2"">Enable voice calling</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If (CS.flags And 2) = 2 Then
                            fs.Append("<tr><td class=""adbfeature"" colspan=""2"">Hang up after greeting</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If (CS.cidflags And 32) = 32 Then
                            fs.Append("<tr><td colspan=""2"" class=""adbfeature"">Treat as Private CID</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If (CS.cidflags And 64) = 64 Then
                            fs.Append("<tr><td colspan=""2"" class=""adbfeature"">Treat as Out Of Area CID</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' Answer-in-rings shows its count only when the answer_rings switch is on.
                        If CS.answer_rings Then
                            fs.Append("<tr><td nowrap class=""adbfeature"">Answer in Rings</td><td nowrap>")
                            fs.Append(CS.answer_rings_count.ToString)
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' Labels for Misc1 to Misc5 come from the MiscFields section of the plugin
                        ' INI, trimmed. A blank label falls back to "Misc n", so a value is never
                        ' shown without a heading.
                        If CS.Misc1 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">")
                            UserDefinedLabel = GetSettingWithFile("", "MiscFields", "Misc1", "", PluginINI).Trim
                            If UserDefinedLabel = "" Then UserDefinedLabel = "Misc 1"
                            fs.Append(UserDefinedLabel)
                            fs.Append("</td><td>")
                            fs.Append(HtmlEncodeField(CS.Misc1))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.Misc2 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">")
                            UserDefinedLabel = GetSettingWithFile("", "MiscFields", "Misc2", "", PluginINI).Trim
                            If UserDefinedLabel = "" Then UserDefinedLabel = "Misc 2"
                            fs.Append(UserDefinedLabel)
                            fs.Append("</td><td>")
                            fs.Append(HtmlEncodeField(CS.Misc2))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.Misc3 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">")
                            UserDefinedLabel = GetSettingWithFile("", "MiscFields", "Misc3", "", PluginINI).Trim
                            If UserDefinedLabel = "" Then UserDefinedLabel = "Misc 3"
                            fs.Append(UserDefinedLabel)
                            fs.Append("</td><td>")
                            fs.Append(HtmlEncodeField(CS.Misc3))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.Misc4 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">")
                            UserDefinedLabel = GetSettingWithFile("", "MiscFields", "Misc4", "", PluginINI).Trim
                            If UserDefinedLabel = "" Then UserDefinedLabel = "Misc 4"
                            fs.Append(UserDefinedLabel)
                            fs.Append("</td><td>")
                            fs.Append(HtmlEncodeField(CS.Misc4))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        If CS.Misc5 <> "" Then
                            fs.Append("<tr><td class=""boldheader"">")
                            UserDefinedLabel = GetSettingWithFile("", "MiscFields", "Misc5", "", PluginINI).Trim
                            If UserDefinedLabel = "" Then UserDefinedLabel = "Misc 5"
                            fs.Append(UserDefinedLabel)
                            fs.Append("</td><td>")
                            fs.Append(HtmlEncodeField(CS.Misc5))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' Misc6 has a fixed "Display Image" label instead of a configurable one.
                        If CS.Misc6 <> "" Then
                            fs.Append("<tr><td class=""boldheader"" nowrap>Display Image</td><td nowrap>")
                            fs.Append(HtmlEncodeField(CS.Misc6))
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If
                        ' The ring pattern row lists the on, off and delay values only when the
                        ' pattern is enabled for this contact.
                        If CS.EnableRingPattern Then
                            fs.Append("<tr><td colspan=""2"">")
                            fs.Append("Ring Pattern (Hi-Phone only)<br/>")
                            fs.Append("On: ")
                            fs.Append(CS.RingOn.ToString)
                            fs.Append(" Off: ")
                            fs.Append(CS.RingOff.ToString)
                            fs.Append(" Delay: ")
                            fs.Append(CS.RingDelay.ToString)
                            fs.Append("</td></tr>")
                            fs.Append(vbCrLf)
                        End If

                        ' Nested one-row table for the card's buttons, centred under the details.
                        fs.Append(HTML_StartRow())
                        fs.Append("<td align=""center"" colspan=""2"">")
                        fs.Append(vbCrLf)
                        fs.Append("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                        fs.Append(vbCrLf)
                        fs.Append(HTML_StartRow())
                        fs.Append(vbCrLf)

                        ' Buttons exist only when details are shown. Dial appears only if this
                        ' card wrote at least one number radio, and it also raises intShowIFrame
                        ' for the caller. The dial form is closed whether or not Dial was written,
                        ' which ends the form opened at the top of the card.
                        If intHideInfo = 0 Then
                            If intShowDialButton = 1 Then
                                fs.Append("<td align=""right""><input type=""Submit"" class=""formbutton"" name=""dialaphonenumber"" value=""Dial""></td>")
                                fs.Append(AddHidden("ref_page", "hspw"))
                                intShowIFrame = 1
                            End If
                            fs.Append("</form>")

                            ' The Edit form posts the contact's Ref as editid, with the display
                            ' name in a hidden Name field.
                            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
                            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
                            fs.Append(""">")
                            fs.Append("<td align=""right""><input type=""Submit"" class=""formbutton"" name=""editOne"" value=""Edit""></td>")
                            fs.Append(AddHidden("Name", CS.First & " " & CS.Last))
                            fs.Append(AddHidden("editid", CS.Ref.ToString))
                            fs.Append(AddHidden("ref_page", "hspw"))
                            fs.Append("</form>")

                            ' The Delete form asks for confirmation in the browser before posting
                            ' the contact's Ref as deleteid.
                            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
                            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
                            fs.Append(""" onsubmit=""return confirm('Click Ok to confirm deleting this entry from the Address Book.')"">")
                            fs.Append("<td>")
                            fs.Append("<input type=""Submit"" class=""formbutton"" name=""deleteOne"" value=""Delete"">")
                            fs.Append("</td>")
                            fs.Append(AddHidden("Name", CS.First & " " & CS.Last))
                            fs.Append(AddHidden("deleteid", CS.Ref.ToString))
                            fs.Append(AddHidden("ref_page", "hspw"))
                            fs.Append("</form>")
                        End If

                        ' Closes, in order, the button row and table, the card's inner table and
                        ' its cell. It then writes the divider to the right of the card.
                        fs.Append("</tr>" & vbCrLf)
                        fs.Append(vbCrLf)
                        fs.Append("</table>")

                        fs.Append("</td>")
                        fs.Append("</tr>" & vbCrLf)
                        fs.Append(vbCrLf)
                        fs.Append("</table>")

                        fs.Append("</td>")
                        fs.Append("<td bgcolor=""black"" width=""1px""></td>")

                        ' When the row holds intColWide cards it is closed and the counter
                        ' restarts. With 3 columns and 7 cards, rows close after the 3rd and 6th
                        ' cards, leaving colcounter at 1.
                        If colcounter = intColWide Then
                            fs.Append("</tr>" & vbCrLf)
                            fs.Append(vbCrLf)
                            colcounter = 0
                        End If

                    Next
                End If

                ' Pads a partial last row with empty cells and dividers, but only when there are
                ' more entries than columns. A book smaller than one row is therefore left
                ' unpadded. In the 7-card, 3-column example, tempcol is 3 - 1 = 2, so two empty
                ' cell-and-divider pairs are added.
                Dim tempcol As Int16
                tempcol = CInt(intColWide - colcounter)
                If intColWide < SortCol.Count And colcounter <> 0 Then
                    For b1 As Integer = 1 To tempcol
                        fs.Append("<td width=""" & CType(Int(100 / intColWide), String) & "%""></td>")
                        fs.Append("<td bgcolor=""black"" width=""1px""></td>")
                    Next
                End If

                ' Closes the last grid row if it was not already closed by a full count.
                If colcounter <> 0 Then
                    fs.Append("</tr>" & vbCrLf)
                    fs.Append(vbCrLf)
                End If

            End If

            ' Count line in the form "shown of total entries". The shown figure is the collection
            ' count, or 0 for an empty book. The total is the whole book count, or intByCat when a
            ' category is selected; for example, "12 of 40 entries." Notes follow when private,
            ' out-of-area or blocked callers are hidden.
            fs.Append(HTML_StartRow())
            fs.Append("<td colspan=""" & CType(intColWide + intColWide + 1, String) & """ class=""tablecolumn"">")
            If intRC = 0 Then
                fs.Append("0")
            Else
                fs.Append(SortCol.Count.ToString)
            End If
            fs.Append(" of ")
            If SelCatList = "" Then
                fs.Append(ghsp.ADRCount.ToString)
            Else
                fs.Append(intByCat.ToString)
            End If
            fs.Append(" entries.")
            If hidePrivOOA = 1 Then
                fs.Append("<br/>* Private and Out of Area Entries are hidden.")
            End If
            If hideBlocked = 1 Then
                fs.Append("<br/>* Blocked Callers are hidden.")
            End If
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)

            ' Footer row with Add New and Address Book Options, each in its own form so the posted
            ' button name tells the page which action was asked for.
            fs.Append(HTML_StartRow())
            fs.Append("<td colspan=""" & CType(intColWide + intColWide + 1, String) & """>")
            fs.Append("<table width=""100%"">")
            fs.Append(HTML_StartRow())
            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
            fs.Append(""">")
            fs.Append("<td><input type=""submit"" class=""formbutton"" name=""addnew"" value=""Add New""></td>")
            fs.Append(AddHidden("ref_page", "hspw"))
            fs.Append("</form>")

            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
            If intHeadStyle = 1 Then fs.Append("&headstyle=1")
            fs.Append(""">")
            fs.Append("<td align=""right"">")
            fs.Append("<input type=""submit"" value=""Address Book Options"" class=""formbutton"" name=""editoptions"">")
            fs.Append("</td>")
            fs.Append(AddHidden("ref_page", "hspw"))
            fs.Append("</form>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)
            fs.Append("</table>")
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)

            ' Closes the nested table, the right-hand cell and the outer row opened at the start.
            fs.Append("</table>")
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)
        Catch ex As Exception
            WriteMon("Error", "Exception generating full, address card output for the address book: " & ex.Message)
        End Try
    End Sub

End Module
