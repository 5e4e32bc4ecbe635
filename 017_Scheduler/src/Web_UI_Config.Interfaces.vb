' Builds the HTML for the interfaces part of the configuration page and returns it as one string.
' The Z-Wave helper writes first into the shared StringBuilder. Then come two header rows and one
' row per plug-in in gHSPI.TifList, showing X10, infrared and other-interface buttons, a COM port
' box, file name, version, license badge and status. Whether each capability counts as enabled
' depends on the plug-in's trimmed name appearing in sX10List, sIRList or sIOList. Registered
' links from gRegLinks and gRegConfLinks are added for configured plug-ins. The function ends with
' an install link, an optional script license link, the closing table tag and a hidden field.
Imports System.Text
Imports BravoBexAPI
Imports Scheduler.Classes
Imports Scheduler.Web_Server

Partial Module Web_UI_Config

    ''' <summary>
    ''' pagetype is only passed on to GetConfTempValues; the return value is the accumulated markup
    ''' of every row below.
    ''' </summary>
    Friend Function GetConfPage_Interfaces(ByRef pagetype As Short) As String
        Dim s As StringBuilder = New StringBuilder
        Dim plugin_status As String = ""
        ' found marks a plug-in as configured and is reset for each plug-in; it gates the extra
        ' links, the version refresh and the status text.
        Dim found As Boolean
        ' X10, IR and IO are each True only when the plug-in has the matching capability bit and
        ' its name gives a positive SearchList result in the matching list.
        Dim X10 As Boolean
        Dim IR As Boolean
        Dim IO As Boolean
        Dim PluginActive As Boolean

        ' rowalt indexes Web_UI.trclass for the row style; it is passed ByRef-style into the
        ' Z-Wave helper and then reset to 0 before the plug-in rows.
        Dim rowalt As Integer = 0

        Dim GeneralSettings As pair() = {New pair With {.Name = "Yes", .Value = "YES"}, _
                                            New pair With {.Name = "No", .Value = "NO"}}

        Dim plugin_config As String = ""

        ' With On Error Resume Next, a failing statement is skipped and its target keeps its
        ' earlier value, which is why variables are reset before lookups and Err is checked after
        ' reading obj_ref.Name.
        On Error Resume Next

        ' GetConfTempValues runs in every case except when bChanged is True and bConfigSaved is
        ' False.
        If bChanged = True And bConfigSaved = False Then
        Else
            GetConfTempValues(pagetype)
        End If

        'Begin interfaces

        GetConfPage_Interfaces_ZWave(s, rowalt)

        ' The section header spans CONF_PHONE columns.
        s.Append("<tr>")
        s.Append(HTML_StartCell("tableheader", CONF_PHONE, 3, True))
        s.Append("Plug-In Interfaces")
        s.Append(gcEndCell)
        s.Append(gcEndRow)

        s.Append("<tr>")
        s.Append(HTML_StartCell("tablecolumn", 1, 2))
        s.Append("Interface (Plug-In) Name")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("<font size=""1"">X10</font>")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("<font size=""1"">Infrared</font>")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("<font size=""1"">Other</font>")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("COM Port")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("File Name")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("Version")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("Current License Mode")
        s.Append(gcEndCell)

        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("Plug-In Status")
        s.Append(gcEndCell)

        s.Append(gcEndRow)

        ' In this second header row, one hint cell spans the X10, Infrared and Other columns, and
        ' a second hint sits over the Current License Mode column.
        s.Append("<tr>")
        s.Append(HTML_StartCell("tablecolumn", 1, 2))
        s.Append("&nbsp;")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 3, 3))
        s.Append(HTML_StartFont("#FF0000") & "<font size=""1"">(Click to Change)</font></font>")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("&nbsp;")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("&nbsp;")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("&nbsp;")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append(HTML_StartFont("#FF0000") & "<font size=""1"">(Click to Change)</font></font>")
        s.Append(gcEndCell)
        s.Append(HTML_StartCell("tablecolumn", 1, 3))
        s.Append("&nbsp;")
        s.Append(gcEndCell)
        s.Append(gcEndRow)

        rowalt = 0
        Dim LinkName As String = ""
        Dim LinkURL As String = ""
        Dim PlugInConfURL As String = ""
        Dim PlugInConfLinkText As String = ""
        Dim count, n As Integer
        Dim objDict As DictionaryEntry
        Dim nRegLinks As RegLinks
        Dim PluginInfo As clsPlugInfo
        Dim Plugin As Object

        ' The old count is captured before FindInterfacesCount runs so the comparison can tell
        ' whether gIFCount changed.
        count = gHSPI.gIFCount
        gHSPI.FindInterfacesCount()
        If Not gHSPI.gIFCount = count Then
            'New interface was either added or removed. Rescan all interfaces so that the correct PlugInInterface data structure entry point is obtained.
            gHSPI.FindInterfaces(True)
        End If
        ' Rows are taken by index from 0 to Count - 1; an empty TifList produces no plug-in rows,
        ' only the closing rows.
        For n = 0 To gHSPI.TifList.Count - 1
            PluginInfo = gHSPI.TifList.GetByIndex(n)
            found = False
            X10 = False
            IR = False
            IO = False

            ' Capabilities is a bit mask, so the And test is nonzero only when the HS_CAP_X10 bit
            ' is set; the name must also be found in sX10List.
            If (PluginInfo.Capabilities And ePlugInCapabilities.HS_CAP_X10) > 0 Then
                If SearchList(sX10List.Trim, PluginInfo.PluginName.Trim) > 0 Then
                    X10 = True
                End If
            End If

            If (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_IR) > 0 Then
                If SearchList(sIRList.Trim, PluginInfo.PluginName.Trim) > 0 Then
                    IR = True
                End If
            End If

            If (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_INTERFACE) > 0 Then
                If SearchList(sIOList.Trim, PluginInfo.PluginName.Trim) > 0 Then
                    IO = True
                End If
            End If

            'Put plug-in name and status.

            s.Append("<tr>")
            ' A plug-in counts as configured when it is the selected X10 interface, the selected
            ' IR interface, or listed in sIOList, regardless of its capability bits.
            If PluginInfo.PluginName.Trim = gSelectedX10Interface Or PluginInfo.PluginName.Trim = gSelectedIRInterface Or SearchList(sIOList.Trim, PluginInfo.PluginName.Trim) > 0 Then 'configured plug-ins (X10, IR, IO)
                found = True
            End If

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            s.Append(PluginInfo.PluginName.Trim)
            If found = True Then
                ' Every non-empty gRegLinks slot whose object name or plugin_name equals this
                ' plug-in's name adds its own link, so several matches give several links under
                ' the name.
                For nn As Integer = 0 To gRegLinksCount - 1
                    If Not gRegLinks(nn) Is Nothing Then
                        nRegLinks = gRegLinks(nn)
                        LinkName = ""
                        LinkURL = ""
                        ' Err is cleared first so that a failure reading obj_ref.Name can be
                        ' detected; LinkName is then emptied, leaving only the plugin_name
                        ' comparison.
                        Err.Clear()
                        LinkName = Trim(nRegLinks.obj_ref.Name)
                        If Not (Err.Number = 0) Then
                            LinkName = ""
                            Err.Clear()
                        End If

                        LinkURL = nRegLinks.plugin_name.Trim

                        If LinkName = PluginInfo.PluginName.Trim Or LinkURL = PluginInfo.PluginName.Trim Then
                            LinkName = ""
                            LinkURL = ""
                            ' Both variables are reused here: LinkName receives the link target
                            ' and LinkURL receives the link text, and both must be non-blank for a
                            ' link to be written.
                            LinkName = nRegLinks.obj_ref.link
                            LinkURL = nRegLinks.obj_ref.linktext
                            If LinkName.Trim.Length > 0 And LinkURL.Trim.Length > 0 Then

                                s.Append("<br>&nbsp;&nbsp;&nbsp;&nbsp;")
                                s.Append(AddLink(LinkName, LinkURL))
                            End If

                        End If
                    End If

                Next
            End If

            'Check for registered links(s) with no interface instance plugs

            PlugInConfURL = ""
            ' Both values are cleared for each plug-in so that one plug-in's configuration URL is
            ' never carried over to the next row.
            PlugInConfLinkText = ""
            ' Only the first gRegConfLinks entry that matches and has a non-blank link is used
            ' (Exit For); its URL replaces the local configure button in all three capability
            ' columns.
            If found = True Then
                For Each objDict In gRegConfLinks
                    nRegLinks = objDict.Value
                    If Not nRegLinks Is Nothing Then
                        LinkName = ""
                        LinkURL = ""
                        Err.Clear()
                        LinkName = Trim(nRegLinks.obj_ref.Name)
                        If Not (Err.Number = 0) Then
                            LinkName = ""
                            Err.Clear()
                        End If

                        LinkURL = nRegLinks.plugin_name.Trim

                        If LinkName = PluginInfo.PluginName.Trim Or LinkURL = PluginInfo.PluginName.Trim Then
                            LinkName = ""
                            LinkURL = ""
                            LinkName = nRegLinks.obj_ref.link
                            LinkURL = nRegLinks.obj_ref.linktext
                            If LinkName.Trim.Length > 0 Then
                                PlugInConfURL = LinkName
                                PlugInConfLinkText = LinkURL
                                Exit For
                            End If
                        End If
                    End If

                Next

            End If

            s.Append(gcEndCell) 'plug-in name

            Plugin = Nothing
            ' Plugin is set to Nothing first, so if the plugin_coll lookup fails under On Error
            ' Resume Next, the plug-in is shown as inactive rather than reusing the previous row's
            ' object.
            Plugin = hsiface.plugin_coll(PluginInfo.PluginName)
            If Plugin Is Nothing Then
                PluginActive = False
            Else
                PluginActive = True
            End If

            'Put enable/disable buttons by plug-in

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 3))
            ' Each capability column follows the same pattern. When enabled, it shows a DISABLE
            ' button and, for an active plug-in, a configure entry. When not enabled, it shows a
            ' DENABLE button only if the capability bit is set; otherwise the cell is empty.
            ' Button names are the action prefix plus the HTML-encoded plug-in name.
            If X10 = True Then
                s.Append(FormGraphicInputButton("DISABLE-XT-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/X-On.gif", "OFF", "Disable this X-10 Interface", ""))

                'Check if there is an icon provided to configure this.
                If PluginActive Then
                    If PlugInConfURL = "" Then
                        If glastiplogin = gHostIP Or glastiplogin = "127.0.0.1" Then
                            s.Append("<br>" & FormGraphicInputButton("CONFIG-XT-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/X-Config.gif", "", "Configure this X-10 Interface", ""))
                        End If
                    Else
                        s.Append("<br><a href=""" & PlugInConfURL & """><img src=""/images/BravoBex/X-Config.gif"" alt=""Configure this X-10 Interface"" border=""0""></a>")
                    End If
                End If

            Else
                If (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_X10) > 0 Then
                    s.Append(FormGraphicInputButton("DENABLE-XT-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/X-Off.gif", "ON", "Enable this X-10 Interface", ""))
                End If
            End If
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 3))
            ' Same logic as the X10 column, using the HS_CAP_IR bit, the IR prefixes and the I-
            ' images.
            If IR = True Then
                s.Append(FormGraphicInputButton("DISABLE-IR-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/I-On.gif", "OFF", "Disable this Infrared Interface", ""))

                'Check if there is an icon provided to configure this.
                If PluginActive Then
                    If PlugInConfURL = "" Then
                        If glastiplogin = gHostIP Or glastiplogin = "127.0.0.1" Then

                            s.Append("<br>" & FormGraphicInputButton("CONFIG-IR-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/I-Config.gif", "", "Configure this Infrared Interface", ""))
                        End If
                    Else

                        s.Append("<br><a href=""" & PlugInConfURL & """><img src=""/images/BravoBex/I-Config.gif"" alt=""Configure this Infrared Interface"" border=""0""></a>")
                    End If
                End If

            Else
                If (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_IR) > 0 Then
                    s.Append(FormGraphicInputButton("DENABLE-IR-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/I-Off.gif", "ON", "Enable this Infrared Interface", ""))
                End If
            End If
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 3))
            ' Same logic again for general interfaces, using HS_CAP_INTERFACE and the IO prefixes.
            If IO = True Then
                s.Append(FormGraphicInputButton("DISABLE-IO-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/O-On.gif", "OFF", "Disable this Interface", ""))

                'Check if there is an icon provided to configure this.
                If PluginActive Then
                    If PlugInConfURL = "" Then
                        If glastiplogin = gHostIP Or glastiplogin = "127.0.0.1" Then

                            s.Append("<br>" & FormGraphicInputButton("CONFIG-IO-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/O-Config.gif", "", "Configure this Interface", ""))
                        End If
                    Else

                        s.Append("<br><a href=""" & PlugInConfURL & """><img src=""/images/BravoBex/O-Config.gif"" alt=""Configure this Interface"" border=""0""></a>")
                    End If
                End If
            Else
                If (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_INTERFACE) > 0 Then
                    s.Append(FormGraphicInputButton("DENABLE-IO-" & System.Web.HttpUtility.HtmlEncode(PluginInfo.PluginName), "/images/BravoBex/O-Off.gif", "ON", "Enable this Interface", ""))

                End If

            End If
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2))
            ' The first matching branch decides the COM port cell. An X10 plug-in shows gComPort
            ' in TXComport, and an IR plug-in shows the ircomport setting (default 1) in
            ' TIComport. Names containing "USB" fall through to the later branches.
            If SearchList(sX10List, PluginInfo.PluginName) > 0 And (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_X10) > 0 And InStr(PluginInfo.PluginName, "USB") = 0 Then 'no com port options for USB type interface
                s.Append(FormTextBox("", "TXComport", CStr(gComPort), 2))
            ElseIf SearchList(sIRList, PluginInfo.PluginName) > 0 And (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_IR) > 0 And InStr(PluginInfo.PluginName, "USB") = 0 Then 'no com port options for USB type interface
                Dim value As String = ""
                value = GetConfigSetting("AutoHome", "Settings", "ircomport", 1)
                s.Append(FormTextBox("", "TIComport", value, 2))
            ElseIf (SearchList(sIOList.Trim, PluginInfo.PluginName.Trim) > 0) And (PluginInfo.Capabilities And BravoBexAPI.ePlugInCapabilities.HS_CAP_INTERFACE) > 0 Then
                ' For other interfaces, a box appears only when HSCOMPort is set. The field is
                ' named TOComport__ plus the trimmed name, and its value comes from the COMPort_
                ' plus name setting with default "1".
                If PluginInfo.HSCOMPort Then
                    Dim value As String = ""

                    value = GetConfigSetting("AutoHome", "Settings", "COMPort_" & PluginInfo.PluginName.Trim, "1")

                    s.Append(FormTextBox("", "TOComport__" & PluginInfo.PluginName.Trim, value, 2))
                Else
                    s.Append("N/A")
                End If
            Else
                s.Append("N/A")
            End If
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            s.Append(PluginInfo.FileName.Trim)
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            If found = True Then
                ' The version is re-read from the file under gExePath only for configured plug-ins
                ' and stored back into PluginInfo; other plug-ins show whatever PlugVersion
                ' already holds.
                PluginInfo.PlugVersion = GetVersionInfo(gExePath & "\" & PluginInfo.FileName)
            End If
            s.Append(PluginInfo.PlugVersion)
            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            ' AccessLevel 1 shows the included badge. Any other value asks GetRegistrationStatus
            ' and picks a badge image, and every non-included badge links to the /hslf page at an
            ' anchor built from RemoveSpaces of the plug-in name.
            If PluginInfo.AccessLevel = 1 Then 'license included
                s.Append("<img border=""0"" src=""/images/BravoBex/button_included.gif"" alt=""License Included"">")
            Else
                Select Case clsRegister.GetRegistrationStatus(PluginInfo.PluginName, False)
                Case clsRegister.LicensingStatus.Registered
                    s.Append(AddLink("/hslf?bShowAll=True#" & RemoveSpaces(PluginInfo.PluginName), "", "/images/BravoBex/button_registered.gif", 0))
                Case clsRegister.LicensingStatus.Trial
                    s.Append(AddLink("/hslf?bShowAll=True#" & RemoveSpaces(PluginInfo.PluginName), "", "/images/BravoBex/button_trial.gif", 0))
                Case clsRegister.LicensingStatus.Expired
                    s.Append(AddLink("/hslf?bShowAll=True#" & RemoveSpaces(PluginInfo.PluginName), "", "/images/BravoBex/button_unregistered.gif", 0))
                Case Else
                    s.Append(AddLink("/hslf?bShowAll=True#" & RemoveSpaces(PluginInfo.PluginName), "", "/images/BravoBex/button_unknown.gif", 0))

                End Select
            End If

            s.Append(gcEndCell)

            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            If found = True Then
                plugin_status = Nothing
                ' plugin_status is reset to Nothing so a failed lookup leaves it empty. A
                ' PLLicError entry for the plug-in takes precedence; only without one is
                ' InterfaceStatus consulted.
                plugin_status = gHSPI.PLLicError.Item(PluginInfo.PluginName)

                If plugin_status Is Nothing Then
                    Dim ifStatus As Integer
                    ifStatus = gHSPI.InterfaceStatus(PluginInfo.PluginName).intStatus
                    ' Codes 0 to 3 map to fixed texts, and any other code is shown raw; for
                    ' example, 7 becomes "Status=7".
                    Select Case ifStatus
                        Case 0
                            s.Append("Interface OK")
                        Case 1
                            s.Append("Communication Problem")
                        Case 2
                            s.Append("Error Initializing")
                        Case 3
                            s.Append("Not Ready")
                        Case Else
                            s.Append("Status=" & ifStatus.ToString)
                    End Select

                Else
                    s.Append(plugin_status)
                End If
            Else
                ' Plug-ins that are not configured get a blank status cell.
                s.Append("&nbsp;")
            End If

            s.Append(gcEndCell)

            s.Append(gcEndRow)
            ' Incrementing per plug-in makes trclass vary from row to row; the closing rows reuse
            ' the final value.
            rowalt += 1
        Next


        s.Append("<tr>")
        s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
        s.Append(AddLink("/updater/updater.aspx", "Install More Interfaces"))
        s.Append(gcEndCell)
        ' The empty second cell spans CONF_WEBUSERS columns to fill out the row.
        s.Append(HTML_StartCell(Web_UI.trclass(rowalt), CONF_WEBUSERS, 2, True))
        s.Append(gcEndCell)
        s.Append(gcEndRow)

        ' The Script Licenses row appears only when gHSPI.ScriptLicList has at least one entry.
        If gHSPI.ScriptLicList.Count > 0 Then
            s.Append("<tr>")
            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), 1, 2, True))
            s.Append(AddLink("/hslf", "Script Licenses"))
            s.Append(gcEndCell)
            s.Append(HTML_StartCell(Web_UI.trclass(rowalt), CONF_WEBUSERS, 2, True))
            s.Append(gcEndCell)
            s.Append(gcEndRow)
        End If

        s.Append("</table>" & vbCrLf) 'End Table

        ' Stay on the same Tab when page is reloaded.
        s.Append(AddHidden("stay_on_interfaces", "Hello"))

        ' Assigning to the function name sets the return value: all markup appended since the
        ' Z-Wave helper ran.
        GetConfPage_Interfaces = s.ToString
    End Function

End Module
