' Builds the HTML for the e-mail settings configuration page and returns it as one string, a table
' whose rows hold mail checking and MAPI options, SMTP and POP server credentials, and the default
' To, From, Subject and Message. Field values come from the Tem* variables, which are refreshed
' through GetConfTempValues unless there are unsaved changes. Each posted input is named with an
' "em" prefix, and rows alternate their style through RowIndex.
Imports System.Web
Imports Scheduler.Classes

Partial Module Web_UI_Config

    Friend Function GetConfPage_Email(ByRef pagetype As Short) As String
        Dim sOut As New clsString
        Dim RowIndex As Integer = 0
        ' Two entries, at indices 0 and 1, which matches the count of 2 passed to each
        ' FormDropDown below.
        Dim Options(1) As pair

        Options(0).Name = "Yes"
        Options(0).Value = "YES"
        Options(1).Name = "No"
        Options(1).Value = "NO"

        ' From here, a runtime error in any statement is skipped, so the page still renders with
        ' whatever has been appended so far.
        On Error Resume Next

        ' The Tem* values are reloaded only when there are no pending changes or the configuration
        ' was saved. Otherwise the current, unsaved Tem* values are shown as they are.
        If bChanged And Not bConfigSaved Then
        Else
            GetConfTempValues(pagetype)
        End If

        sOut.Add(HTML_StartTable(0, 1, 100))
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sOut.Add("E-Mail Settings")
        sOut.Add("</td>")
        sOut.Add("</tr>" & vbNewLine)

        'check for mail
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 3, True, 0))
        ' The selected index is 0 ("Yes") only when TemCheckForMail is 1. Any other value, such as
        ' 0 or 2, selects index 1 ("No").
        sOut.Add("Check E-Mail:&nbsp;" & FormDropDown("", "emCheckForMail", Options, 2, IIf(TemCheckForMail = 1, 0, 1), False, False))
        sOut.Add("</td>")

        'how often?
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 3, True, 0))
        sOut.Add("&nbsp;Check every&nbsp;" & FormTextBox("", "emCheckTime", TemCheckTime, 3) & "&nbsp;minutes.")
        sOut.Add("</td>")

        'sUseMAPI  
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 3, True, 0))
        ' This uses the same mapping as the Check E-Mail drop-down, with index 0 selected only
        ' when TemUseMAPI is 1.
        sOut.Add("Use MAPI for E-Mail:&nbsp;" & FormDropDown("", "emUseMAPI", Options, 2, IIf(TemUseMAPI = 1, 0, 1), False, False))
        sOut.Add("</td>")

        sOut.Add("</tr>" & vbNewLine)

        ' This flips the row style index between 0 and 1: from 0, Abs(0 - 1) gives 1, and from 1,
        ' Abs(1 - 1) gives 0. Successive rows therefore alternate their trclass value.
        RowIndex = Math.Abs(RowIndex - 1)

        'Sending Server (SMTP)
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        ' A non-default port goes in the same field as the server name, after a colon.
        sOut.Add("Sending Server (SMTP)(for port add "":port""): ")
        sOut.Add(FormTextBox("", "emSServer", TemSServer, 20))
        sOut.Add("</td>")

        'SMTP Username
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        sOut.Add("Only enter information in the SMTP username and password fields<br>if your server requires authentication for sending email<br>")
        sOut.Add("SMTP Username: ")
        sOut.Add(FormTextBox("", "emSUsername", TemSUsername, CONF_POWERFAIL))
        sOut.Add("</td>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        sOut.Add("SMTP Password: ")
        sOut.Add(FormPasswordTextBox("", "emSPassword", TemSPassword, 8))
        sOut.Add("</td>")

        sOut.Add("</tr>" & vbNewLine)
        RowIndex = Math.Abs(RowIndex - 1)

        'Receiving (POP) Server
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        sOut.Add("Receiving Server (POP): ")
        sOut.Add(FormTextBox("", "emPServer", TemPServer, 20))
        sOut.Add("</td>")

        'Pop Username
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        ' The same POP fields double as the MAPI profile and password when MAPI is used.
        sOut.Add("POP Username<br>or MAPI Profile: ")
        sOut.Add(FormTextBox("", "emPUsername", TemPUsername, CONF_POWERFAIL))
        sOut.Add("</td>")

        'Pop Password
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 2, True, 0))
        sOut.Add("POP Password<br>or MAPI Password: ")
        sOut.Add(FormPasswordTextBox("", "emPPassword", TemPPassword, 8))
        sOut.Add("</td>")

        sOut.Add("</tr>" & vbNewLine)
        RowIndex = Math.Abs(RowIndex - 1)

        'Default To Address
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 1, True, 0))
        sOut.Add("Default ""TO"" E-Mail address:")
        sOut.Add("</td>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 4, 2, True, 0))
        sOut.Add(FormTextBox("", "emTo", TemTo, 50))
        sOut.Add("</td>")
        sOut.Add("</tr>" & vbNewLine)
        RowIndex = Math.Abs(RowIndex - 1)

        'Default From Address
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 1, True, 0))
        sOut.Add("Default ""FROM"" E-Mail address:")
        sOut.Add("</td>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 4, 2, True, 0))
        sOut.Add(FormTextBox("", "emFrom", TemFrom, 50))
        sOut.Add("</td>")
        sOut.Add("</tr>" & vbNewLine)
        RowIndex = Math.Abs(RowIndex - 1)

        'Default Subject
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 1, True, 0))
        sOut.Add("Default E-Mail Subject:")
        sOut.Add("</td>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 4, 2, True, 0))
        sOut.Add(FormTextBox("", "emSubject", TemSubject, 50))
        sOut.Add("</td>")
        sOut.Add("</tr>" & vbNewLine)
        RowIndex = Math.Abs(RowIndex - 1)

        'Message
        sOut.Add("<tr>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 2, 1, True, 0))
        sOut.Add("Default E-Mail Message:")
        sOut.Add("</td>")
        sOut.Add(HTML_StartCell(trclass(RowIndex), 4, 2, True, 0))
        sOut.Add(FormTextBox("", "emMessage", TemMessage, 50))
        sOut.Add("</td>")
        sOut.Add("</tr>" & vbNewLine)

        ' The Message row is the last one, so RowIndex is not toggled after it.
        sOut.Add("</table>" & vbNewLine)

        ' This is the complete table markup. The caller is left to embed it in a page.
        Return sOut.value

    End Function
End Module
