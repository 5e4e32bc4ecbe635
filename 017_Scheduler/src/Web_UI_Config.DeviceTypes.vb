' Builds the HTML for the device-type configuration page and returns it as one string. It first
' lists the thermostat scripts (*.thm) in the scripts folder, then refreshes the working values
' through GetConfTempValues unless posted changes are still unsaved. Next it fills a device-type
' dropdown from TdvDeviceTypes, leaving out several built-in types. The form it emits is driven by
' shared module state: TdvW (the working device type and its Attributes bit flags), TdvNewName and
' TdvDelete. It shows rename and delete controls, warnings, one checkbox row per attribute flag
' and a check-changes button.
#Const GenDemo = False
Imports System.Web
Imports Scheduler.Classes
Imports System.Text

Partial Module Web_UI_Config

    ''' <summary>
    ''' pagetype is only passed on to GetConfTempValues, which takes it by reference as well.
    ''' </summary>
    Friend Function GetConfPage_Devtypes(ByRef pagetype As Short) As String

        Dim stb As New StringBuilder

        'depending on which page is called, we may need an alternate row background.

        Dim trbggrey As Integer = 0  'bgcolor shading is initially FALSE

        Dim sDev As String
        ' Thermostat script choices for the script dropdown; Name and Value are both the file
        ' name.
        Dim z() As Global_Enums.pair

        Dim yesNoPairs(1) As Global_Enums.pair
        yesNoPairs(0).Name = "Yes"
        yesNoPairs(0).Value = "YES"
        yesNoPairs(1).Name = "No"
        yesNoPairs(1).Value = "NO"
        Dim searchpattern As String
        Dim inputLine As String
        sDev = ""
        searchpattern = ""
        inputLine = ""
        ' From here on, any runtime error moves execution to the next statement instead of
        ' throwing, so a failed step leaves the page partly built rather than raising an error.
        On Error Resume Next
        searchpattern = gExePath & "\scripts\*.thm"
        Dim fcount As Integer
        ' Dir with a pattern returns the first matching file name, or an empty string when nothing
        ' matches; each later Dir() with no arguments returns the next match.
        inputLine = Dir(searchpattern, FileAttribute.Normal)


        ' Starting at -1 puts the first script at index 0; with two scripts, a.thm and b.thm, the
        ' loop fills z(0) and z(1) and leaves fcount at 1.
        fcount = -1
        Do Until inputLine = ""
            fcount = fcount + 1
            ReDim Preserve z(fcount)

            z(fcount).Name = inputLine
            z(fcount).Value = inputLine
            inputLine = Dir()
        Loop
        ' A blank entry is always appended after the scripts, so z holds at least one item even
        ' when the folder has none; in the two-script example it lands at z(2).
        fcount = fcount + 1
        ReDim Preserve z(fcount)

        z(fcount).Name = " "
        z(fcount).Value = " "

        ' Scount is the last index of z (the blank entry), so z holds Scount + 1 entries.
        Dim Scount As Integer = fcount

        'see if we should just put the posted values into the page values

        If bChanged And Not bConfigSaved Then
        Else
            ' if the page values are not changed, lets look around to see if another
            'configuration was done and grab the values from it.
            GetConfTempValues(pagetype)

        End If

        ' The first two dropdown slots are fixed: a placeholder with an empty value at index 0 and
        ' the new-type entry at index 1.
        Dim s0(1) As Global_Enums.pair

        s0(0).Name = "(Select Device Type)"
        s0(0).Value = ""
        s0(1).Name = "(New Device Type)"
        s0(1).Value = "(New Device Type)"

        Dim DevTypeSelectIndex As Integer = 0
        ' fcount is reused as the next free slot in s0, starting after the two fixed entries.
        fcount = 2
        For Each TDvdt As DeviceType In TdvDeviceTypes
            ' The array grows on every pass, including skipped types, so after the loop it can
            ' hold one unfilled slot past fcount; DevTypeSelectCount counts only the filled
            ' entries.
            ReDim Preserve s0(fcount)
            ' Comparisons are trimmed and lower-cased; thermostat, unknown and infrared types, and
            ' any type using the zstat.thm script, are left out of the dropdown.
            If TDvdt.dev_type.Trim.ToLower <> "z-wave thermostat" And TDvdt.script.Trim.ToLower <> "zstat.thm" And TDvdt.dev_type.Trim.ToLower <> "(unknown)" And TDvdt.dev_type.Trim.ToLower <> "infrared device" Then
                s0(fcount).Name = TDvdt.dev_type
                s0(fcount).Value = TDvdt.dev_type
                ' This comparison is exact and case-sensitive, and the length check stops a blank
                ' working type from matching a blank entry.
                If TdvW.dev_type = TDvdt.dev_type Then
                    If TdvW.dev_type.Trim.Length > 0 And TDvdt.dev_type.Trim.Length > 0 Then
                        DevTypeSelectIndex = fcount
                    End If
                End If
                fcount = fcount + 1
            End If
        Next
        Dim DevTypeSelectCount As Integer = fcount


        ' When no listed type matched, a working type named "New Device Type" selects index 1;
        ' otherwise index 0, the placeholder, stays selected.
        If DevTypeSelectIndex = 0 Then
                If TdvW.dev_type = "New Device Type" Then
                    DevTypeSelectIndex = 1
                End If
        End If

        '==========================================================================================================
        stb.Append(HTML_StartForm(""))

        stb.Append(HTML_StartTableAlign(0, 0, 50, 2))


        stb.Append("<tr>")


        stb.Append(HTML_StartCell("", 1, 2, True, 0))
        'make the dropdown
        stb.Append(FormDropDown("Device Type", "dtsel", s0, DevTypeSelectCount, DevTypeSelectIndex, True, False))
        stb.Append("</td>")



        ' The rename box and the delete toggle appear only when something other than the
        ' placeholder is selected; otherwise one cell spanning two columns keeps the row width.
        If DevTypeSelectIndex > 0 Then
            stb.Append(HTML_StartCell("", 1, 2, True, 0))
            stb.Append(FormTextBox("New Name:", "dvNewName", TdvNewName, 25))
            stb.Append("</td>")

            stb.Append(HTML_StartCell("", 1, 2, True, 0))
            ' The button follows TdvDelete, so the same slot offers either Delete or Do NOT
            ' Delete.
            If TdvDelete Then
                stb.Append(FormButton("dvUnDelete", "Do NOT Delete", "Do NOT delete this device type", "", "formbutton", True, -1))
            Else
                stb.Append(FormButton("dvDelete", "Delete", "Delete this device type", "", "formbutton", True, -1))
            End If
            stb.Append("</td>")
        Else
            stb.Append(HTML_StartCell("", 2, 2, True, 0))
            stb.Append("&nbsp;")
            stb.Append("</td>")
        End If


        stb.Append("</tr>" + vbCrLf)
        If TdvDelete Then
            stb.Append("<tr>")

            stb.Append(HTML_StartCell("", 3, 2, True, 0))
            stb.Append(HTML_StartFont("#FF0000"))
            stb.Append("This device type will be deleted when you press SAVE")

            stb.Append("</font>")


            stb.Append("</td>")

            stb.Append("</tr>" + vbCrLf)
        End If

        ' The duplicate check covers every device type, including those hidden from the dropdown,
        ' and ignores case and surrounding spaces, so "Lamp " clashes with an existing "lamp".
        If Len(TdvNewName.Trim) > 0 Then
            If DevTypeSelectIndex > 0 Then
                For Each TDvdt As DeviceType In TdvDeviceTypes
                    If TdvNewName.Trim.ToLower = TDvdt.dev_type.Trim.ToLower Then
                        stb.Append("<tr>")
                        stb.Append(HTML_StartCell("", 3, 2, True, 0))
                        stb.Append(HTML_StartFont("#FF0000"))

                        ' The name is HTML-encoded so it is shown as text rather than read as
                        ' markup.
                        stb.Append("The device type name " & HttpUtility.HtmlEncode(TdvNewName) & " cannot be used as it is a duplicate name.")

                        ' Clearing TdvNewName discards the rejected name; Exit For then stops
                        ' after the first match, so only one warning is shown.
                        TdvNewName = ""

                        stb.Append("</font>")


                        stb.Append("</td>")

                        stb.Append("</tr>" + vbCrLf)

                        Exit For
                    End If
                Next
            End If
        End If

        ' Flag tests mask Attributes with one DevAttr bit; a non-zero result means the flag is
        ' set.
        If (TdvW.Attributes And Enums.DevAttr.CanThermostat) > 0 Then
            If TdvW.script.Trim.Length = 0 Then
                stb.Append("<tr>")
                stb.Append(HTML_StartCell("", 3, 2, True, 0))
                stb.Append(HTML_StartFont("#FF0000"))
                stb.Append("Thermostat devices require a thermostat script to be selected.")
                stb.Append("</font>")
                stb.Append("</td>")
                stb.Append("</tr>" + vbCrLf)
            End If
        End If
        ' Closing the first table here puts the attribute rows in a separate table below.
        stb.Append("</table></div>" + vbCrLf)

        stb.Append(HTML_StartTableAlign(0, 0, 50, 2))

        If DevTypeSelectIndex > 0 Then
            ' A thermostat type shows only its checkbox and the script dropdown; the protocol and
            ' dimming rows are shown only for other types.
            If (TdvW.Attributes And Enums.DevAttr.CanThermostat) > 0 Then
                stb.Append("<tr>")

                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvTherm", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanThermostat) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append("Thermostat Device")
                stb.Append("</td>")

                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                Dim i As Integer
                ' Finds the entry matching the working script, trimmed and case-insensitive; an
                ' empty script matches the blank entry, and if nothing matches, i ends at Scount +
                ' 1, one past the last entry.
                For i = 0 To Scount
                    If LCase(Trim(TdvW.script)) = LCase(Trim(z(i).Value)) Then
                        Exit For
                    End If
                Next
                ' Scount + 1 is the number of entries in z, the blank entry included.
                stb.Append(FormDropDown("Thermostat Script", "dvThermScript", z, Scount + 1, i, False, False))

                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)

            Else

                stb.Append("<tr>")

                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvTherm", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanThermostat) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Thermostat Device")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1


                stb.Append("<tr>")

                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvStatusOnly", "True", IIf((TdvW.Attributes And Enums.DevAttr.StatusOnly) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Status Only")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1


                stb.Append("<tr>")

                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                ' This row reads the CanStatusOnly flag, while the Status Only row above reads
                ' StatusOnly.
                stb.Append(FormCheckBox("", "dvStatReq", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanStatusOnly) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Supports Status Requests")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvCompose", "True", IIf((TdvW.Attributes And Enums.DevAttr.CompProtocol) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses Compose Protocol")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvSmartLinc", "True", IIf((TdvW.Attributes And Enums.DevAttr.SmartLincProtocol) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses SmartLinc Protocol")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                ' Standard dimming shows as checked only when CanDim is set and neither the
                ' extended nor the preset flag is; for example, CanDim plus CanDim_PresetDim
                ' leaves this box unchecked and checks the preset box below.
                stb.Append(FormCheckBox("", "dvStdDim", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanDim) > 0 And (TdvW.Attributes And Enums.DevAttr.CanDimExtended) = 0 And (TdvW.Attributes And Enums.DevAttr.CanDim_PresetDim) = 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses Standard Dimming")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvPresetDim", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanDim_PresetDim) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses Preset-Dim Dimming")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvExtDim", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanDimExtended) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses Leviton Extended Data Dimming")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

                stb.Append("<tr>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 1, 2, True, 0))
                stb.Append(FormCheckBox("", "dvDirDim", "True", IIf((TdvW.Attributes And Enums.DevAttr.CanDimDirect) > 0, True, False), False))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(trclass(trbggrey), 2, 2, True, 0))
                stb.Append("Uses Other Type of Direct Dimming")
                stb.Append("</td>")

                stb.Append("</tr>" + vbCrLf)
                'flip the bgcolor for next row
                trbggrey = trbggrey Xor 1

            End If
        End If


        ' The check-changes button is offered only when a device type, existing or new, is
        ' selected.
        If DevTypeSelectIndex > 0 Then
            stb.Append("<tr>")

            stb.Append(HTML_StartCell(trclass(trbggrey), 3, 2, True, 0))


            stb.Append(FormGraphicInputButton("dvCheckChange", "/images/BravoBex/button_check_changes.gif", "Check", "Check your changes", ""))

            stb.Append("</td>")

            stb.Append("</tr>" + vbCrLf)
        End If


        stb.Append("</table></div>" + vbCrLf)

        ' This hidden field is posted with every submit of this form, always carrying the same
        ' constant text.
        stb.Append(AddHidden("stay_on_devtypes", "Hello"))



        Return stb.ToString

    End Function

End Module
