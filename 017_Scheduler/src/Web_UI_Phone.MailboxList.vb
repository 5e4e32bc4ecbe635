' Builds parts of the phone web UI: a phonebook contact created from a free-text name and a
' number, an HTML form listing the mailboxes, and an HTML text encoder. The mailbox form is
' rendered only when the security level for "page_vboxadmin" is nonzero; otherwise a notice table
' naming the current user is returned. The encoder uses the web library's HtmlEncode on
' non-PocketPC builds and a chain of string replacements on PocketPC builds.
#If Not PocketPC Then
Imports System.Web
#End If
Imports Scheduler.Classes
Partial Module Web_UI_Phone

    ' Public intHeadStyle As Short ' declared in Web_UI_Phone.vb
    ' Public strUserName As String ' declared in Web_UI_Phone.vb


    Private Function addphonebook(ByRef strName As String, ByRef strNumb As String, Optional bReverse As Boolean = False) As Integer
        Dim objNewContact As clsContact
        Dim arr() As String
        Dim iPtr As Short
        Dim SearchName As String = ""

        On Error Resume Next

        ' -1 is returned only if the final read of the new contact's Ref fails; under Resume Next,
        ' earlier failures do not stop the function.
        addphonebook = -1

        objNewContact = ghsp.ADRNew()
        objNewContact.home_phone = Trim(strNumb)
        SearchName = strName.Trim

        ' The first space-separated word becomes the last name, or the first name when bReverse is
        ' set. For example, "Smith John Paul" gives Last="Smith" and First="John Paul".
        arr = Strings.Split(SearchName.Trim, " ")
        If arr(0) Is Nothing Then arr(0) = ""
        If bReverse Then
            objNewContact.First = arr(0)
        Else
            objNewContact.Last = arr(0)
        End If
        If UBound(arr) > 0 Then
            ' iPtr is the length of the first word, so the Mid call takes everything after it. For
            ' "Smith John", iPtr=5, and Mid(…, 6) gives " John", which is trimmed to "John".
            iPtr = Len(arr(0))
            If Len(SearchName) > iPtr Then
                If bReverse Then
                    objNewContact.Last = Trim(Mid(SearchName, iPtr + 1))
                Else
                    objNewContact.First = Trim(Mid(SearchName, iPtr + 1))
                End If
            End If
        End If
        ' The contact is saved before ConfigChange is called on the phone app.
        ghsp.ADRSave()
        gPhoneApp.ConfigChange()
        addphonebook = objNewContact.Ref
    End Function
    Private Function ListVBox() As String
        Dim arr As New SortedList
        Dim ptr As Integer
        Dim cnt As Integer
        Dim mb As clsMailbox
        Dim Security As Integer

        On Error Resume Next

        ' strUserName is a module-level field, so this assignment is visible outside this
        ' function.
        strUserName = gCurrentUserObj.username

        ' A security level of 0 means no access. In that case only the notice is returned and no
        ' form is built.
        Security = GetPageSecurity("page_vboxadmin")
        Dim out As New clsString
        If Security = 0 Then
            out.Add(vbCrLf)
            out.Add("<table>")
            out.Add("<tr class=""tableheader"">")
            out.Add("<td>Security Check</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
            out.Add("<tr class=""tablerowodd"">")
            out.Add("<td>You (" & HtmlText(strUserName) & ") do not have access to this page.<br>Contact your system administrator if you should have access to this page.</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
            out.Add("</table>")
            out.Add(vbCrLf)
            Return out.value
        End If

        ' Keying a SortedList by username makes the rows come out in sorted order. Adding a
        ' duplicate username throws, Resume Next swallows the error, and only the first mailbox
        ' with that name is listed.
        For Each mb In PhoneApp.MailBoxes
            arr.Add(mb.username, mb)
        Next

        ' This count decides between the full table and the "No Mailboxes" row. The rows
        ' themselves come from PhoneApp.MailBoxes, not from this count.
        ptr = ghsp.MBCount
        out.Add(vbCrLf)
        out.Add("<form method=""post"" action=""/hspw")
        ' The headstyle=1 query is carried into the post so the same header style is kept after
        ' submit.
        If intHeadStyle = 1 Then
            out.Add("?headstyle=1")
        End If
        out.Add(""">")
        out.Add(HTML_StartTable)
        out.Add(vbCrLf)
        out.Add(HTML_StartRow)
        out.Add(HTML_StartCell("tableheader", 4))
        out.Add("Mailboxes")
        out.Add("</td>")
        out.Add("</tr>" & vbCrLf)
        out.Add(vbCrLf)

        If ptr > 0 Then
            ' List those that we have
            out.Add(HTML_StartRow)
            out.Add(HTML_StartCell("tablecolumn"))
            out.Add("Select")
            out.Add("</td>")
            out.Add(HTML_StartCell("tablecolumn"))
            out.Add("Number")
            out.Add("</td>")
            out.Add(HTML_StartCell("tablecolumn"))
            out.Add("Mailbox Name")
            out.Add("</td>")
            out.Add(HTML_StartCell("tablecolumn"))
            out.Add("Default")
            out.Add("</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
            For cnt = 0 To arr.Count - 1
                mb = arr.GetByIndex(cnt)
                out.Add(HTML_StartRow)
                out.Add(HTML_StartCell("tablecell"))
                ' Each radio button shares the name "vbox", so the Edit button submits the one
                ' selected username.
                out.Add("<input class=""formradio"" type=""radio"" value=""" & HtmlText(mb.username) & """ name=""vbox"">")
                out.Add("</td>")
                out.Add(HTML_StartCell("tablecell", , HTML_Align.CENTER))
                out.Add(mb.Number.ToString)
                out.Add("</td>")
                out.Add(HTML_StartCell("tablecell"))
                out.Add(HtmlText(mb.username))
                out.Add("</td>")
                out.Add(HTML_StartCell("tablecell", , HTML_Align.LEFT))
                ' The attribute bit with value 8 is what fills the Default column for a mailbox.
                If (mb.attributes And 8) = 8 Then
                    out.Add("<------")
                Else
                    out.Add("&nbsp;")
                End If
                out.Add("</td>")
                out.Add("</tr>" & vbCrLf)
                out.Add(vbCrLf)
            Next
            out.Add(HTML_StartRow)
            ' Spans of 1 and 3 add up to the 4 columns of the header row.
            out.Add(HTML_StartCell(, 1))
            out.Add(FormButton("editvbox", "Edit"))
            out.Add("</td>")
            out.Add(HTML_StartCell(, 3))
            out.Add(FormButton("addvbox", "Add"))
            out.Add("</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
        Else
            ' No mailboxes found, ask to add
            out.Add(HTML_StartRow)
            out.Add(HTML_StartCell("tablerowodd", 4))
            out.Add("No Mailboxes")
            out.Add("</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
            out.Add(HTML_StartRow)
            out.Add(HTML_StartCell(, 4))
            out.Add(FormButton("addvbox", "Add"))
            out.Add("</td>")
            out.Add("</tr>" & vbCrLf)
            out.Add(vbCrLf)
        End If
        out.Add("</table>")
        ' The hidden ref_page field posts back the value "hspw" with the form.
        out.Add(AddHidden("ref_page", "hspw"))
        out.Add("</form>")
        out.Add(vbCrLf)

        Return out.value
    End Function

    Private Function HtmlText(ByVal s As String) As String
#If Not PocketPC Then
        Return HttpUtility.HtmlEncode(s)
#Else
        ' On PocketPC, Nothing becomes an empty string. "&" is replaced first so the entities
        ' added afterwards are not encoded a second time.
        If s Is Nothing Then Return ""
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
#End If
    End Function

End Module
