Imports System.Web
Imports Scheduler.Classes
Imports HomeSeerAPI

Partial Module Web_UI_Phone

    'Purpose: Generates the output to be displayed on the Phonebook webpage when it is in single-line display mode
    '         (sorted by marked fields)
    Private Sub Phonebook_SingleLineDisplay(ByRef fs As System.Text.StringBuilder, ByRef strSelLetter As String, ByRef intRC As Integer, _
                                    ByRef SF As clsSortFields, ByRef SortColumn As String, _
                                    ByRef arrCatList() As Object, ByRef SelCatList As String, _
                                    ByRef SortCol As MySortedContactsWDupes, ByRef intSortDirection As Int16)
        If fs Is Nothing Then Exit Sub
        If strSelLetter Is Nothing Then strSelLetter = ""
        ' With no StringBuilder, sort field or category array, nothing is written. The other
        ' arguments are replaced with empty defaults instead.
        If SF Is Nothing Then Exit Sub
        If SortColumn Is Nothing Then SortColumn = ""
        If arrCatList Is Nothing Then Exit Sub
        If SelCatList Is Nothing Then SelCatList = ""
        ' SF and SortCol are passed ByRef, so the caller sees the new empty list here and, after
        ' the loops, the last SSFields item left in SF.
        If SortCol Is Nothing Then SortCol = New MySortedContactsWDupes

        'Local variables for subroutine
        Dim strfield As String = ""
        Dim intMarked As Integer
        Dim intSortCount As Integer
        Dim lngStart As Integer
        Dim lngEnd As Integer
        Dim lngIncrement As Integer
        Dim ct As clsContact = Nothing

        ' Whatever was appended to fs before an exception stays in it, so the page can receive
        ' partial markup.
        Try        'An unexpected error will ignore this bit of output and write the exception data to the Log

            'Display the letter search line
            fs.Append("<tr valign=""top"">")

            'Put the Letter Searches into their own cell
            fs.Append("<td rowspan=""2"">")    'Note the rowspan keeps the letters on the left while the categories can wrap
            ' The letter cell spans two rows so the letters stay on the left while the category
            ' search wraps beside them.
            fs.Append(LetterColumn(strSelLetter))
            fs.Append("</td>")

            'Add the category search into the same cell if it is included
            fs.Append("<td>")
            fs.Append("<table>")

            '***Add the category search line
            If intRC = 0 Then

                '*Display a general match of records to the letter selected in a single-line table
                fs.Append(Web_UI_Util.HTML_StartRow())

                'Add a form here to include the category dropdown box on the added row (otherwise it will add
                'a separate row just for the dropdown box).
                fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
                If intHeadStyle = 1 Then
                    fs.Append("&headstyle=1")
                End If
                fs.Append(""">")


                'Spans three columns (the Edit column, the Entry column and the Record column)
                '  Not using any strField.ToLower variables below because if the user has changed the column display name
                '  for either F/L, that is the column that we want to sort on
                fs.Append("<td colspan=""" & SSFields.Count + 2 & """>")
                fs.Append("<select name=""Sortcolumn"" class=""formdropdown"">")
                For i = 1 To SSFields.Count
                    SF = SSFields(i)
                    strfield = "sf" & SF.FieldNumber.ToString
                    ' Val turns a missing, blank or non-numeric setting into 0, so such a field
                    ' counts as unmarked. The key is the user name followed by "sf" and the field
                    ' number, so field 3 reads the key ending in "sf3".
                    intMarked = CInt(Val(Trim(GetSettingWithFile("", "Settings", strUserName & strfield, "0", PluginINI))))

                    'Only add the user-marked fields to the drop-down (so it does override the default columns)
                    If intMarked = 1 Then
                        fs.Append("<option ")
                        ' This holds the field number used as the option value, not a running
                        ' count.
                        intSortCount = SF.FieldNumber         'Fields should be stored starting with 1 like (sort1, sort2, etc)
                        ' Val reads a blank or non-numeric SortColumn as 0, the number of the first
                        ' field, instead of throwing.
                        If Val(SortColumn) = intSortCount Then     'currently selected column should appear first (as default)
                            fs.Append("selected ")
                        End If
                        fs.Append("value=""" & intSortCount.ToString & """>")
                        ' Fields labelled "Custom 1" and "Custom 2" show the user's own label
                        ' names instead.
                        Select Case SF.FieldLabel
                            Case "Custom 1"
                                fs.Append(gPhoneApp.gCustomLabel(1).Trim)
                            Case "Custom 2"
                                fs.Append(gPhoneApp.gCustomLabel(2).Trim)
                            Case Else
                                fs.Append(SF.FieldLabel)
                        End Select
                        fs.Append("</option>")
                    End If
                Next
                fs.Append("</select>")

                'Add the Category search box to the same form (just on the row under the column dropdown)
                fs.Append(SearchCriteria(arrCatList, SelCatList))

                fs.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                fs.Append("<input type=""submit"" class=""formbutton"" name=""addnew"" value=""Add New"">")
                fs.Append("</td>")        'END TABLE ROW

                ' ref_page sits inside the form so it is posted along with the Add New button.
                fs.Append(AddHidden("ref_page", "hspw"))
                fs.Append("</form>")        'End the search category form
                fs.Append("</tr>" & vbCrLf)
                fs.Append(vbCrLf)

                'No records to show
                fs.Append("<tr class=""tablerowodd"">")
                fs.Append("<td colspan=""" & SSFields.Count + 1 & """>No Address Book Entries</td>")
                fs.Append("</tr>" & vbCrLf)
                fs.Append(vbCrLf)

            Else
                '*Next display the columns to be displayed for each record

                'Add a form here to include the category dropdown box on the added row (otherwise it will add
                'a separate row just for the dropdown box).
                fs.Append(Web_UI_Util.HTML_StartRow())
                fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
                If intHeadStyle = 1 Then
                    fs.Append("&headstyle=1")
                End If
                fs.Append(""">")

                'Spans three columns (the Edit column, the Entry column and the Record column)
                '  Not using any strField.ToLower variables below because if the user has changed the column display name
                '  for either F/L, that is the column that we want to sort on
                fs.Append("<td colspan=""" & SSFields.Count + 2 & """>")
                fs.Append("<select name=""Sortcolumn"" class=""formdropdown"">")
                For i = 1 To SSFields.Count                         'SSFields the default fields set in the PhoneBookPrefs page (i.e., f/l/cp/etc)
                    SF = SSFields(i)

                    'We only want to show the categories that the user has marked by ticking the a Y in the Phonebook
                    'Preferences.  Since the default columns are stored in the SSFields collection, those fields may have been changed by the user
                    'to not be in the sort category, so we need to check to see if the field should appear in the drop down as well.
                    'Otherwise they will not be able to search on that field in single-line format.
                    strfield = "sf" & SF.FieldNumber.ToString
                    intMarked = CInt(Val(Trim(GetSettingWithFile("", "Settings", strUserName & strfield, "0", PluginINI))))

                    'Only add the user-marked fields to the drop-down (so it does override the default columns)
                    If intMarked = 1 Then
                        fs.Append("<option ")
                        intSortCount = SF.FieldNumber                 'Fields should be stored starting with 1 like (sort1, sort2, etc)
                        If Val(SortColumn) = intSortCount Then     'currently selected column should appear first (as default)
                            fs.Append("selected ")
                        End If
                        fs.Append("value=""" & intSortCount.ToString & """>")
                        Select Case SF.FieldLabel
                            Case "Custom 1"
                                fs.Append(gPhoneApp.gCustomLabel(1).Trim)
                            Case "Custom 2"
                                fs.Append(gPhoneApp.gCustomLabel(2).Trim)
                            Case Else
                                fs.Append(SF.FieldLabel)
                        End Select
                        fs.Append("</option>")
                    End If
                Next
                fs.Append("</select>")

                'Add the Category search box to the same form (just on the row under the column dropdown)
                fs.Append(SearchCriteria(arrCatList, SelCatList))
                fs.Append("&nbsp;&nbsp;&nbsp;&nbsp;")
                fs.Append("<input type=""submit"" class=""formbutton"" name=""addnew"" value=""Add New"">")
                fs.Append("</td>")        'END TABLE ROW
                fs.Append(AddHidden("ref_page", "hspw"))
                fs.Append("</form>")        'End the search category form

                fs.Append("</tr>" & vbCrLf)
                fs.Append(vbCrLf)

                'Start the displayable fields with a header row with the column names
                fs.Append("<tr class=""tablecolumn"">")
                fs.Append("<td>Edit</td>")   'First column is always Edit button)
                For intColCt = 1 To SSFields.Count                         'SSFields the default fields set in the PhoneBookPrefs page (i.e., f/l/cp/etc)
                    SF = SSFields(intColCt)

                    'We only want to show the categories that the user has marked by ticking the a Y in the Phonebook
                    'Preferences.  Since the default columns are stored in the SSFields collection, those fields may have been changed by the user
                    'to not be in the sort category, so we need to check to see if the field should appear in the drop down as well.
                    'Otherwise they will not be able to search on that field in single-line format.
                    strfield = "sf" & SF.FieldNumber
                    ' Here the setting is converted implicitly rather than through Val, so the
                    ' stored value must be numeric. Any other value throws, and the Catch then
                    ' ends the output.
                    intMarked = GetSettingWithFile("", "Settings", strUserName & strfield, "0", PluginINI)

                    'Only add the user-marked fields to the sort dropdown (user may not have selected the category
                    'for sorting)
                    If intMarked = 1 Then
                        fs.Append("<td>")
                        If SF.FieldLabel = "Custom 1" Then
                            fs.Append(gPhoneApp.gCustomLabel(1).Trim)
                        ElseIf SF.FieldLabel = "Custom 2" Then
                            fs.Append(gPhoneApp.gCustomLabel(2).Trim)
                        Else
                            fs.Append(SF.FieldLabel)
                        End If
                        fs.Append("</td>")
                    End If
                Next
                fs.Append("</tr>" & vbCrLf)
                fs.Append(vbCrLf)

                '*Sort the selected columns
                If SortCol.Count > 0 Then
                    ' A direction of 2 walks the list backwards from the last index down to 0, and
                    ' any other value walks forwards. For example, with 5 contacts, 2 gives
                    ' indexes 4, 3, 2, 1, 0 and 1 gives 0 through 4.
                    If intSortDirection = 2 Then
                        lngStart = SortCol.CountMinusOne
                        lngEnd = 0
                        lngIncrement = -1
                    Else                                         '1=Ascending (lowest value first, smallest to largest)
                        lngStart = 0
                        lngEnd = SortCol.CountMinusOne
                        lngIncrement = 1
                    End If

                    'Next repeat for each record in the group until all records are displayed


                    'Need to write out a Key,value list that will sort on the Key value so the Values will be sorted to the same order
                    '  Follow pattern used for displaying calendar events

                    'Write the Value (and field label) to be displayed for each field and repeat
                    '  for each record in the group until the group is displayed in a table format.
                    For JJ As Integer = lngStart To lngEnd Step lngIncrement
                        ' Indexes run from 0 to CountMinusOne, so GetByIndex is read as
                        ' zero-based.
                        ct = SortCol.GetByIndex(JJ)
                        ' A missing contact is skipped without writing a row.
                        If ct Is Nothing Then Continue For

                        fs.Append("<tr class=""" & "tablecell" & """>")

                        'FIRST COLUMN
                        'Add the button to edit/view the selected record (overrides going into Edit Mode directly)
                        fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
                        If intHeadStyle = 1 Then
                            fs.Append("&headstyle=1")
                        End If
                        fs.Append(""">")
                        fs.Append("<td width=""1px;""><input type=""radio"" name=""editOne"" onclick=""submit()""></td>")
                        ' The contact's Ref identifies which record the edit page opens.
                        fs.Append(AddHidden("editid", ct.Ref.ToString))
                        fs.Append(AddHidden("ref_page", "hspw"))
                        fs.Append("</form>")


                        'NEXT COLUMN WILL CONTAIN SORT COLUMN CHOICE
                        'Display the selected sort column only for each record
                        '*These columns will be set by the user in the Preferences

                        For intColCt = 1 To SSFields.Count
                            SF = SSFields(intColCt)            'Since these strings are passed by reference, they are reused for each loop
                            strfield = "sf" & SF.FieldNumber.ToString

                            'Only write out those fields that have been marked in the Preferences as wanted
                            intMarked = GetSettingWithFile("", "Settings", strUserName & strfield, "0", PluginINI)
                            If intMarked = 1 Then                                ' If the field is marked for display -->
                                ' The class is "header_" plus the encoded category, so a category
                                ' of Family gives the class header_Family and lets the stylesheet
                                ' colour names by category.
                                If SF.FieldName.ToLower = "first" Or SF.FieldName.ToLower = "last" Then
                                    'Make the Name column stand out (default to F/L)
                                    fs.Append("<td class=""" & "header_" & HttpUtility.HtmlEncode(ct.cid_group_category) & """>")
                                Else
                                    fs.Append("<td>")                               'Start the table cell
                                End If

                                'Display the field if it has been selected (marked) by the user in the Preferences screen
                                '*Don't display a term twice.  If the user selected "f/l/cp" for columns, we only want to
                                'display them once.  There is a default set but by checking to see if the term has already been
                                'displayed, it provides for user defaults getting out of step with the displayed entries
                                'One strawman on this is the user may not like too much padding at the end of the last column w/text

                                'Always display F/L if that is what is selected as a primary sort column, even if it is dups(?)
                                If InStr(SF.FieldName.ToLower, "flags") > 0 Then
                                    Select Case SF.FieldName.ToLower
                                        Case "cidflags2"
                                            If (ct.cidflags And 2) = 2 Then fs.Append("Yes")
                                        Case "cidflags1"
                                            If (ct.cidflags And 1) = 1 Then fs.Append("Yes")
                                        Case "cidflags8"
                                            If (ct.cidflags And 8) = 8 Then fs.Append("Custom")
                                        Case "flags1"
                                            If (ct.flags And 1) = 1 Then fs.Append("Yes")
                                        Case "flags2"
                                            If (ct.flags And 2) = 2 Then fs.Append("Yes")
                                    End Select
                                Else
                                    Select Case SF.FieldName.ToLower
                                        ' Contact values are HTML-encoded because they are written
                                        ' straight into the page markup.
                                        Case "first" : fs.Append(HttpUtility.HtmlEncode(ct.First))
                                        Case "last" : fs.Append(HttpUtility.HtmlEncode(ct.Last))                                'Name for search
                                        Case "company_name" : fs.Append(HttpUtility.HtmlEncode(ct.company_name))
                                        Case "home_phone" : fs.Append(HttpUtility.HtmlEncode(ct.home_phone))               'CID phone number(s)
                                        Case "home_phone_2" : fs.Append(HttpUtility.HtmlEncode(ct.home_phone_2))
                                        Case "business_phone" : fs.Append(HttpUtility.HtmlEncode(ct.business_phone))
                                        Case "business_phone_2" : fs.Append(HttpUtility.HtmlEncode(ct.business_phone_2))
                                        Case "cell_phone" : fs.Append(HttpUtility.HtmlEncode(ct.cell_phone))
                                        Case "cell_phone_2" : fs.Append(HttpUtility.HtmlEncode(ct.cell_phone_2))
                                        Case "fax_home" : fs.Append(HttpUtility.HtmlEncode(ct.fax_home))
                                        Case "fax_work" : fs.Append(HttpUtility.HtmlEncode(ct.fax_work))
                                        Case "cid_group_category" : fs.Append(HttpUtility.HtmlEncode(ct.cid_group_category))
                                        Case "cid_name" : fs.Append(HttpUtility.HtmlEncode(ct.cid_name))                        'CallerID name override
                                        Case "custom1" : fs.Append(HttpUtility.HtmlEncode(ct.custom1))
                                        Case "custom2" : fs.Append(HttpUtility.HtmlEncode(ct.custom2))
                                        ' LastCalled goes through FormatLastCalled instead of
                                        ' HtmlEncode.
                                        Case "lastcalled" : fs.Append(FormatLastCalled(ct.LastCalled))
                                        Case "email_address" : fs.Append(HttpUtility.HtmlEncode(ct.email_address))
                                        Case "email_address_2" : fs.Append(HttpUtility.HtmlEncode(ct.email_address_2))
                                        Case "email_address_3" : fs.Append(HttpUtility.HtmlEncode(ct.email_address_3))
                                        Case "business_city" : fs.Append(HttpUtility.HtmlEncode(ct.business_city))
                                        Case "home_city" : fs.Append(HttpUtility.HtmlEncode(ct.home_city))                                   'Home City
                                        Case "business_state_province" : fs.Append(HttpUtility.HtmlEncode(ct.business_state_province))           'Business State/Province
                                        Case "home_state_province" : fs.Append(HttpUtility.HtmlEncode(ct.home_state_province))
                                        Case "business_postal_code" : fs.Append(HttpUtility.HtmlEncode(ct.business_postal_code))              'Business Postal Code (Zip)
                                        Case "home_postal_code" : fs.Append(HttpUtility.HtmlEncode(ct.home_postal_code))
                                        Case "misc1" : fs.Append(HttpUtility.HtmlEncode(ct.Misc1))                      'Miscellaneous fields
                                        Case "misc2" : fs.Append(HttpUtility.HtmlEncode(ct.Misc2))
                                        Case "misc3" : fs.Append(HttpUtility.HtmlEncode(ct.Misc3))
                                        Case "misc4" : fs.Append(HttpUtility.HtmlEncode(ct.Misc4))
                                        Case "misc5" : fs.Append(HttpUtility.HtmlEncode(ct.Misc5))                      'Miscellaneous fields
                                        Case "misc6" : fs.Append(HttpUtility.HtmlEncode(ct.Misc6))
                                    End Select
                                End If
                                fs.Append("</td>")
                            End If                              'End if field is marked
                        Next
                        fs.Append("</tr>" & vbCrLf)
                        fs.Append(vbCrLf)
                    Next
                End If
            End If

            'End the first row with the Add New button
            fs.Append(Web_UI_Util.HTML_StartRow())

            ' The span counts every field in SSFields, not only the marked ones.
            fs.Append("<td colspan=""" & SSFields.Count + 2 & """>")   'Blank for the Checkbox Column + Name column
            fs.Append("<table width=""100%"">")

            fs.Append(Web_UI_Util.HTML_StartRow())
            fs.Append("<form method=""post"" action=""/hspw?page=phonebook")
            If intHeadStyle = 1 Then
                fs.Append("&headstyle=1")
            End If
            fs.Append(""">")
            fs.Append("<td><input type=""submit"" class=""formbutton"" name=""addnew"" value=""Add New""></td>")
            fs.Append("<td align=""right""><input type=""submit"" class=""formbutton"" name=""modifyfields"" value=""Select Columns""></td>")
            fs.Append(AddHidden("ref_page", "hspw"))
            fs.Append("</form>")        'End the Add New form
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)
            fs.Append("</table>")        'End the row that contains the Add New button
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)
            fs.Append(vbCrLf)

            fs.Append("</table>")
            fs.Append("</td>")
            fs.Append("</tr>" & vbCrLf)        'Ends the whole Row (letters, search category and search results)
            fs.Append(vbCrLf)

        Catch ex As Exception
            ' Only the exception message is logged, and the caller still receives whatever fs
            ' already holds.
            WriteMon("Error", "Exception generating single-line display output for the Address book: " & ex.Message)
        End Try
    End Sub

End Module
