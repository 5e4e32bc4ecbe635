' Builds the HTML for the web server customization section of the configuration page and returns
' it as one string. GetConfPage_Website first decides whether to reload the T-prefixed working
' values through GetConfTempValues. It then reads those module-level values to preselect each text
' box and drop-down made by the shared HTML_StartCell, FormTextBox, FormDropDown and FormButton
' helpers. The output is two tables: first the page, custom page, column and location settings,
' then a grid of Yes/No drop-downs with one per bit of the TwsShowLink mask. Row classes alternate
' through lcur_class, which is flipped between 0 and 1 before most rows.
Option Strict Off
Option Explicit On
Imports System.Text

Partial Module Web_UI_Config


#Region "Configuration Page Website"
    ''' <summary>
    ''' Returns the finished markup as a string; pagetype is only handed on to GetConfTempValues and
    ''' is not read or assigned anywhere else here.
    ''' </summary>
    Friend Function GetConfPage_Website(ByRef pagetype As Short) As String

        'this function returns a table containing all the URL/home page settings
        Dim sBuild As New System.Text.StringBuilder
        Dim iCntr As Integer
        ' Index into ItemPos for the current navigation location; it stays 0, which is Top, when
        ' TwsNavigationLoc matches none of the four cases in the Select Case.
        Dim bytColors As Integer
        Dim f As Integer
        Dim i As Integer
        ' Toggled with Xor 1 between 0 and 1, so trclass alternates between its first two entries
        ' from one row group to the next.
        Dim lcur_class As Integer = 0
        ' Shared Yes/No list: index 0 is Yes and index 1 is No, which is why most boolean settings
        ' below map their true case to 0.
        Dim YN(1) As pair
        YN(0).Name = "Yes"
        YN(0).Value = "YES"
        YN(1).Name = "No"
        YN(1).Value = "NO"
        ' Entry order must match the numbers chosen for bytColors in the Select Case below,
        ' because bytColors is passed as the preselected position in this list.
        Dim ItemPos(3) As pair
        ItemPos(0).Name = "Top"
        ItemPos(0).Value = "Top"
        ItemPos(1).Name = "Bottom"
        ItemPos(1).Value = "Bottom"
        ItemPos(2).Name = "Both"
        ItemPos(2).Value = "Both"
        ItemPos(3).Name = "None"
        ItemPos(3).Value = "None"
        ' The value True is paired with AND, so a true TbUseLocDrillDown preselects index 0.
        Dim AndOr(1) As pair
        AndOr(0).Name = "Location 1 AND Location 2"
        AndOr(0).Value = "True"
        AndOr(1).Name = "Location 1 OR Location 2"
        AndOr(1).Value = "False"
        ' Only the values are set here; the display names are filled in later, and only when
        ' Location 2 is in use, which is the only place this list is shown.
        Dim TypPairs(1) As pair
        TypPairs(0).Value = "True"
        TypPairs(1).Value = "False"
        ' From here on a failing statement is skipped instead of raised, so an error in one helper
        ' leaves that piece out and the rest of the page is still built.
        On Error Resume Next
        ' When settings have changed but are not yet saved, the working values are left as they
        ' are, so the form shows the pending edits; otherwise GetConfTempValues loads them first.
        If bChanged And Not bConfigSaved Then

        Else
            GetConfTempValues(pagetype)
        End If
        ' Trim and LCase make the match ignore case and surrounding spaces, so " Bottom" gives 1.
        Select Case LCase(Trim(TwsNavigationLoc))
            Case "top"
                bytColors = 0
            Case "bottom"
                bytColors = 1
            Case "both"
                bytColors = 2
            Case "none"
                bytColors = 3
        End Select
        sBuild.Append(HTML_StartTable(0, 1, 100))
        sBuild.Append("<tr>")
        ' Header cells use the fixed tableheader class and leave lcur_class alone.
        sBuild.Append(HTML_StartCell("tableheader", 16, 3, False, 0))
        sBuild.Append("Web Server Site Customization Settings")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        sBuild.Append("<tr>")
        ' Both cells in a row use the same class, because lcur_class only flips between rows.
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 8, 3, False, 0))
        sBuild.Append(FormTextBox("Device Status Page Title", "wsPageTitle", TwsPageTitle, 40))
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 8, 3, False, 0))
        ' The count passed with each list equals its number of entries, here 4 for ItemPos, and
        ' bytColors picks the entry shown first.
        sBuild.Append(FormDropDown("Navigation Links Location", "wsNavigationLoc", ItemPos, 4, bytColors, False, False))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        ' Builds four rows, one per custom page, reading TwsCustomPage and TwsCustomLink at
        ' indexes 1 to 4; the field names run from wsCustomPage1 and wsCustomLink1 to
        ' wsCustomPage4 and wsCustomLink4.
        For iCntr = 1 To 4
            sBuild.Append("<tr>")
            sBuild.Append(HTML_StartCell(trclass(lcur_class), 8, 3, False, 0))
            sBuild.Append(FormTextBox("Custom Web Page " & iCntr & " Title", "wsCustomPage" & iCntr, TwsCustomPage(iCntr), 40))
            sBuild.Append("</td>")
            sBuild.Append(HTML_StartCell(trclass(lcur_class), 8, 3, False, 0))
            sBuild.Append(FormTextBox("Custom Web Page " & iCntr & " URL/Link", "wsCustomLink" & iCntr, TwsCustomLink(iCntr), 40))
            sBuild.Append("</td>")
            sBuild.Append("</tr>" & vbCrLf)
        Next iCntr
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Use Custom Page 1 as Home Page:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        ' A true TwsStartWithCustom preselects Yes and a false one preselects No.
        sBuild.Append(FormDropDown("", "wsStartWithCustom", YN, 2, CInt(IIf(TwsStartWithCustom, 0, 1)), False, False))
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 1, False, 0))
        sBuild.Append("Require a Password for Custom Page 1:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 2, False, 0))
        ' Here a stored 1 maps to index 1, so 1 shows No and any other value shows Yes, the
        ' reverse of the column options below.
        sBuild.Append(FormDropDown("", "wsCustomNoPassword", YN, 2, CInt(IIf(TwsCustomNoPassword = 1, 1, 0)), False, False))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Set Title Page and Body_Onload to Defaults:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        ' Only the button markup is produced here; nothing in this function performs the reset.
        sBuild.Append(FormButton("wsCustomDefault", "Reset", "Reset", "", "formbutton", True, -1))
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 1, False, 0))
        sBuild.Append("Show Last Change Column:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 2, False, 0))
        ' Stored as a number: exactly 1 shows Yes and any other value shows No; wsShowType and
        ' wsShowCode follow the same rule.
        sBuild.Append(FormDropDown("", "wsShowLastChange", YN, 2, CInt(IIf(TwsShowLastChange = 1, 0, 1)), False, False))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Show Device Type Column:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append(FormDropDown("", "wsShowType", YN, 2, CInt(IIf(TwsShowType = 1, 0, 1)), False, False))
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 1, False, 0))
        sBuild.Append("Show Device Address Column:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 2, False, 0))
        sBuild.Append(FormDropDown("", "wsShowCode", YN, 2, CInt(IIf(TwsShowCode = 1, 0, 1)), False, False))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Show ""Last Ran"" Date & Time on Events Page:")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        ' TwsShowEVLR is tested as a boolean, so any true value preselects Yes.
        sBuild.Append(FormDropDown("", "wsShowEVLR", YN, 2, CInt(IIf(TwsShowEVLR, 0, 1)), False, False))
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 1, False, 0))
        'insert a spacer in the line
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 4, 2, False, 0))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        ' The label row and the text box row below share one class because lcur_class is not
        ' flipped between them.
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 3, False, 0))
        sBuild.Append("Functions To Call with Body Onload&nbsp;(Put script code in meta.htm):")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 3, False, 0))
        sBuild.Append(FormTextBox("", "wsBodyOnload", TwsBodyOnload, 100))
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)

        'Location Display Option Section
        sBuild.Append("<tr>")
        ' Section headers use the fixed tablecolumn class and do not flip lcur_class.
        sBuild.Append(HTML_StartCell("tablecolumn", 16, 3, False, 0))
        sBuild.Append("Device Location Display Options")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)

        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Location 1 Field Label (20 chars max):")
        sBuild.Append("</td>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), CONF_POWERFAIL, 2, False, 0))
        sBuild.Append(FormTextBox("", "TgLocLabel", TgLocLabel, 20))
        sBuild.Append("</td>")

        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
        sBuild.Append("Location 2 Field Label (20 chars max):")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 3, 2, False, 0))

        ' bUseLocation2 decides whether the Location 2 label can be edited, while the drop-down in
        ' the same row reads TbUseLocation2, so the two are shown independently.
        If bUseLocation2 = True Then
            sBuild.Append(FormTextBox("", "TgLocLabel2", TgLocLabel2, 20))
        Else
            sBuild.Append("<i>Not Displayed</i>")
        End If
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 2, False, 0))
        sBuild.Append("Use Location 2:")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 5, 2, False, 0))
        sBuild.Append(FormDropDown("", "TbUseLocation2", YN, 2, CInt(IIf(TbUseLocation2, 0, 1)), False, False))

        sBuild.Append("</td>")

        sBuild.Append("</tr>" & vbCrLf)

        ' The display order and AND/OR rows, with their spacer rows, are added only when
        ' bUseLocation2 is true; otherwise the first table ends after the Use Location 2 row.
        If bUseLocation2 = True Then
            lcur_class = lcur_class Xor 1
            sBuild.Append("<tr>")

            sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 1, False, 0))
            sBuild.Append("On the device status page, display this field first:")
            sBuild.Append("</td>")

            sBuild.Append(HTML_StartCell(trclass(lcur_class), CONF_POWERFAIL, 2, False, 0))
            ' These names complete the TypPairs values set earlier, so a true TbLocationFirst
            ' preselects location 1 and a false one preselects location 2.
            TypPairs(0).Name = "location 1"
            TypPairs(1).Name = "location 2"

            sBuild.Append(FormDropDown("", "TbLocationFirst", TypPairs, 2, CInt(IIf((TbLocationFirst) = True, 0, 1)), False, False))

            sBuild.Append("</td>")
            sBuild.Append("</tr>" & vbCrLf)
            ' The spacer, description and AND/OR rows that follow all share this one class.
            lcur_class = lcur_class Xor 1
            sBuild.Append("<tr>")
            sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 0, False, 0))
            sBuild.Append("&nbsp;")
            sBuild.Append("</td>")
            sBuild.Append("</tr>" & vbCrLf)
            sBuild.Append("<tr>")
            sBuild.Append(HTML_StartCell(trclass(lcur_class), 6, 2, False, 0))
            sBuild.Append("List selections using Location 1 and Location 2 may be performed in <b>'OR'</b> or <b>'AND'</b>")
            sBuild.Append(" mode. In <b>'OR'</b> mode, the list selection is based on Location 1 <b>OR</b> Location 2. ")
            sBuild.Append("In <b>AND</b> mode, the list selection is based on Location 1 <b>AND</b> Location 2.")
            sBuild.Append("</td>")

            sBuild.Append(HTML_StartCell(trclass(lcur_class), CONF_POWERFAIL, 2, False, 0))
            ' A true TbUseLocDrillDown preselects the AND entry and a false one preselects the OR
            ' entry.
            sBuild.Append(FormDropDown("", "TbUseLocDrillDown", AndOr, 2, CInt(IIf((TbUseLocDrillDown) = True, 0, 1)), False, False))

            sBuild.Append("</td>")
            sBuild.Append("</tr>" & vbCrLf)
            sBuild.Append("<tr>")
            sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 0, False, 0))
            sBuild.Append("&nbsp;")
            sBuild.Append("</td>")
            sBuild.Append("</tr>" & vbCrLf)
        End If

        ' Closes the first table before the link grid opens a second one.
        sBuild.Append("</table>" & vbCrLf)

        'configure the Navigation links to display

        sBuild.Append(HTML_StartTable(0, 1, 100))
        ' Each label row in this table is followed by a row of eight drop-downs, one per bit of
        ' TwsShowLink, in the same column order as the labels.
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell("tablecolumn", 16, 3, False, 0))
        sBuild.Append("Navigation Links to Show")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1

        sBuild.Append("<tr>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Home")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Status")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Events")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Log")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Control Panel&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Voice Reminders Setup&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("TV Timer&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Setup&sup1;")
        sBuild.Append("</td>")

        sBuild.Append("</tr>" & vbCrLf)
        sBuild.Append("<tr>")
        ' Bits 0 to 7 follow the label order; for example, TwsShowLink = 5 sets bits 0 and 2, so
        ' Home and Events show Yes and the other six show No.
        For f = 0 To 7
            ' 2 ^ f yields a Double that Option Strict Off converts to Integer; f = 3 gives 8. The
            ' highest f used is 23, which is well inside Integer range.
            i = 2 ^ f

            sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))

            ' Field names carry the bit value, not the bit index, so bit 3 becomes wsShowLink8,
            ' and a set bit preselects Yes.
            sBuild.Append(FormDropDown("", "wsShowLink" & i, YN, 2, CInt(IIf((TwsShowLink And i) > 0, 0, 1)), False, False))
            sBuild.Append("</td>")

        Next f

        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Help&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Logout")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("E-Mail")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Infrared Signals&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("BravoBex Phone")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Updater&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("About&sup1;")
        sBuild.Append("</td>")

        sBuild.Append("</tr>" & vbCrLf)

        sBuild.Append("<tr>")

        ' Bits 8 to 15 line up under the labels from Help to About; the cell for the bit whose
        ' index equals CONF_PHONE is left without a drop-down, though the cell itself is still
        ' written so the columns stay aligned.
        For f = 8 To 15
            i = 2 ^ f

            sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
            If Not f = CONF_PHONE Then
                sBuild.Append(FormDropDown("", "wsShowLink" & i, YN, 2, CInt(IIf((TwsShowLink And i) > 0, 0, 1)), False, False))
            End If
            sBuild.Append("</td>")

        Next f

        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1

        sBuild.Append("<tr>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Search&sup1;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Start")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Tools")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("Plug-Ins&sup2")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("&nbsp;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("&nbsp;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("&nbsp;")
        sBuild.Append("</td>")

        sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
        sBuild.Append("&nbsp;")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf)

        sBuild.Append("<tr>")

        ' (8 * 3) - 1 is 23, so this row covers bits 16 to 23. Only bits 16 to 19, under Search,
        ' Start, Tools and Plug-Ins, get drop-downs, and the other four cells hold a blank space
        ' to keep eight columns.
        For f = 16 To (8 * 3) - 1
            i = 2 ^ f

            sBuild.Append(HTML_StartCell(trclass(lcur_class), 2, 3, False, 0))
            If f <= 19 Then
                sBuild.Append(FormDropDown("", "wsShowLink" & i.ToString, YN, 2, CInt(IIf((TwsShowLink And i) > 0, 0, 1)), False, False))
            Else
                sBuild.Append("&nbsp;")
            End If
            sBuild.Append("</td>")

        Next f

        sBuild.Append("</tr>" & vbCrLf)
        lcur_class = lcur_class Xor 1

        ' The footnote rows explain the superscript 1 and 2 marks used on the labels above.
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 2, False, 0))
        sBuild.Append("&sup1; Indicates links that are on the Tools page and may be disabled if the Tools page link is enabled.")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf & vbCrLf)

        lcur_class = lcur_class Xor 1
        sBuild.Append("<tr>")
        sBuild.Append(HTML_StartCell(trclass(lcur_class), 16, 2, False, 0))
        sBuild.Append("&sup2; If enabled, all plug-in registered links will display on a separate page.")
        sBuild.Append("</td>")
        sBuild.Append("</tr>" & vbCrLf & vbCrLf)

        sBuild.Append("</table>" & vbCrLf)

        ' Assigning the function name sets the return value; because errors are skipped, this
        ' returns whatever markup was built even if some steps failed.
        GetConfPage_Website = sBuild.ToString


    End Function
#End Region


End Module
