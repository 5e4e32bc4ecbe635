' Builds the telephone setup page as one HTML table string and returns it for the setup form that
' ModConfigSettings wraps around it. Unless unsaved edits are pending, the T-prefixed working
' values are reloaded first. The page then emits the licence status, the global message, e-mail
' and localization fields, and a modem dropdown built from gPhoneApp.gAvailableModems. When
' TModemWorkOn names a modem, the page continues with the line fields, read from TclsLineWork and
' guided by bLineConfigured. Reading the page also updates shared state: it sets Phone_Licensed,
' clears sPhoneConfigError, and can assign a free number to TclsLineWork.gLineNumber. The hidden
' stay_on_phone field lets ModConfigSettings keep this page selected on the next post.
Imports Scheduler.Phone_Interface
Imports System.Web
Imports System.Web.HttpServerUtility
Imports HomeSeerAPI
Imports Scheduler.Scheduler
Imports Scheduler.Classes
Partial Module Web_UI_Config

#Region "Telephone Interface"


    ''' <summary>
    ''' Builds the whole telephone settings page as one HTML table string. The line-specific
    ''' sections appear only when a modem is selected. The per-line options beyond name and number
    ''' appear only once that modem has a configured line.
    ''' </summary>
    Friend Function GetConfPage_Phone(ByRef pagetype As Short) As String

        ' General loop index, reused for the modem loop and the script scan. The modem playback
        ' volume dropdown also uses it as its selected index.
        Dim i As Integer
        ' After the modem loop, j holds the highest dropdown index used. Later loops reuse j as a
        ' plain counter, after the modem dropdown no longer needs that value.
        Dim j As Integer
        ' Option list for the modem dropdown. Each entry's Name is the label shown and its Value
        ' is the text posted back.
        Dim omodem() As Global_Enums.pair
        ' Selected index in the modem dropdown.
        Dim lDD_Line As Integer
        Dim txt As String
        Dim s As New clsString
        ' Holds a line found by number or by name. Several lookups below reuse it, and each one
        ' overwrites the previous result.
        Dim hspl As hspLine
        Dim ColorRow As Integer = 0
        ' IVR script choices. They are filled once and shared by the external answer script
        ' dropdown and the internal script dropdown.
        Dim opts() As Global_Enums.pair
        Dim urlmessage As String
        ' Line number that the phone application reports for a modem. A value of -1 or lower means
        ' no line uses that modem.
        Dim LineNum As Integer
        ' Shared Yes/No list. Index 0 is "Yes" and index 1 is "No", so each dropdown below selects
        ' 0 for an enabled flag and 1 for a disabled one.
        Dim opts2(1) As Global_Enums.pair
        ' The labels shown are "Yes" and "No", but the values posted back are the uppercase "YES"
        ' and "NO".
        opts2(0).Name = "Yes"
        opts2(0).Value = "YES"
        opts2(1).Name = "No"
        opts2(1).Value = "NO"
        urlmessage = ""
        ' Any statement that raises a runtime error is skipped and building continues, so a
        ' partial page is still returned rather than an exception.
        On Error Resume Next

        ' "=" binds tighter than "And", so this reads bChanged And (bConfigSaved = False). While
        ' edits are pending and unsaved, the T-prefixed working values are kept as edited.
        ' Otherwise they are reloaded through GetConfTempValues.
        If bChanged And bConfigSaved = False Then

        Else
            ' Reloads the working copies for this page type. Once a save has been made, or when
            ' nothing was changed, this discards any values that were typed but not kept.
            GetConfTempValues(pagetype)
        End If


        ' The whole page, including every section header and field row, is one table. It is closed
        ' only by the final line of the function.
        s.Add(HTML_StartTable(0, 1, 100))
        s.Add("<tr>")
        ' Section headers use the "tableheader" class in place of the alternating row class. Every
        ' later section opens with this same four-line pattern.
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("License Status")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ' ColorRow drives the alternating row style through ColorRow Mod 2. It is restarted here
        ' and before the message length rows, then only incremented.
        ColorRow = 0

        s.Add("<tr>")
        ' With ColorRow at 0, trclass(0) gives the first of the two alternating row styles. The
        ' licence cell and the link cell share it because they are in the same row.
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), CONF_POWERFAIL, 3, False, 0))
        ' Phone_Licensed is set as a side effect of drawing the page. Both a registered licence
        ' and a demo licence count as licensed; only the unregistered case clears it.
        If clsRegister.GetRegistrationStatus("hsphone.lf", False) = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED Then
            Phone_Licensed = True
            s.Add("<img border=" & Chr(34) & 0 & Chr(34) & " src=" & Chr(34) & "/images/HomeSeer/button_registered.gif" & Chr(34) & " alt=" & Chr(34) & "Registered" & Chr(34) & ">")
        Else
            ' The demo check runs only when the licence is not reported as registered.
            If clsRegister.IsDemo("hsphone.lf") Then
                s.Add("<img border=" & Chr(34) & 0 & Chr(34) & " src=" & Chr(34) & "/images/HomeSeer/button_trial.gif" & Chr(34) & " alt=" & Chr(34) & "Trial" & Chr(34) & ">")
                Phone_Licensed = True
            Else
                s.Add("<img border=" & Chr(34) & 0 & Chr(34) & " src=" & Chr(34) & "/images/HomeSeer/button_unregistered.gif" & Chr(34) & " alt=" & Chr(34) & "Unregistered" & Chr(34) & ">")
                Phone_Licensed = False
            End If
        End If
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), CONF_POWERFAIL, 3, False, 0))
        ' Links to the licence page. Licence changes are made there and not through this form.
        s.Add(AddLink("/hslf?bShowAll=True#", "Edit Licenses", Nothing, 0, 0, ""))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)


        s.Add("<tr>")
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("Message Length Settings")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)


        ColorRow = 0

        s.Add("<tr>")
        ' Each row pairs a label cell with a field cell. The two message-length settings share
        ' this one row.
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
        s.Add("Maximum message length (seconds):")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

        ' Each text box is named after its working variable without the leading T, here
        ' gMaxRecordTime for TgMaxRecordTime. Most fields below follow this pattern.
        s.Add(FormTextBox("", "gMaxRecordTime", CStr(TgMaxRecordTime), 3))
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
        s.Add("Minimum message length (seconds):")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

        s.Add(FormTextBox("", "gMinRecordTime", CStr(TgMinRecordTime), 3))
        s.Add("</td>")

        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("Email Notification Settings")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)


        ' ColorRow is moved from 0 to 1 before the first e-mail row, so the e-mail FROM row uses
        ' trclass(1) and differs in style from the message length row above it.
        ColorRow = ColorRow + 1

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("Default Email FROM Address:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 16, 2, False, 0))
        ' FROM, SUBJECT and BODY are plain 40-character text boxes, each prefilled from its
        ' working value.
        s.Add(FormTextBox("", "gEmailFrom", TgEmailFrom, 40))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ColorRow = ColorRow + 1

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, True, 0))
        s.Add("Default Email SUBJECT:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 16, 2, False, 0))
        s.Add(FormTextBox("", "gEmailSubj", TgEmailSubj, 40))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)


        ColorRow = ColorRow + 1

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("Default Email BODY:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 16, 2, False, 0))
        s.Add(FormTextBox("", "gEmailBody", TgEmailBody, 40))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("Localization and Customization Settings")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)


        ColorRow = ColorRow + 1

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("10 Digit Dialing:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 9, 2, False, 0))
        ' Tg10DigitDialing is used directly as a Boolean here. Most per-line flags below are
        ' instead compared to 1.
        s.Add(FormDropDown("", "g10DigitDialing", opts2, 2, IIf(Tg10DigitDialing, 0, 1), False, False))
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("Local Area Code:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 3, 2, False, 0))
        ' The box is sized to 3 characters; this sizes the box only.
        s.Add(FormTextBox("", "gLocalAC", TgLocalAC, 3))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("Exit Phrase:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 9, 2, False, 0))
        ' The exit phrase row keeps the same ColorRow as the row above it.
        s.Add(FormTextBox("", "gExtExitPhrase", TgExtExitPhrase, 40))
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 8, 1, False, 0))
        s.Add("</td>")

        ColorRow = ColorRow + 1
        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 1, False, 0))
        s.Add("Speaker App Instance for Message Playback: ")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 16, 2, False, 0))
        s.Add(FormTextBox("", "gMessagePlaybackHost", TgMessagePlaybackHost, 30))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ColorRow = ColorRow + 1
        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
        s.Add("Address Book Custom Labels 1 and 2:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 14, 2, False, 0))
        ' TgCustomLabel is read at indexes 1 and 2, matching the field names gCustomLabel1 and
        ' gCustomLabel2.
        s.Add(FormTextBox("", "gCustomLabel1", TgCustomLabel(1), 20))
        s.Add("&nbsp;&nbsp;")
        s.Add(FormTextBox("", "gCustomLabel2", TgCustomLabel(2), 20))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("Mailbox, Caller ID, and Phone Interface Options")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ' mailbox config link
        ColorRow = ColorRow + 1
        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 3, False, 0))
        ' The three links in this row lead to separate phone interface pages. Settings made there
        ' are not part of this form's save.
        s.Add(AddLink("/hspw?page=mailbox", "Mailbox Configuration", Nothing, 0, 0, ""))
        s.Add("</td>")

        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 8, 3, False, 0))
        s.Add(AddLink("/hspw?gotocalleridoptions=nothing", "Caller ID Display Options", Nothing, 0, 0, ""))
        s.Add("</td>")

        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 3, False, 0))
        s.Add(AddLink("/hspw?page=admin", "Additional Phone Interface Options", Nothing, 0, 0, ""))
        s.Add("</td>")

        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 2, 2, False, 0))
        s.Add("&nbsp;")

        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell("", 20, 2, True, 0))
        ' A spacer row with a rule separates the global settings from the line-specific ones.
        s.Add("<br><hr><br>")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        s.Add("<tr>")
        s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
        s.Add("Line Specific Settings")
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ColorRow = ColorRow + 1

        ' These notices are only shown while no line is being worked on. Building continues
        ' afterwards either way.
        If TLineWorkOn < 0 Then
            ' With no phone application, only the disabled notice is added here.
            If gPhoneApp Is Nothing Then
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 20, 2, False, 0))
                s.Add("The phone interface is currently disabled.")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
            Else
                ' A missing modem list gives a notice instead of a dropdown explanation. The
                ' dropdown below is still built.
                If gPhoneApp.gAvailableModems Is Nothing Then
                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 20, 2, False, 0))
                    s.Add("There are no modems detected in the system to be configured.")
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)
                End If
            End If
        End If

        ' Entry 0 is a blank placeholder, so modem i from gAvailableModems sits at index i + 1.
        ' lDD_Line stays 0, the blank entry, when TModemWorkOn matches no modem.
        ReDim omodem(0)
        lDD_Line = 0
        txt = ""
        omodem(0).Name = " "
        omodem(0).Value = " "
        ' Builds one dropdown entry per available modem. Entry i + 1 holds modem i, so the first
        ' modem appears as the second entry, after the blank.
        For i = 0 To UBound(gPhoneApp.gAvailableModems)
            ReDim Preserve omodem(i + 1)
            txt = ""
            ' A modem already bound to a line is labelled with that line's name, for example "COM3
            ' on line: Kitchen". The option value stays the bare modem name so the posted value
            ' still matches gAvailableModems.
            LineNum = gPhoneApp.GetLineNumber(gPhoneApp.gAvailableModems(i))
            ' A modem bound to no line keeps an empty suffix, so its label is just the modem name.
            If (LineNum > -1) Then
                ' The line is looked up by its number. A missing line leaves the label without the
                ' " on line:" suffix.
                hspl = gPhoneApp.GetLineRef(LineNum)
                If Not hspl Is Nothing Then
                    txt = " on line: " & hspl.gLineName
                End If
            End If
            omodem(i + 1).Name = gPhoneApp.gAvailableModems(i) & txt
            omodem(i + 1).Value = gPhoneApp.gAvailableModems(i)
            ' After the loop, j holds the last index written, which equals the number of modems
            ' listed.
            j = i + 1
            ' This exact text match against the working modem name decides which entry is
            ' preselected. For a modem list of A, B, C with B as the working modem, lDD_Line
            ' becomes 2.
            If TModemWorkOn = gPhoneApp.gAvailableModems(i) Then
                lDD_Line = i + 1
            End If
        Next
        ' The configuration error is shown once and then cleared below, so it does not reappear on
        ' the next page load.
        If Len(Trim$(sPhoneConfigError)) > 0 Then
            s.Add("<tr>")
            ' The error row uses the current ColorRow, and ColorRow is advanced only when this row
            ' is actually shown.
            s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 20, 3, False, 0))
            s.Add(HTML_StartFont("#FF0000"))
            s.Add("Line Configuration Error: " & sPhoneConfigError)
            s.Add("</font>")
            s.Add("</td>")
            s.Add("</tr>" & vbCrLf)
            ColorRow = ColorRow + 1
        End If
        sPhoneConfigError = ""

        s.Add("<tr>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), CONF_POWERFAIL, 1, False, 0))
        s.Add("Select the modem to configure or add to the system:")
        s.Add("</td>")
        s.Add(HTML_StartCell(trclass(ColorRow Mod 2), CONF_POWERFAIL, 2, False, 0))

        ' The item count passed is j + 1, the blank entry plus one per modem. For three modems j
        ' ends at 3, so four entries are listed.
        s.Add(FormDropDown("", "ModemSelected", omodem, j + 1, lDD_Line, True, False))
        ' When no conf_ button is posted, ModConfigSettings reads this field and keeps
        ' gCurrentConfPage on the phone page.
        s.Add(AddHidden("stay_on_phone", "stay_on_phone"))
        s.Add("</td>")
        s.Add("</tr>" & vbCrLf)

        ColorRow = ColorRow + 1
        ' An empty TModemWorkOn means no modem is chosen, and every line section below is skipped.
        If Len(TModemWorkOn) > 0 Then
            s.Add("<tr>")
            s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
            s.Add("Line Settings")
            s.Add("</td>")
            s.Add("</tr>" & vbCrLf)

            ' line name
            s.Add("<tr>")
            ' Line name label. The field that follows is either the saved name or a suggested
            ' name.
            s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
            s.Add("Line Name:")
            s.Add("</td>")

            ' The line number list uses index 0 for a blank entry and indexes 1 to 9 for numbers
            ' equal to their index. The array must therefore reach index 9, which requires
            ' CONF_POWERFAIL - 1 to be at least 9.
            Dim opairLN() As Global_Enums.pair
            ' Makes sure only the first free number is claimed for a new line. Without it, each
            ' later free number would overwrite the one already picked.
            Dim bAddedlin As Boolean = False
            ReDim opairLN(CONF_POWERFAIL - 1)
            opairLN(0).Name = " "
            opairLN(0).Value = " "
            ' Index of the preselected line number. It stays 0, the blank entry, until a match is
            ' found.
            Dim lddLN As Integer = 0
            For j = 1 To 9
                ' Entries 1 to 9 use the number as both label and posted value, so the index
                ' equals the line number.
                opairLN(j).Name = j.ToString
                opairLN(j).Value = j.ToString
                ' For a configured line, its own number is preselected. For a new line, the first
                ' number with no existing line is preselected and also written into
                ' TclsLineWork.gLineNumber. If 1 to 9 are all taken, the blank entry stays
                ' selected and gLineNumber is not changed.
                If bLineConfigured = True Then
                    If TclsLineWork.gLineNumber = j Then
                        lddLN = j
                    End If
                Else
                    If bAddedlin = False Then
                        ' A line number is free when looking it up returns no line.
                        hspl = gPhoneApp.GetLineRef(j)
                        If hspl Is Nothing Then
                            lddLN = j
                            bAddedlin = True
                            ' The chosen number is written into the working line here. The label
                            ' and the Delete button further down read it from
                            ' TclsLineWork.gLineNumber.
                            TclsLineWork.gLineNumber = j
                        End If
                    End If
                End If
            Next

            s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
            ' A configured line shows its saved name for editing.
            If bLineConfigured = True Then
                s.Add(FormTextBox("", "gLineName", TclsLineWork.gLineName, 15))
            Else
                hspl = gPhoneApp.GetLineRef(TclsLineWork.gLineName)
                If Not hspl Is Nothing Then
                    s.Add(FormTextBox("", "gLineName", "Line " & TclsLineWork.gLineNumber.ToString, 15))
                Else
                    s.Add(FormTextBox("", "gLineName", TclsLineWork.gLineName, 15))
                End If
            End If
            s.Add("</td>")

            s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
            s.Add("Line Number (For Script References):")
            s.Add("</td>")

            s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 1, 2, False, 0))
            ' A configured line's number is shown as plain text and cannot be changed here. Only a
            ' new line gets the number dropdown.
            If bLineConfigured = True Then
                ' Shown as text, so no gLineNumber field is posted for a configured line.
                s.Add(TclsLineWork.gLineNumber.ToString)
            Else
                s.Add(FormDropDown("", "gLineNumber", opairLN, CONF_POWERFAIL, lddLN, False, False))
            End If
            s.Add("</td>")
            ' A new line gets the Create button and nothing more. The Delete button's name carries
            ' the line number, for example "DeleteLine2", so the posted button identifies which
            ' line to remove.
            If Not bLineConfigured Then
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 3, 1, False, 0))
                ' The Add Line button is the only control in the new-line section. Every other
                ' line setting is hidden until the line exists.
                s.Add(FormButton("Add Line", "Create Line", "Create a new line using this modem.", "", "formbutton", True, -1))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
            Else
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 3, 1, False, 0))
                s.Add(FormButton("DeleteLine" & TclsLineWork.gLineNumber.ToString, "Delete Line", "Delete line " & TclsLineWork.gLineNumber.ToString, "", "formbutton", True, -1))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Modem Used: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Shown as text only. The modem is changed through the modem dropdown above, not
                ' here.
                s.Add(TclsLineWork.gModemName)
                s.Add("</td>")


                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Detail Logging: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' gDetailedLogging is used as a Boolean, while gIVRDebug and most flags below are
                ' compared to 1. Any value other than 1 therefore shows as "No".
                s.Add(FormDropDown("", "gDetailedLogging", opts2, 2, IIf(TclsLineWork.gDetailedLogging, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                ' Empty label and field cells keep the four-column layout, so the IVR logging
                ' option lines up under Detail Logging.
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Log IVR script processing: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' For example, a stored gIVRDebug of 1 selects index 0 ("Yes"); 0, or any other
                ' value, selects index 1 ("No").
                s.Add(FormDropDown("", "gIVRDebug", opts2, 2, IIf(TclsLineWork.gIVRDebug = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)

                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, False, 0))
                s.Add("Caller-ID Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                ' Ignore Modem Caller-ID
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Ignore Modem Caller-ID: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' This and the following 1/0 flags use the same mapping: a stored value equal to 1
                ' shows "Yes", and anything else shows "No".
                s.Add(FormDropDown("", "gIgnoreCallerID", opts2, 2, IIf(TclsLineWork.gIgnoreCallerID = 1, 0, 1), False, False))
                s.Add("</td>")

                'Reset Caller-ID on First Ring
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Reset Caller-ID on First Ring: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The stored flag is the negation of the label. gNoResetCID True selects index 1
                ' ("No") and False selects "Yes", which is the reverse of the other dropdowns.
                s.Add(FormDropDown("", "gNoResetCID", opts2, 2, IIf(TclsLineWork.gNoResetCID, 1, 0), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                '  Announce Caller on Each Ring
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Announce Caller on Each Ring: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Per-ring announcement flag, shown with the same 1-means-Yes mapping as the other
                ' dropdowns.
                s.Add(FormDropDown("", "gMultAnnounce", opts2, 2, IIf(TclsLineWork.gMultAnnounce = 1, 0, 1), False, False))
                s.Add("</td>")

                'Callers Not in Address Book go to voicemail
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Callers Not In The Address Book Go To Voicemail: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' When set, callers with no address book entry are sent to voicemail, as the label
                ' says. The shown value uses the same 1-means-Yes mapping.
                s.Add(FormDropDown("", "gNoMatchDump", opts2, 2, IIf(TclsLineWork.gNoMatchDump = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                ' Announce Unknown Callers
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Announce Unknown Callers: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormDropDown("", "gAnnUnknownCaller", opts2, 2, IIf(TclsLineWork.gAnnUnknownCaller = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                ' Blank cells fill the second half of the row, so the grid stays four columns
                ' wide.
                s.Add("")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add("")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                '  Display Unknown Callers in System Tray Balloons:
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Display Unknown Callers in System Tray Balloons: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormDropDown("", "gPopupUnknownCaller", opts2, 2, IIf(TclsLineWork.gPopupUnknownCaller = 1, 0, 1), False, False))
                s.Add("</td>")

                'Preceed Caller-ID Announcement with
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Preceed Caller-ID with: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Free-text field spoken before the caller-ID announcement. It is posted as
                ' gCIDAnnounceProceed.
                s.Add(FormTextBox("", "gCIDAnnounceProceed", TclsLineWork.gCIDAnnounceProceed, 30))
                s.Add("</td>")

                'Allow new callers to be added automatically to the address book
                'set auto to announce yes/no
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Automatically Add New Callers to the Address Book: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The two address book flags share a row: one for adding new callers
                ' automatically, and one for whether those new entries announce.
                s.Add(FormDropDown("", "gAutoAddCallers", opts2, 2, IIf(TclsLineWork.gAutoAddCallers = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("New Callers Added to Address Book Are Set To Announce: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormDropDown("", "gAutoAddAnnounce", opts2, 2, IIf(TclsLineWork.gAutoAddAnnounce = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)

                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("External Call Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1


                ' External Call Answering Mode Selection  ---------------------------------------------
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("External Call Answering Mode:")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

                ' Setup drop down list box
                Dim opts3() As Global_Enums.pair
                ' Answer modes are stored as 1 to 4. The list index is the mode minus 1, so mode 3
                ' selects "Answer Immediately As Internal" at index 2.
                ReDim opts3(3)
                opts3(0).Name = "Number of Rings Exceeded"
                opts3(0).Value = "1"
                opts3(1).Name = "Only Monitor for Caller-ID"
                opts3(1).Value = "2"
                opts3(2).Name = "Answer Immediately As Internal"
                opts3(2).Value = "3"
                opts3(3).Name = "Do Nothing"
                opts3(3).Value = "4"
                ' Converts the stored mode to a zero-based index. For example, a stored mode of 1
                ' selects "Number of Rings Exceeded" at index 0.
                s.Add(FormDropDown("", "gAnswerModeExternal", opts3, 4, CInt(TclsLineWork.gAnswerModeExternal) - 1, False, False))
                s.Add("</td>")
                ' Number of rings to answer after
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Number of Rings to Answer After: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' gNumRings and the other numeric settings below are shown through ToString in
                ' plain text boxes. No range is enforced on this page.
                s.Add(FormTextBox("", "gNumRings", TclsLineWork.gNumRings.ToString, 2))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1

                ' Text to speak for Answer line option
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("System Greeting: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The greeting uses a multi-line text area, unlike the single-line boxes elsewhere
                ' on this page.
                s.Add(FormTextArea("", "gExtTTSPrompt", TclsLineWork.gExtTTSPrompt, 4, 20))
                s.Add("</td>")
                ' External Answer Script
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("External Answer IVR Script: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

                ' Every .txt file in the ivr folder under gExePath becomes a script choice, in the
                ' order Dir returns them. When the folder has none, iPhoneActionCount stays 0 and
                ' a message replaces the dropdown.
                i = 0
                ' Starts the script list with one slot. Slot 0 is filled either with the first
                ' file found or with a blank entry.
                ReDim opts(0)
                Dim sc As String
                ' iSel starts at 0, so if the saved answer script is not found, the first file
                ' listed is preselected.
                Dim iSel As Integer
                Dim iPhoneActionCount As Integer
                ' Dir$ with a pattern starts a new folder search. It returns an empty string when
                ' no .txt file exists.
                sc = Dir$(gExePath & "\ivr\*.txt")
                If Len(Trim$(sc)) = 0 Then
                    opts(0).Name = " "
                    opts(0).Value = " "
                    iPhoneActionCount = 0
                Else
                    ' The first file name is stored as Dir returned it. Later names go through
                    ' ToLower in the Replace below, so they are stored in lowercase.
                    opts(0).Name = sc
                    opts(0).Value = sc
                    ' iPhoneActionCount is also the index where the next name is written. In the
                    ' loop it moves forward only when another name follows.
                    iPhoneActionCount = 1
                    ' Script names are compared case-insensitively and with spaces trimmed on both
                    ' sides.
                    If Trim(TclsLineWork.gAnswerScript.ToLower) = Trim(sc.ToLower) Then
                        iSel = 0
                    End If
                    ' Dir() with no argument continues the search started by Dir$ above. The
                    ' Replace strips the folder prefix in case a path is returned, leaving only
                    ' the file name.
                    sc = Dir()
                    sc = Replace(sc.ToLower, gExePath.ToLower & "\ivr\", "")
                    While Len(Trim$(sc)) > 0
                        ReDim Preserve opts(iPhoneActionCount)
                        opts(iPhoneActionCount).Name = sc
                        opts(iPhoneActionCount).Value = sc
                        If Trim(TclsLineWork.gAnswerScript.ToLower) = Trim(sc.ToLower) Then
                            iSel = iPhoneActionCount
                        End If
                        sc = Dir()
                        sc = Replace(sc.ToLower, gExePath.ToLower & "\ivr\", "")

                        ' The counter rises only when a further name exists, so after the loop it
                        ' equals the last filled index. For three files it ends at 2, with names
                        ' at 0, 1 and 2.
                        If Len(Trim$(sc)) > 0 Then
                            iPhoneActionCount = iPhoneActionCount + 1
                        End If
                    End While
                End If

                ' A count of 0 occurs only when the folder has no matching file, because at least
                ' one file always sets it to 1.
                If iPhoneActionCount = 0 Then
                    s.Add("There are no IVR scripts found in the IVR directory.")
                Else
                    ' The count passed is the number of filled slots. With three files UBound is
                    ' 2, so 3 entries are listed.
                    s.Add(FormDropDown("", "gAnswerScript", opts, UBound(opts) + 1, iSel, False, False))
                End If
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Answer immediately and treat as an Internal Call: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Internal-handling flag for the external answer path, shown with the same
                ' 1-means-Yes mapping.
                s.Add(FormDropDown("", "gAnswerInternalAsExternal", opts2, 2, IIf(TclsLineWork.gAnswerInternalAsExternal = 1, 0, 1), False, False))
                s.Add("</td>")

                'minutes of inactivity to hang up

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Minutes of Inactivity before Automatic Hang-Up: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The hang-up timeout in minutes is shown in a two-character box.
                s.Add(FormTextBox("", "gHangUpTimer", TclsLineWork.gHangUpTimer.ToString, 2))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Internal Call Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Internal Answering Enabled: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Turns internal-call answering on or off for this line.
                s.Add(FormDropDown("", "gAnswerInternalEnabled", opts2, 2, IIf(TclsLineWork.gAnswerInternalEnabled = 1, 0, 1), False, False))
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Internal Call Handling Script: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

                ' The internal script dropdown reuses the list built for the answer script. iSel
                ' is reset because it still holds the answer-script selection.
                If iPhoneActionCount = 0 Then
                    s.Add("There are no IVR scripts found in the IVR directory.")
                Else
                    iSel = 0
                    ' Matches against each option's Value, the file name, trimmed and
                    ' case-insensitive. If no name matches, iSel stays 0 and the first script is
                    ' preselected.
                    For j = 0 To UBound(opts)
                        If Trim(TclsLineWork.gInternalScript.ToLower) = Trim(opts(j).Value.ToLower) Then
                            iSel = j
                        End If
                    Next

                    s.Add(FormDropDown("", "gInternalScript", opts, UBound(opts) + 1, iSel, False, False))
                End If

                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                ' Add Automation Commands
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Enable HomeSeer Voice Commands: ")
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The voice command and dial-by-name flags share a row and use the 1-means-Yes
                ' mapping.
                s.Add(FormDropDown("", "gFeatHSCommands", opts2, 2, IIf(TclsLineWork.gFeatHSCommands = 1, 0, 1), False, False))
                s.Add("</td>")

                'Automatic Telephone Dialing
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Enable Dialing by Name: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormDropDown("", "gFeatAutodial", opts2, 2, IIf(TclsLineWork.gFeatAutodial = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                If TclsLineWork.gLineNumber = 1 Then
                    ColorRow = ColorRow + 1

                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), CONF_POWERFAIL, 2, False, 0))
                    s.Add(HTML_StartFont("#FF0000") & vbCrLf)
                    s.Add("Set the option to the right to YES to add the ability to dial the phone, using this phone line, by voice through")
                    s.Add(" a speaker client microphone.<br>" & vbCrLf)
                    s.Add("If enabled, address book entries marked for 'dial by voice' and the ability to dial by speaking digits, will")
                    s.Add(" be added to the voice recognition context.<br>" & vbCrLf)
                    s.Add("<b> PLEASE NOTE: </b>")
                    s.Add("You will NOT be able to communicate through the speaker clients - this feature is for voice dialing only and")
                    s.Add(" you must pick up the phone line to communicate with the called party.")

                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Enable Dialing by Name via Microphone: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' gDialByMicrophone is a module-wide value rather than a field of
                    ' TclsLineWork, and it is tested directly as a Boolean.
                    s.Add(FormDropDown("", "gDialByMicrophone", opts2, 2, IIf(gDialByMicrophone, 0, 1), False, False))
                    s.Add("</td>")

                    s.Add("</tr>" & vbCrLf)
                End If

                ColorRow = ColorRow + 1

                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Allow DTMF to Trigger Events: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Controls whether key presses on this line can trigger events.
                s.Add(FormDropDown("", "gFeatDTMFControl", opts2, 2, IIf(TclsLineWork.gFeatDTMFControl = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Command Key for Internal Answer: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The command key is a short text value, shown in a two-character box.
                s.Add(FormTextBox("", "gCommandKey", TclsLineWork.gCommandKey, 2))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Answer Prompt: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Answer prompt and message retrieval command share a row. Both are free text up
                ' to 30 characters wide.
                s.Add(FormTextBox("", "gTTSPrompt", TclsLineWork.gTTSPrompt, 30))
                s.Add("</td>")

                ' Additional Setting options for voicemail retrieval
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Message Retrieval Command: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormTextBox("", "gMsgCommand", TclsLineWork.gMsgCommand, 30))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Exit Command: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Exit command and its acknowledgement phrase are edited side by side.
                s.Add(FormTextBox("", "gIntExitCommand", TclsLineWork.gIntExitCommand, 30))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Exit Acknowledgement: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormTextBox("", "gIntExitAck", TclsLineWork.gIntExitAck, 30))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("'Yes' Phrase: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The 'Yes' and 'No' phrases are free text, shown in 30-character boxes.
                s.Add(FormTextBox("", "gYesPhrase", TclsLineWork.gYesPhrase, 30))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("'No' Phrase: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormTextBox("", "gNoPhrase", TclsLineWork.gNoPhrase, 30))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ' Posted with every save as the fixed value "help"; the user cannot edit it.
                s.Add(AddHidden("gHelpVRCommand", "help"))


                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Dialing Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Log Outgoing Calls: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The outgoing call logging flag sits alone in its row, with two blank cells
                ' keeping the grid.
                s.Add(FormDropDown("", "gLogOutgoingCalls", opts2, 2, IIf(TclsLineWork.gLogOutgoingCalls = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("&nbsp;")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add("&nbsp;")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Dialing Prefix for All Calls: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Both dialing prefixes use six-character boxes and are posted as gPrefixAll and
                ' gPrefixLD.
                s.Add(FormTextBox("", "gPrefixAll", TclsLineWork.gPrefixAll, 6))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Dialing Prefix for Long Distance Calls: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormTextBox("", "gPrefixLD", TclsLineWork.gPrefixLD, 6))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Voice Recognition Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Play a Tone When It is OK to Speak: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The two tone options in this row follow the 1-means-Yes mapping.
                s.Add(FormDropDown("", "gPlayVRTone", opts2, 2, IIf(TclsLineWork.gPlayVRTone = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Play a Tone at Unrecognized Voice Commands: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormDropDown("", "gPlayVRToneError", opts2, 2, IIf(TclsLineWork.gPlayVRToneError = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Echo Recognized Commands: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The echo option sits alone in its row, with blank cells after it.
                s.Add(FormDropDown("", "gEchoVRCommands", opts2, 2, IIf(TclsLineWork.gEchoVRCommands = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("&nbsp;")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add("&nbsp;")
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)


                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Text-to-Speech Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                Dim tmplist As String
                ' The voice list is always read from the first modem, whichever line is being
                ' edited.
                Dim ptts As Collection = gPhoneApp.gModems(0).TTSVoiceList()
                tmplist = ""
                ' Index 0 is "(None Selected)" with an empty value, so voice n from the collection
                ' sits at index n. iDefV stays 0 and selects "(None Selected)" when the saved
                ' voice is not in the list.
                Dim popts(ptts.Count + 1) As Global_Enums.pair

                ' Counts the voices copied in. After the loop it equals the last filled index, so
                ' idxtmp + 1 is the number of entries to list. For three voices, idxtmp is 3 and
                ' four entries are listed.
                Dim idxtmp As Integer = 0
                Dim iDefV As Integer
                popts(0).Name = "(None Selected)"
                popts(0).Value = ""
                For Each tmplist In ptts
                    idxtmp = idxtmp + 1
                    popts(idxtmp).Name = tmplist
                    popts(idxtmp).Value = tmplist
                    ' The saved voice is matched by exact string comparison, with no trimming or
                    ' case folding, unlike the script names.
                    If TclsLineWork.gVoice = tmplist Then
                        iDefV = idxtmp
                    End If


                Next

                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Speaker App Instance for Announcements: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The speaker app instance for announcements is free text, separate from the
                ' message playback instance in the global section.
                s.Add(FormTextBox("", "gSpeakerApp", TclsLineWork.gSpeakerApp, 30))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Voice Selection: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The count passed stops at idxtmp + 1. The extra slot allocated at the end of
                ' popts is never listed.
                s.Add(FormDropDown("", "gVoice", popts, idxtmp + 1, iDefV, False, False))
                s.Add("</td>")


                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                ' build the speaking volume option array
                Dim opts4(20) As Global_Enums.pair
                For j = 0 To 9
                    ' Indexes 0 to 9 hold the volume steps (j + 1) * CONF_POWERFAIL, so the step
                    ' at index j grows with j.
                    opts4(j).Value = CStr((j + 1) * CONF_POWERFAIL)
                    opts4(j).Name = CStr((j + 1) * CONF_POWERFAIL)
                Next

                ' add the speaking volume option
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Speaking Volume: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The selected index is gVoiceVolume / 10 - 1, so a stored volume of 50 selects
                ' index 4, the fifth entry.
                s.Add(FormDropDown("", "gVoiceVolume", opts4, CONF_POWERFAIL, (TclsLineWork.gVoiceVolume / 10 - 1), False, False))
                s.Add("</td>")

                'speaking rate
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Speaking Rate: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))

                ' build the spd option array
                Dim ii As Integer = -10
                ' Overwrites slots 0 to 19 with speeds from -10 to 9 upward, so index 0 holds -10,
                ' index 10 holds 0 and index 19 holds 9.
                For j = 0 To 19
                    opts4(j).Value = CStr(ii)
                    opts4(j).Name = CStr(ii)
                    ii = ii + 1
                Next

                ' The selected index is the stored speed plus CONF_POWERFAIL, which must land on
                ' the v + 10 position built above.
                s.Add(FormDropDown("", "gVoiceSpeed", opts4, 20, TclsLineWork.gVoiceSpeed + CONF_POWERFAIL, False, False))
                s.Add("</td>")


                s.Add("</tr>" & vbCrLf)

                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Voicemail Settings")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Enable Volume Boosting of Recorded Messages: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Volume boosting is shown with the 1-means-Yes mapping. The boost amount appears
                ' beside it.
                s.Add(FormDropDown("", "gEnableVolumeBoost", opts2, 2, IIf(TclsLineWork.gEnableVolumeBoost = 1, 0, 1), False, False))
                s.Add("</td>")

                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Amount to Boost Volume By: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' ReDim without Preserve clears the array to 16 empty slots, dropping the speed
                ' entries before the boost list is built.
                ReDim opts4(15)
                ' Left at 0, the blank entry, unless the stored boost matches one of 1 to 15. For
                ' example, a stored 7 selects index 7.
                Dim iDefVol As Integer
                opts4(0).Name = " "
                opts4(0).Value = " "
                ' Boost values 1 to 15 sit at the index equal to their value. A stored 0 or any
                ' out-of-range value leaves iDefVol at 0, the blank entry.
                For j = 1 To 15
                    opts4(j).Name = j.ToString
                    opts4(j).Value = j.ToString
                    If (TclsLineWork.gRaiseVolume = j) Then
                        iDefVol = j
                    End If
                Next
                ' Sixteen entries are listed: the blank entry and the values 1 to 15.
                s.Add(FormDropDown("", "gRaiseVolume", opts4, 16, iDefVol, False, False))
                s.Add("</td>")

                s.Add("</tr>" & vbCrLf)

                s.Add("<tr>")
                s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                s.Add("Modem Settings (All Modems)")
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)
                ColorRow = ColorRow + 1

                ' Enable software silence detection --------------------------------------------------------------
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Use Software Silence Detection: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' Turns software silence detection on or off, using the same 1-means-Yes mapping.
                s.Add(FormDropDown("", "gSoftSilenceDetection", opts2, 2, IIf(TclsLineWork.gSoftSilenceDetection = 1, 0, 1), False, False))
                s.Add("</td>")
                ' Silence threshold
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Software Silence Detection Threshold (1-150): ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The label gives the range 1-150, but the box only limits the width to three
                ' characters. No value check is done on this page.
                s.Add(FormTextBox("", "gSilenceThreshold", TclsLineWork.gSilenceThreshold.ToString, 3))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ' Record in MP3 format
                ColorRow = ColorRow + 1
                s.Add("<tr>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Save Recorded Messages in MP3 Format: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                ' The MP3 flag shares a row with the silence length in seconds.
                s.Add(FormDropDown("", "gRecordMP3", opts2, 2, IIf(TclsLineWork.gRecordMP3 = 1, 0, 1), False, False))
                s.Add("</td>")
                ' Silence length
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                s.Add("Seconds for Silence Detection: ")
                s.Add("</td>")
                s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                s.Add(FormTextBox("", "gSilenceLen", TclsLineWork.gSilenceLen.ToString, 2))
                s.Add("</td>")
                s.Add("</tr>" & vbCrLf)

                ' Matching is case-insensitive on any part of the modem name. Any name containing
                ' "hal" gets this section too.
                If InStr(LCase(TModemWorkOn), "homeseer") > 0 Or InStr(LCase(TModemWorkOn), "hal") > 0 Then
                    s.Add("<tr>")
                    s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                    s.Add("HomeSeer PCI Modem Specific Settings")
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)

                    ColorRow = ColorRow + 1

                    'Answer Internal Immediately on Off-Hook
                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Answer Internal Immediately on Off-Hook: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' In this section the off-hook option gets a row of its own, with the other
                    ' half of the row left blank.
                    s.Add(FormDropDown("", "gAnswerOffHook", opts2, 2, IIf(TclsLineWork.gAnswerOffHook = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("&nbsp;")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    s.Add("&nbsp;")
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)

                    ColorRow = ColorRow + 1

                    ' get modem playback volume setting
                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Modem Playback Volume (120-135): ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' The list holds 120 to 134 at index volume - 120, so 125 selects index 5. i
                    ' was last set to 0 before the script scan, so a stored volume outside that
                    ' range preselects 120.
                    Dim mpvolumeOpts(14) As Global_Enums.pair
                    ' The list shows volumes 120 to 134 as both label and value. Index j holds j +
                    ' 120.
                    For j = 0 To 14
                        mpvolumeOpts(j).Name = (j + 120).ToString
                        mpvolumeOpts(j).Value = (j + 120).ToString
                        If TclsLineWork.gModemPlayVolume = (j + 120) Then
                            i = j
                        End If
                    Next

                    ' Fifteen entries are listed, matching the 0 to 14 slots filled above.
                    s.Add(FormDropDown("", "gModemPlayVolume", mpvolumeOpts, 15, i, False, False))
                    s.Add("</td>")

                    'gModemRecordGain
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Modem Recording Gain (0-255): ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' The label gives 0-255, but the box only sets the width to three characters.
                    ' No value check is done here.
                    s.Add(FormTextBox("", "gModemRecordGain", TclsLineWork.gModemRecordGain.ToString, 3))
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)
                    ColorRow = ColorRow + 1

                    'gSPWithMessage
                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Enable Speaker Phone When Messages Are Recorded: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' Speaker phone during recording uses the same 1-means-Yes mapping.
                    s.Add(FormDropDown("", "gSPWithMessage", opts2, 2, IIf(TclsLineWork.gSPWithMessage = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("&nbsp;")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    s.Add("&nbsp;")
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)

                End If

                ' Unlike the check above, no LCase is applied, so this relies on the name
                ' containing "Hi-Phone" as written.
                If InStr(TModemWorkOn, "Hi-Phone") > 0 Then
                    s.Add("<tr>")
                    s.Add(HTML_StartCell("tableheader", 20, 2, True, 0))
                    s.Add("Way2Call Hi-Phone Specific Settings")
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)
                    ColorRow = ColorRow + 1

                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Mute All Incoming Rings: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' The two ring-muting options share a row and are posted separately.
                    s.Add(FormDropDown("", "gMuteAllRings", opts2, 2, IIf(TclsLineWork.gMuteAllRings = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Mute Rings Only Until Caller-ID Available: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    s.Add(FormDropDown("", "gMuteRings", opts2, 2, IIf(TclsLineWork.gMuteRings = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)

                    ColorRow = ColorRow + 1

                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Answer Internal Immediately on Off-Hook: ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' This field has the same name as the off-hook field in the PCI section, so
                    ' both sections edit the same gAnswerOffHook setting.
                    s.Add(FormDropDown("", "gAnswerOffHook", opts2, 2, IIf(TclsLineWork.gAnswerOffHook = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Use Full Duplex Mode (Always Listening): ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' Full duplex mode uses the 1-means-Yes mapping, like the other flags.
                    s.Add(FormDropDown("", "gFullDuplex", opts2, 2, IIf(TclsLineWork.gFullDuplex = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add("</tr>" & vbCrLf)

                    ColorRow = ColorRow + 1

                    s.Add("<tr>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("Use External Power (Normal): ")
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    ' The external power flag sits alone in the last row of this section, with
                    ' blank cells after it.
                    s.Add(FormDropDown("", "gPowerExternal", opts2, 2, IIf(TclsLineWork.gPowerExternal = 1, 0, 1), False, False))
                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 6, 1, False, 0))
                    s.Add("&nbsp;")

                    s.Add("</td>")
                    s.Add(HTML_StartCell(trclass(ColorRow Mod 2), 4, 2, False, 0))
                    s.Add("&nbsp;")
                    s.Add("</td>")

                    s.Add("</tr>" & vbCrLf)
                End If
            End If

        End If


        ' Closes the table opened at the top. This runs whether or not a modem or line section was
        ' added.
        s.Add("</table>" & vbCrLf)

        ' The accumulated markup is returned even if some statements were skipped by the error
        ' handler.
        GetConfPage_Phone = s.value

    End Function

#End Region


End Module
