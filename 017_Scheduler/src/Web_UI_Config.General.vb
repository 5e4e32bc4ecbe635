' Builds the general configuration web page as one HTML string and returns it, with a few side
' effects on shared settings along the way. It first lists the .mdb and .xml files in the config
' folder under the executable path for a file chooser. It then reloads the temporary setting
' copies through GetConfTempValues, unless there are unsaved changes. After that it appends
' sections in fixed order: license, configuration file, logging, other settings, voice phrases and
' speaker clients. Most controls show the temporary copies, rows alternate style through
' trclass(rowcount Mod 2), and On Error Resume Next lets the page finish even when a step fails.
Partial Module Web_UI_Config

    '====================================================================================================
    ' Name: Function     GetConfPage_General
    ' Abstract: Create the Web page to view/change BravoBex General configuration parameters
    '====================================================================================================
    Friend Function GetConfPage_General(ByRef pagetype As Short) As String

        ' Every fragment below is appended to this builder in page order; its value is returned at
        ' the end, so the order of Add calls is the order of the HTML.
        Dim sString As New Scheduler.Classes.clsString		' so we don't have to do all the replacements
        ' Receives the current configuration path as displayed, with break tags inserted when the
        ' path is longer than 40 characters.
        Dim ofile As String = ""
        ' License status text shown in the first row, chosen from the registration checks below.
        Dim lstat As String = ""
        ' Counts the entries written into cf while scanning the config folder; after the scan it
        ' is reduced to the last used index.
        Dim idx As Integer = 0
        ' Index in cf of the file that matches gConfigFilename, used as the preselected entry; it
        ' stays 0 when nothing matches, so the first file is preselected.
        Dim xidx As Integer = 0
        ' Choices for the configuration file dropdown: Name holds the bare file name shown to the
        ' user, Value holds the full path that is posted back.
        Dim cf() As pair
        Dim di As IO.DirectoryInfo
        Dim f() As IO.FileInfo
        Dim fi As IO.FileInfo

        Dim rowcount As Integer	' used to make grid have alternating colors

        ' Gives cf one slot up front so the array exists even when the folder holds no matching
        ' files.
        ReDim cf(0)
        ' Row styling depends only on the parity of this counter, so every extra increment below
        ' changes which class the next row gets.
        rowcount = 0 'rowhighlight




        ' Shared Yes/No choices used by most dropdowns: index 0 is YES and index 1 is NO, so each
        ' caller maps a True setting to 0 and False to 1.
        Dim evLOn() As pair = {New pair, New pair}
        evLOn(0).Name = "Yes"
        evLOn(0).Value = "YES"
        evLOn(1).Name = "No"
        evLOn(1).Value = "NO"

        ' The two log file names offered; the selected index is chosen from TevLogName further
        ' down.
        Dim evLs() As pair = {New pair, New pair}
        evLs(0).Name = "AH.log"
        evLs(0).Value = "AH.log"
        evLs(1).Name = "BravoBex.log"
        evLs(1).Value = "BravoBex.log"

        ' Temperature scale choices; index 0 (Fahrenheit) is selected when TgGlobalTempScaleF is
        ' True.
        Dim tempscaleop() As pair = {New pair, New pair}
        tempscaleop(0).Name = "Fahrenheit"
        tempscaleop(0).Value = "Fahrenheit"
        tempscaleop(1).Name = "Celsius"
        tempscaleop(1).Value = "Celsius"

        ' From here on, a statement that raises an error is skipped and execution continues with
        ' the next one, so a failing step leaves its part of the page missing or partly built
        ' instead of stopping the whole page.
        On Error Resume Next

        ' The config folder is always looked up under gExePath, the same prefix used to build the
        ' full paths stored in cf.
        di = New System.IO.DirectoryInfo(gExePath & "\config")
        ' Database files are listed first, so they take the lowest indexes in the dropdown.
        f = di.GetFiles("*.mdb")
        idx = 0
        xidx = 0

        For Each fi In f
            ' ReDim Preserve grows the array by one slot per file and keeps the earlier entries;
            ' on the first file idx is 0, which reuses the slot created above.
            ReDim Preserve cf(idx)
            cf(idx).Name = fi.Name
            cf(idx).Value = gExePath & "\config\" & fi.Name
            ' Upper-casing both sides makes the match case-insensitive, so C:\App\config\Main.mdb
            ' matches c:\app\CONFIG\main.mdb; only .mdb files are compared here, so only they can
            ' be preselected.
            If gExePath.ToUpper & "\CONFIG\" & fi.Name.ToUpper = gConfigFilename.ToUpper Then xidx = idx
            idx += 1
        Next fi

        ' XML files are appended after the database files, continuing from the same idx.
        f = di.GetFiles("*.xml")
        For Each fi In f
            ReDim Preserve cf(idx)
            cf(idx).Name = fi.Name
            cf(idx).Value = gExePath & "\config\" & fi.Name
            idx += 1
        Next fi


        ' Turns the count into the last index: two .mdb files and one .xml give idx 3, then 2, and
        ' the dropdown is later given idx + 1 = 3 entries; with no files idx becomes -1 and the
        ' count passed is 0.
        idx -= 1

        ' While edits are pending and not yet saved, the temporary values are kept so the page
        ' redisplays what the user entered; in every other case they are refreshed from the
        ' current configuration for this page type.
        If bChanged And (bConfigSaved = False) Then
            ' don't change page items until settings saved
        Else
            GetConfTempValues(pagetype) ' load temp variables with the current config settings
        End If


        ' The same license file name is queried once, and a second time only when the first answer
        ' is not registered; a trial result adds the remaining day count, and any other status
        ' reads as unregistered.
        If (clsRegister.GetRegistrationStatus("hslicensepro.lf", False) = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED) Then
            lstat = "Registered Copy, Thank You."
        ElseIf (clsRegister.GetRegistrationStatus("hslicensepro.lf", False) = HomeSeerAPI.Enums.REGISTRATION_MODES.REG_TRIAL) Then
            lstat = "Trial Version. " & clsRegister.DaysLeftOnTrial("hslicensepro.lf") & " days left."
        Else
            lstat = "Unregistered Copy"
        End If

        ' Client-side script that shows or hides the element with id configchange; the Change
        ' button in the configuration-file row calls it to reveal the hidden file chooser row.
        sString.Add("<script language=""JavaScript"">" & vbNewLine)
        sString.Add("function togglecc()" & vbNewLine)
        sString.Add("{" & vbNewLine)
        sString.Add("if(configchange.style.display=='none')" & vbNewLine)
        sString.Add(vbTab & " configchange.style.display='';" & vbNewLine)
        sString.Add("else" & vbNewLine)
        sString.Add(vbTab & " configchange.style.display='none';" & vbNewLine)
        sString.Add("}" & vbNewLine)
        sString.Add("</script>" & vbNewLine)
        ' First table: license status, current configuration file and the hidden file chooser.
        sString.Add(HTML_StartTable(0, 1, 100))



        ' -----------------------------------------------


        sString.Add("<tr>")
        ' Section headers use the fixed tableheader class instead of the alternating row class and
        ' do not advance rowcount.
        sString.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sString.Add("License and Configuration")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)


        sString.Add("<tr>")
        ' Each data row takes its class from trclass using rowcount Mod 2, and rowcount is
        ' increased after the row, which gives the grid its alternating colors.
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 1, True, 0))
        sString.Add("License Status: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add(lstat)
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Image link to the /regi page, placed in the last cell of the license row.
        sString.Add(AddLink("/regi", "", "/images/BravoBex/button_Register.gif", 0, 0, ""))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        ' where are we loading the configuration from??
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 1, True, 0))
        sString.Add("Current Configuration File: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        ' <br> only occurs about every 40 chars or so.



        If Len(gConfigFilename) > 40 Then
            ' posx is the 1-based position where the next path segment starts, start counts the
            ' characters already placed on the current display line, and slashPos is the next
            ' backslash at or after posx.
            Dim posx As Integer = 1
            Dim start As Integer = 0
            Dim slashPos As Integer
            ' Walks the path one segment at a time, each segment ending with its backslash; if the
            ' path ends in a backslash, posx moves past the length and the loop ends without the
            ' branch below.
            Do While posx < Len(gConfigFilename)
                slashPos = InStr(posx, gConfigFilename, "\")
                ' No backslash remains, so the file name that is left is appended as it stands and
                ' the loop stops.
                If slashPos = 0 Then
                    ofile = ofile & Mid(gConfigFilename, posx)
                    Exit Do
                Else
                    ' Wraps when the segment would push the line past 40: for C:\ then 20 letters
                    ' and a backslash, then 20 more letters and a backslash, then c.mdb, the first
                    ' two segments bring start to 3 and then 24, the third gives (45-25)+24 = 44 >
                    ' 40 and starts a new indented line, and c.mdb follows on that line.
                    If ((((slashPos - posx) + start)) > 40) Then
                        ' A new display line starts with a break and two non-breaking spaces, and
                        ' the segment that caused the wrap opens it.
                        ofile &= "<br>&nbsp;&nbsp;" & Mid(gConfigFilename, posx, (slashPos - (posx - 1)))
                        ' The count restarts at the wrapped segment's own length, including its
                        ' backslash, because that segment now begins the new line.
                        start = (slashPos - (posx - 1))
                        posx = slashPos + 1
                    Else
                        ' The segment fits, so it is appended to the current line and its length,
                        ' including the backslash, is added to the running count.
                        ofile = ofile & Mid(gConfigFilename, posx, slashPos - (posx - 1))
                        start += (slashPos - (posx - 1))
                        posx = slashPos + 1
                    End If
                End If
            Loop
        Else
            ' Paths of 40 characters or fewer are shown unchanged.
            ofile = gConfigFilename
        End If
        sString.Add(ofile)

        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))

        ' Clicking this image runs togglecc, which shows or hides the hidden chooser row.
        sString.Add("<img src=""/images/BravoBex/button_Change.gif""" & vbTab & "align=""middle"" class=""graphicbutton"" onClick=""togglecc();""  >" & vbNewLine)
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        sString.Add(vbNewLine)
        ' The chooser row starts hidden and carries id configchange, the id the togglecc script
        ' looks up.
        sString.Add("<tr style=""display: none;"" class=""" & trclass(rowcount Mod 2) & """" & vbTab & "id=""configchange""><td" & vbTab & "align=""center"" colspan=""6"">")
        ' Nested table holding the chooser or the access message, inside the single cell that
        ' spans the row.
        sString.Add("<table" & vbTab & "border=""0"" cellpadding=""3"" cellspacing=""0"" id=""ccfile"" style=""border-style: none; padding:" & vbTab & "3px"" bordercolor=""#000080"">" & vbNewLine)

        sString.Add("<td align=""center"">" & vbNewLine)
        'If the user is not an administrator, say so
        If Not Global_Utils.CheckUserAccess(2) Then
            ' Users for whom CheckUserAccess(2) is false see only this red notice; the file
            ' dropdown and the load button are not sent to them at all.
            sString.Add("<br>" & vbNewLine)
            sString.Add(HTML_StartFont("#FF0000"))
            sString.Add("<b>")
            sString.Add("Sorry," & vbTab & "must have administrator" & vbTab & "capabilities to" & vbTab & "change the configuration file.")
            sString.Add("</b>")
            sString.Add("</font>")
            sString.Add("<br>" & vbNewLine)
        Else
            ' Instructions shown above the file chooser for users who pass the access check.
            sString.Add("<B><br>Select a configuration file" & vbTab & "and" & vbTab & "click OK to" & vbTab & "change the current configuration file. <br><br></B>" & vbNewLine)
            ' Posts the full path of the chosen file under the name configfile, offers idx + 1
            ' entries from cf and preselects xidx.
            sString.Add(FormDropDown("", "configfile", cf, idx + 1, xidx, False, False))
            ' Image submit button named LoadConfig that sends the selected file with the form.
            sString.Add(FormGraphicInputButton("LoadConfig", "/images/BravoBex/button_OK-n.gif", "loadconfig", "Load" & vbTab & "the" & vbTab & "selected configuration", ""))
        End If
        ' Closes the chooser cell, its nested table and the hidden row.
        sString.Add("</td>")
        sString.Add("</table>")
        sString.Add("</tr>" & vbNewLine)
        sString.Add(vbNewLine)
        rowcount += 1

        ' end of config change control table
        sString.Add("</table>" & vbNewLine)


        '==============================================================================
        ' Event Log Logging
        sString.Add(HTML_StartTable(0, 1, 100))
        ' Second table, which holds every remaining section down to the speaker clients list.
        sString.Add("<tr>")
        sString.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sString.Add("Event Log Settings")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)


        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Enable" & vbTab & "event logging to file:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' TevLogFile True selects YES at index 0; any other value selects NO.
        sString.Add(FormDropDown("", "evLogFile", evLOn, 2, CInt(IIf(TevLogFile = True, 0, 1)), False, False))
        sString.Add("</td>")
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Log File:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Only "ah.log", in any case, selects the first entry. Every other name, including an
        ' empty one, shows BravoBex.log as selected.
        sString.Add(FormDropDown("", "evLogName", evLs, 2, CInt(IIf(LCase(TevLogName) = "ah.log", 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        ' The extra increment here, and the similar ones before the following groups, changes the
        ' parity so the next row repeats the class of the row before it, visually grouping related
        ' settings.
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Prune Old Log Files:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Pruning choice posted as evLogPrune; the number of days to keep is entered in the next
        ' row.
        sString.Add(FormDropDown("", "evLogPrune", evLOn, 2, CInt(IIf(TLogPrune, 0, 1)), False, False))
        sString.Add("</td>")
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(" Number of" & vbTab & "days to" & vbTab & "keep:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, False, 0))
        ' The day count is written into the box from its ToString value; any checking of what the
        ' user types happens wherever evLogPruneDays is read back.
        sString.Add(FormTextBox("", "evLogPruneDays", TLogPruneDays.ToString, 2))

        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        '==============================================================================
        ' Event Viewer Logging 
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Enable" & vbTab & "logging" & vbTab & "to event view: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Event viewer logging flag, posted as evLogView.
        sString.Add(FormDropDown("", "evLogView", evLOn, 2, CInt(IIf(TevLogView, 0, 1)), False, False))
        sString.Add("</td>")
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(" Store logs in LOGS directory:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, False, 0))
        ' Chooses whether log files go in the LOGS directory, posted as evLogDir.
        sString.Add(FormDropDown("", "evLogDir", evLOn, 2, CInt(IIf(TevLogDir, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        rowcount += 1
        '==============================================================================
        ' Event Log Display
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Log screens most recent log entry at the bottom: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' TevLogOrder True selects YES, meaning the newest entry appears at the bottom of the log
        ' screens.
        sString.Add(FormDropDown("", "evLogOrder", evLOn, 2, CInt(IIf(TevLogOrder, 0, 1)), False, False))
        sString.Add("</td>")
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Max size for event" & vbTab & "log" & vbTab & "(memory" & vbTab & "only): ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' The in-memory log size is converted to text and trimmed before it fills the box.
        sString.Add(FormTextBox("", "evMaxLogSize", Trim(CStr(TevMaxLogSize)), 8))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        '==============================================================================
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Log text-to-speech" & vbTab & "phrases" & vbTab & "to the log:" & vbTab)
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Unlike the Boolean settings, TttsLogSpeech is compared with 1: only the value 1 selects
        ' YES, and any other number selects NO.
        sString.Add(FormDropDown("", "ttsLogSpeech", evLOn, 2, CInt(IIf(TttsLogSpeech = 1, 0, 1)), False, False))
        sString.Add("</td>")
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add("Show log messages in tray icon" & vbTab & "balloon: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 1, 2, True, 0))
        ' Posts evLogShowBalloon, which decides whether log messages appear in the tray icon
        ' balloon.
        sString.Add(FormDropDown("", "evLogShowBalloon", evLOn, 2, CInt(IIf(TevLogShowBalloon, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        rowcount += 1
        sString.Add("<tr>")
        ' Header for the Other Settings section; it sits in the same table as the logging rows.
        sString.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sString.Add("Other Settings")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        ' The start page option is offered only when start.aspx exists under html\start below the
        ' executable path.
        If System.IO.File.Exists(gExePath & "\html\start\start.aspx") Then
            sString.Add("<tr>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
            sString.Add("Start with Start page ")
            sString.Add("</td>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
            sString.Add(FormDropDown("", "StartWithStartPage", evLOn, 2, CInt(IIf(TStartWithStartPage, 0, 1)), False, False))
            sString.Add("</td>")
            sString.Add("</tr>" & vbNewLine)
            rowcount += 1
        ElseIf gStartWithStartPage Or TStartWithStartPage Then
            TStartWithStartPage = False
            gStartWithStartPage = False
            'need to delete or set to false Startwithstartpage in AutoHome.ini
            SaveConfigSetting("AutoHome", "Settings", "StartWithStartPage", "False", False)
        End If

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("BravoBex opens in web browser at startup:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Chooses whether the web interface opens in a browser when the program starts, posted as
        ' LaunchWebStartup.
        sString.Add(FormDropDown("", "LaunchWebStartup", evLOn, 2, CInt(IIf(TLaunchWebStartup, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Use Internet Explorer as web browser:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormDropDown("", "UseIEBrowser", evLOn, 2, CInt(IIf(TUseIEBrowser, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Scripts cannot" & vbTab & "timeout:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Posted as scrCannotTimeout; YES is selected when TscrCannotTimeout is True.
        sString.Add(FormDropDown("", "scrCannotTimeout", evLOn, 2, CInt(IIf(TscrCannotTimeout, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("New Events are Disabled by Default (Prevents accidental triggering during configuration):")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Posted as gNewEventDisabled; YES means newly created events start out disabled.
        sString.Add(FormDropDown("", "gNewEventDisabled", evLOn, 2, CInt(IIf(TNewEventDisabled, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Disable obsolete API procedure warning messages:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' The mapping is inverted here: TAPIWarning False selects YES, because the question asks
        ' whether the warnings are disabled.
        sString.Add(FormDropDown("", "gAPIWarning", evLOn, 2, CInt(IIf(TAPIWarning = False, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        ' find out what user's culture settings are overridden and allow user to specify wich layout they prefer
        If System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Trim.ToLower <> "h:mm tt" Then
            sString.Add("<tr>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
            sString.Add("Replacement variable $time uses ""h:mm tt"" (AM/PM) format (YES) or system culture setting of """ & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern & """ (NO):")
            sString.Add("</td>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
            sString.Add(FormDropDown("", "TimeVarCulture", evLOn, 2, CInt(IIf(gTimeVarUS_EN, 0, 1)), False, False))
            sString.Add("</td>")
            sString.Add("</tr>" & vbNewLine)
            rowcount += 1
        End If

        ' Same idea for $date, but this comparison trims without lower-casing, so it is
        ' case-sensitive; like the time row it reads the live gDateVarUS_EN flag.
        If System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern.Trim <> "dddd, MMMM dd, yyyy" Then
            sString.Add("<tr>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
            sString.Add("Replacement variable $date uses ""dddd, MMMM dd, yyyy"" format (YES) or system culture setting of """ & System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern & """ (NO):")
            sString.Add("</td>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
            sString.Add(FormDropDown("", "DateVarCulture", evLOn, 2, CInt(IIf(gDateVarUS_EN, 0, 1)), False, False))
            sString.Add("</td>")
            sString.Add("</tr>" & vbNewLine)
            rowcount += 1
        End If

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Security Offset +/-:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Offset entered as a whole number of minutes, labelled plus or minus.
        sString.Add(FormTextBox("", "otSecOffset", TotSecOffset.ToString, 3))
        sString.Add(" (Minutes)")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Security Mode Currently Enabled:")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Shows whether security mode is enabled now, from TsecMode.
        sString.Add(FormDropDown("", "secMode", evLOn, 2, CInt(IIf(TsecMode, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("HSSentry (Software system monitor): ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))

        ' Unlike evLOn, this list puts Disabled at index 0 and Enabled at index 1, and its values
        ' are 0 and 1 rather than text.
        Dim enOff() As pair = {New pair, New pair}
        enOff(0).Name = "Disabled"
        enOff(0).Value = 0
        enOff(1).Name = "Enabled"
        enOff(1).Value = 1

        ' The entry count is UBound + 1 = 2, and TSWWatchdogEnabled False selects index 0
        ' (Disabled).
        sString.Add(FormDropDown("", "SWWatchdogEnabled", enOff, UBound(enOff) + 1, CInt(IIf(TSWWatchdogEnabled = False, 0, 1)), False, False))

        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("BravoBex is Discoverable Using UPNP: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Posted as gUPNPDiscoverEnabled; YES is selected when TgUPNPDiscoverEnabled is True.
        sString.Add(FormDropDown("", "gUPNPDiscoverEnabled", evLOn, 2, CInt(IIf(TgUPNPDiscoverEnabled, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Temperature Scale: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' TgGlobalTempScaleF True selects Fahrenheit at index 0; False selects Celsius.
        sString.Add(FormDropDown("", "gGlobalTempScaleF", tempscaleop, 2, CInt(IIf(TgGlobalTempScaleF, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        ' Voice recognition options
        sString.Add("<tr>")
        ' Voice section header; like the other headers it leaves rowcount unchanged.
        sString.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sString.Add("Voice Recognition Settings and Confirmation Phrases")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Speak Recognized Voice Commands: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Whether recognized voice commands are spoken back, from TotSpeakCommands.
        sString.Add(FormDropDown("", "otSpeakCommands", evLOn, 2, CInt(IIf(TotSpeakCommands, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Confirm voice commands containing ""All"" (e.g. Turn On <b>All</b> Family Room Lights): ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Whether commands containing All need confirmation, from TotVerifyAllCommands.
        sString.Add(FormDropDown("", "otVerifyAllCommands", evLOn, 2, CInt(IIf(TotVerifyAllCommands, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Confirm ""In"" and ""On"" voice commands even if the device confirmation is turned off: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Whether In and On commands are confirmed even when device confirmation is off, from
        ' TotVerifyDateTimeCommands.
        sString.Add(FormDropDown("", "otVerifyDateTimeCommands", evLOn, 2, CInt(IIf(TotVerifyDateTimeCommands, 0, 1)), False, False))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Future ""in""/""at"" device voice command confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' The in/at phrase rows do not increase rowcount, so each one shares its class with the
        ' Other row that follows it and the pair reads as one group.
        sString.Add(FormTextBox("", "gDeviceVRInConfirm", TgDeviceVRInConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Device voice command confirmation: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Confirmation phrase for device commands that are not in/at, shown as stored in
        ' TgDeviceVRConfirm.
        sString.Add(FormTextBox("", "gDeviceVRConfirm", TgDeviceVRConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Future ""in""/""at"" event voice command confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Event in/at confirmation phrase, paired with the next row by sharing its row class.
        sString.Add(FormTextBox("", "gEventInVRConfirm", TgEventInVRConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Event voice command confirmation: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gEventVRConfirm", TgEventVRConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Future ""in""/""at"" event name voice command confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Event name in/at confirmation phrase, paired with the next row in the same way.
        sString.Add(FormTextBox("", "gEventInNameConfirm", TgEventInNameConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Event name voice command confirmation: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gEventNameConfirm", TgEventNameConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Reminder voice ""in""/""at"" confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Reminder in/at confirmation phrase, paired with the Other Reminder row.
        sString.Add(FormTextBox("", "gRemindInVRConfirm", TgRemindInVRConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Reminder voice command confirmation: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gRemindVRConfirm", TgRemindVRConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Remove delayed device action voice confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Phrases for removing delayed actions each take their own row class, unlike the paired
        ' rows above.
        sString.Add(FormTextBox("", "gRemoveDelayDeviceConfirm", TgRemoveDelayDeviceConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Remove delayed event action voice confirmation: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gRemoveDelayEventConfirm", TgRemoveDelayEventConfirm, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Remove delayed device action voice command execution: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Execution phrases for removing delayed device and event actions follow the confirmation
        ' phrases.
        sString.Add(FormTextBox("", "gRemoveDelayDeviceEx", TgRemoveDelayDeviceEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Remove delayed event action voice command execution: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gRemoveDelayEventEx", TgRemoveDelayEventEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1


        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Device ""in""/""at"" voice command execution phrase: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Execution phrases repeat the pairing scheme: each in/at row shares its class with the
        ' Other row after it.
        sString.Add(FormTextBox("", "gDeviceVRInEx", TgDeviceVRInEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Device voice command execution phrase: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gDeviceVREx", TgDeviceVREx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Event ""in""/""at"" voice command execution phrase: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Event in/at execution phrase, paired with the next row.
        sString.Add(FormTextBox("", "gEventInVREx", TgEventInVREx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other event voice command execution phrase: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gEventVREx", TgEventVREx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Event Name ""in""/""at"" voice command execution phrase: ")
        sString.Add("</td>")

        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Event name in/at execution phrase, paired with the next row.
        sString.Add(FormTextBox("", "gEventInNameEx", TgEventInNameEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Other Event Name voice command execution phrase: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        sString.Add(FormTextBox("", "gEventNameEx", TgEventNameEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Reminder voice command execution phrase: ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' Single reminder execution phrase; unlike the confirmation phrases it has no in/at
        ' partner.
        sString.Add(FormTextBox("", "gRemindEx", TgRemindEx, 60))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
        ' TotGoDefault marks a pending reset, so the page offers the undo button otNoGoDefault;
        ' otherwise it offers otGoDefault to request a reset.
        If TotGoDefault Then
            sString.Add(FormButton("otNoGoDefault", "UNDO Reset" & vbTab & "Configuration to Default Values", "Undo" & vbTab & "Reset Configuration" & vbTab & "to Default Values", "", "formbutton", True, -1))
        Else
            sString.Add(FormButton("otGoDefault", "Reset Configuration to Default Values", "Reset the Configuration" & vbTab & "to its Default Values", "", "formbutton", True, -1))
        End If
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        ' Header for the speaker client settings and the list of connected clients.
        sString.Add(HTML_StartCell("tableheader", 6, 3, True, 0))
        sString.Add("Speaker Clients")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, True, 0))
        sString.Add("Speaker Client network port (8737 and 8739 cannot be used): ")
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' The port is filled from TttsSpeakerPort; the numbers excluded in the label are not
        ' checked here.
        sString.Add(FormTextBox("", "ttsPort", TttsSpeakerPort.ToString, 6))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 4, 2, False, 0))
        sString.Add("Default Comma Separated Host:Instance List for Speak Commands (Leaving Blank = All Clients): " & vbNewLine)
        sString.Add("<br>" & vbNewLine & vbNewLine)
        sString.Add("&nbsp;&nbsp;Example: " & HTML_StartFont("#000080") & "BravoBex:Default, Kitchen:*, Bedroom:Daytime</font>" & vbNewLine)
        sString.Add("</td>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 2, 2, True, 0))
        ' The stored list is trimmed before display; a blank value means every client, as the
        ' label states.
        sString.Add(FormTextBox("", "DefaultSpeakerClients", TDefaultSpeakerClients.Trim, 40))
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1
        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
        ' Horizontal rule separating the settings from the list of connected hosts below.
        sString.Add("<hr noshade>" & vbNewLine)
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)

        sString.Add("<tr>")
        sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
        sString.Add("<b>Host : Instance</b>")
        sString.Add("</td>")
        sString.Add("</tr>" & vbNewLine)
        rowcount += 1

        ' Working variables for listing clients: myArray receives the split parts of each plugin
        ' client entry, and flag becomes True only when the plugin reports at least one client.
        Dim myArray() As String
        Dim remClient As RemoteHost
        Dim i As Integer
        Dim flag As Boolean = False

        Dim dictionary As Collections.SortedList = Nothing
        Dim dict As Collections.IDictionaryEnumerator
        Dim deLine As DictionaryEntry
        Dim de As String

        Dim olist As Object = Nothing

        ' The plugin is looked up by name and its ClientList is read late-bound; when the plugin
        ' is absent or its list is Nothing or empty, flag stays False.
        olist = hsiface.Plugin("HSTouch Server")
        If Not olist Is Nothing Then
            dictionary = olist.ClientList

            If Not dictionary Is Nothing Then
                If dictionary.Count > 0 Then flag = True
            End If
        End If

        ' The placeholder row appears only when there are no remote speech hosts and no plugin
        ' clients.
        If (gSpeech.REMSpeech.RemoteHostsListCount = 0) And (flag = False) Then
            sString.Add("<tr>")
            sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
            sString.Add("No clients connected")
            sString.Add("</td>")
            sString.Add("</tr>" & vbNewLine)
            rowcount += 1

        Else

            ' The loop below replaces this instance with each list entry in turn.
            remClient = New RemoteHost
            ' Walks every slot of the shared remote host array and shows only those marked valid,
            ' so unused slots are skipped.
            For i = 0 To UBound(clsREMSpeech.RemoteHostsList)
                remClient = clsREMSpeech.RemoteHostsList(i)
                If remClient.valid Then
                    sString.Add("<tr>")
                    sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
                    ' Host name, address and instance are HTML-encoded before being written, so
                    ' characters such as angle brackets in a name display as text instead of
                    ' markup.
                    sString.Add(System.Web.HttpUtility.HtmlEncode(remClient.hostname) & "&nbsp;(" & System.Web.HttpUtility.HtmlEncode(remClient.ipaddr) & ") : " & System.Web.HttpUtility.HtmlEncode(remClient.instance))
                    sString.Add("</td>")
                    sString.Add("</tr>" & vbNewLine)
                    rowcount += 1
                End If
            Next
            ' Plugin clients follow the remote hosts; the SortedList enumerator yields them in key
            ' order.
            If flag Then
                dict = dictionary.GetEnumerator
                Do While dict.MoveNext()
                    deLine = dict.Current
                    de = deLine.Value
                    ' Each stored value is split at colons, and the first two parts are shown as
                    ' host and instance: Kitchen:Tablet becomes Kitchen, the plugin label, then
                    ' Tablet; any further parts are ignored.
                    myArray = de.Split(":"c)
                    sString.Add("<tr>")
                    sString.Add(HTML_StartCell(trclass(rowcount Mod 2), 6, 2, True, 0))
                    sString.Add(System.Web.HttpUtility.HtmlEncode(myArray(0)) & "&nbsp;(HSTouch) : " & System.Web.HttpUtility.HtmlEncode(myArray(1)))
                    sString.Add("</td>")
                    sString.Add("</tr>" & vbNewLine)
                    rowcount += 1
                Loop
            End If
        End If
        ' Closes the second table; every section from the event log settings down is inside it.
        sString.Add("</table>" & vbNewLine)

        ' Returns everything accumulated in sString as the complete page body.
        GetConfPage_General = sString.value
    End Function


End Module
