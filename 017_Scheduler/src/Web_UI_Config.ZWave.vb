' Builds the Z-Wave section of the configuration page as HTML table rows appended to the shared
' StringBuilder. The main interface row comes first. It is followed by one row per remote
' interface held in the TgZWInterfaceRemote array, and then a drop-down for adding another remote.
' Current settings are read from the Tg globals to preselect drop-downs and fill text boxes. Live
' status cells (home ID, node count, controller mode) appear only when gZwaveInitialized is set,
' and blank cells take their place otherwise. The caller's row counter is toggled between rows to
' alternate the trclass styling and is passed back ByRef.
Option Strict Off
Option Explicit On
Imports System.Text
Partial Module Web_UI_Config

    'remote ZWave interfaces

    Private Sub GetConfPage_Interfaces_ZWave(ByRef bup As System.Text.StringBuilder, ByRef row As Integer)

        Dim iSelected As Integer
        Dim iFace As Integer

        Dim ZWaveDisabledSelected As String = ""

        Dim pair_answers() As pair

        ' Fourteen slots (0 to 13) list the interface types. Each Name equals its Value, so the
        ' text shown is the text submitted, and the matching loops below compare stored settings
        ' against the same strings.
        Dim ZWInterfaceList(13) As pair

        ZWInterfaceList(0).Name = "None"
        ZWInterfaceList(0).Value = "None"
        ZWInterfaceList(1).Name = "BravoBex USB ZU0100-001"
        ZWInterfaceList(1).Value = "BravoBex USB ZU0100-001"
        ZWInterfaceList(2).Name = "BravoBex Z-Troller Serial"
        ZWInterfaceList(2).Value = "BravoBex Z-Troller Serial"
        ZWInterfaceList(3).Name = "COM Port"
        ZWInterfaceList(3).Value = "COM Port"
        ZWInterfaceList(4).Name = "Ethernet"
        ZWInterfaceList(4).Value = "Ethernet"
        ZWInterfaceList(5).Name = "Aspire RF USB Controller"
        ZWInterfaceList(5).Value = "Aspire RF USB Controller"
        ZWInterfaceList(6).Name = "Cooper Aspire RF232"
        ZWInterfaceList(6).Value = "Cooper Aspire RF232"
        ZWInterfaceList(7).Name = "SmartStick or WDUSB-10"
        ZWInterfaceList(7).Value = "SmartStick or WDUSB-10"
        ZWInterfaceList(8).Name = "Aeon Labs USB Stick"
        ZWInterfaceList(8).Value = "Aeon Labs USB Stick"
        ZWInterfaceList(9).Name = "Intermatic HA22 USB Stick"
        ZWInterfaceList(9).Value = "Intermatic HA22 USB Stick"
        ' The last entries are placed at indices given by named constants rather than literal
        ' numbers, so their positions depend on those constants' values.
        ZWInterfaceList(CONF_POWERFAIL).Name = "TrickleStar USB Stick"
        ZWInterfaceList(CONF_POWERFAIL).Value = "TrickleStar USB Stick"
        ZWInterfaceList(CONF_WEBUSERS).Name = "ACT HomePro ZCS Series"
        ZWInterfaceList(CONF_WEBUSERS).Value = "ACT HomePro ZCS Series"
        ZWInterfaceList(CONF_PHONE).Name = "HomePro ZCU201 on COM Port"
        ZWInterfaceList(CONF_PHONE).Value = "HomePro ZCU201 on COM Port"

        ' ReDim with upper bound 1 creates exactly two elements, indices 0 and 1, for the Yes/No
        ' pair used by the polling-error drop-down.
        ReDim pair_answers(1)

        pair_answers(0).Name = "Yes"
        pair_answers(0).Value = "True"

        pair_answers(1).Name = "No"
        pair_answers(1).Value = "False"

        bup.Append(HTML_StartTable(0, 2, 100))

        bup.Append("<tr>")
        ' The header cell reuses CONF_PHONE as one of its HTML_StartCell arguments, so changing
        ' that constant also changes this header cell.
        bup.Append(HTML_StartCell("tableheader", CONF_PHONE, 3, True, 0))
        bup.Append("Built-In Interfaces")
        bup.Append("</td>")
        bup.Append("</tr>" & vbCrLf)

        '***** FIRST INTERFACE IS DEFAULT, AND MUST BE PRESENT ****

        bup.Append("<tr>")
        bup.Append(HTML_StartCell("tablecolumn", 1, 2, False, 0))
        bup.Append("Z-Wave Interface")
        bup.Append("</td>")

        ' Column headings are written only when the controller is initialized, because only then
        ' do the data rows below carry the matching status cells. Otherwise a single blank heading
        ' cell covers that space.
        If gZwaveInitialized Then
            GetConfPage_Interfaces_ZWave_ColumnHeadings(bup)
        Else
            bup.Append(HTML_StartCell("tablecolumn", 9, 3, False, 0))
            bup.Append("&nbsp;")
            bup.Append("</td>")
        End If

        bup.Append("</tr>" & vbCrLf)

        bup.Append("<tr>")

        bup.Append(HTML_StartCell(trclass(row), 1, 2, True, 0))

        ' This finds the list position of the saved main interface. If nothing matches, iSelected
        ' keeps its default of 0 and the drop-down shows "None". For example, a saved value of
        ' "Ethernet" selects index 4.
        For iFace = 0 To UBound(ZWInterfaceList)
            If ZWInterfaceList(iFace).Value = TgSelectedZwaveInterface Then
                iSelected = iFace
                Exit For
            End If
        Next

        bup.Append(FormDropDown("", "ZWIFACE", ZWInterfaceList, 13, iSelected, True, False))
        bup.Append("</td>")

        bup.Append(HTML_StartCell(trclass(row), 3, 2, True, 0))
        bup.Append("(Main Interface)")
        bup.Append("</td>")

        bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))

        '****IP ADDRESS OR COM PORT******
        If TgSelectedZwaveInterface = "Ethernet" Then
            ' The IP address box is shown only for the Ethernet interface; every other type leaves
            ' this cell blank.
            bup.Append(FormTextBox("IP Address:", "gZwaveIPAddress", TgZwaveIPAddress, 20))
        Else
            bup.Append("&nbsp;")
        End If
        bup.Append("</td>")

        bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))
        If TgSelectedZwaveInterface = "Ethernet" Then
            bup.Append(FormTextBox("Network Port (LS100=6001, Global Cache=4999):", "gZwaveEthernetPort", TgZwaveEthernetPort.ToString, 5))
        Else
            ' These interface types are configured by COM port, so they get a port box filled from
            ' TgSelectedZwaveComPort. Ethernet was handled above, and any other value (None or an
            ' unlisted USB type) leaves this cell blank.
            If TgSelectedZwaveInterface = "COM Port" Or TgSelectedZwaveInterface = "BravoBex Z-Troller Serial" Or TgSelectedZwaveInterface = "Aeon Labs USB Stick" Or TgSelectedZwaveInterface = "Intermatic HA22 USB Stick" Or TgSelectedZwaveInterface = "TrickleStar USB Stick" Or TgSelectedZwaveInterface = "ACT HomePro ZCS Series" Or TgSelectedZwaveInterface = "Cooper Aspire RF232" Or TgSelectedZwaveInterface = "HomePro ZCU201 on COM Port" Then
                bup.Append(FormTextBox("COM Port:", "ZWaveComPort", CStr(TgSelectedZwaveComPort), 5))
            Else
                bup.Append("&nbsp;")
            End If
        End If
        bup.Append("</td>")

        If gZwaveInitialized Then

            bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))
            ' HomeID and NodeCount are joined as "HomeID / count", matching the "Home ID / Nodes"
            ' heading.
            bup.Append(gZwave.zwave1.HomeID & " / " & gZwave.zwave1.NodeCount.ToString)
            bup.Append("</td>")

            bup.Append(HTML_StartCell(trclass(row), 1, 3, False, 0))
            bup.Append(AddLink("/mnzw", "", "/images/BravoBex/zwManage-n.gif", 0, 0, ""))
            bup.Append("<br>" & vbCrLf)
            ' The status text depends on the controller mode. The firmware line is added only for
            ' a primary controller for which IsZTroller() returns true. Any mode other than
            ' primary or secondary prints "Mode: Unknown".
            If gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_SECONDARY Then
                bup.Append("Secondary Controller ID=" & gZwave.zwave1.NodeID)
            ElseIf gZwave.zwave1.m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then
                bup.Append("Primary Controller ID=" & gZwave.zwave1.NodeID)
                'added primary controller firmware version
                If gZwave.zwave1.IsZTroller() Then
                    bup.Append("<br>" & vbCrLf)
                    bup.Append("Firmware Version: " & gZwave.zwave1.FWVersion)
                End If
            Else
                bup.Append("Mode: Unknown")
            End If
            bup.Append("</td>")

            bup.Append(HTML_StartCell(trclass(row), 1, 3, False, 0))
            bup.Append(AddFuncLink("/zwho", "Node Info", False))
            bup.Append("</td>")

        Else
            ' When the controller is not initialized, a single empty cell fills the space of the
            ' three status cells so the row stays aligned with the table.
            bup.Append(HTML_StartCell(trclass(row), 5, 3, False, 0))
            bup.Append("&nbsp;")
            bup.Append("</td>")
        End If
        bup.Append("</tr>" & vbCrLf)

        bup.Append("<tr>")
        bup.Append(HTML_StartCell("", 9, 2, True, 0))
        bup.Append("Log Z-Wave Polling (Status Request) Errors: ")
        ' The Boolean setting maps to a drop-down index: True gives index 0 ("Yes") and False
        ' gives index 1 ("No").
        bup.Append(FormDropDown("", "LogZWPollErrors", pair_answers, pair_answers.Length, CInt(IIf(TgLogZWPollErrors, 0, 1)), False, False))
        bup.Append("</td>")
        bup.Append("</tr>" & vbCrLf)

        '*****ADDITIONAL INTERFACES*Remote*****
        Try

            ' If no remote interfaces are configured, the loop is skipped and only the separator
            ' and "Add a Remote Interface" row are emitted.
            If Not TgZWInterfaceRemote Is Nothing Then

                For iFace = 0 To UBound(TgZWInterfaceRemote)

                    ' XOR with 1 flips row between 0 and 1, so consecutive remotes alternate
                    ' styles. For example, a starting row of 0 gives the first remote style 1 and
                    ' the second style 0. Because row is ByRef, the caller sees the final parity.
                    row = row Xor 1

                    bup.Append("<tr>")
                    bup.Append(HTML_StartCell("", 9, 2, True, 0))
                    bup.Append("<hr noshade>")
                    bup.Append("</td>")
                    bup.Append("</tr>" & vbCrLf)

                    bup.Append("<tr>")
                    bup.Append(HTML_StartCell(trclass(row), 1, 2, True, 0))

                    ' iSelected is reset for each remote so that a remote whose value matches no
                    ' list entry shows "None" instead of the previous remote's selection.
                    iSelected = 0
                    For iIFace As Integer = 0 To UBound(ZWInterfaceList)
                        If ZWInterfaceList(iIFace).Value = TgZWInterfaceRemote(iFace) Then
                            iSelected = iIFace
                            Exit For
                        End If
                    Next

                    ' Form field names carry the remote's array index as a suffix, so each
                    ' remote's drop-down and text boxes have distinct names on the page.
                    bup.Append(FormDropDown("Remote Interface " & (iFace + 1).ToString, "ZWIFACEREMOTE_" & iFace.ToString, ZWInterfaceList, 5, iSelected, True, False))
                    bup.Append("</td>")

                    If gZwaveInitialized Then

                        ' The per-remote detail cells need the remote API array. If it is absent,
                        ' one wide empty cell is written instead.
                        If TGZWAPIRemote IsNot Nothing Then

                            bup.Append(HTML_StartCell(trclass(row), 3, 3, True, 0))
                            bup.Append(FormTextBox("Location or Name:", "ZWaveFriendlyRemote_" & iFace.ToString, TgZWInterfaceFriendlyRemote(iFace), 20))
                            bup.Append("</td>")

                            bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))

                            '*****CAPTURE IP ADDRESS OR COM PORT*****
                            If TgZWInterfaceRemote(iFace) = "Ethernet" Then
                                bup.Append(FormTextBox("IP Address:", "gZwaveIPAddressRemote_" & iFace.ToString, TgZWIPAddressRemote(iFace), 20))
                            Else
                                bup.Append("&nbsp;")
                            End If
                            bup.Append("</td>")

                            bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))
                            If TgZWInterfaceRemote(iFace) = "Ethernet" Then
                                bup.Append(FormTextBox("Network Port (LS100=6001, Global Cache=4999):", "gZwaveEthernetPortRemote_" & iFace.ToString, TgZWEthernetPortRemote(iFace).ToString, 5))
                            Else
                                If TgZWInterfaceRemote(iFace) = "COM Port" Or TgZWInterfaceRemote(iFace) = "BravoBex Z-Troller Serial" Or TgZWInterfaceRemote(iFace) = "Aeon Labs USB Stick" Or TgZWInterfaceRemote(iFace) = "Intermatic HA22 USB Stick" Or TgZWInterfaceRemote(iFace) = "TrickleStar USB Stick" Or TgZWInterfaceRemote(iFace) = "ACT HomePro ZCS Series" Or TgZWInterfaceRemote(iFace) = "Cooper Aspire RF232" Or TgZWInterfaceRemote(iFace) = "HomePro ZCU201 on COM Port" Then
                                    bup.Append(FormTextBox("COM Port:", "ZWaveComPortRemote_" & iFace.ToString, TgZWComPortRemote(iFace).ToString, 5))
                                Else
                                    bup.Append("&nbsp;")
                                End If
                            End If
                            bup.Append("</td>")

                            ' Home ID, node count and mode are shown only for a remote whose API
                            ' object reports Initialized. Otherwise one empty cell covers those
                            ' columns.
                            If TGZWAPIRemote(iFace).Initialized = True Then

                                bup.Append(HTML_StartCell(trclass(row), 1, 3, True, 0))
                                bup.Append(TGZWAPIRemote(iFace).HomeID)
                                bup.Append(" / ")
                                bup.Append(TGZWAPIRemote(iFace).NodeCount.ToString)
                                bup.Append("</td>")

                                bup.Append(HTML_StartCell(trclass(row), 1, 3, False, 0))

                                If TGZWAPIRemote(iFace).m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_SECONDARY Then
                                    bup.Append("Secondary Controller ID=" & TGZWAPIRemote(iFace).NodeID)
                                ElseIf TGZWAPIRemote(iFace).m_ControllerMode = ZwaveAPI.controller_mode_values.CONTROLLER_PRIMARY Then
                                    bup.Append("Primary Controller ID=" & TGZWAPIRemote(iFace).NodeID)
                                    'added primary controller firmware version
                                    If Not String.IsNullOrEmpty(TGZWAPIRemote(iFace).FWVersion) Then
                                        bup.Append("<br>Firmware Version: " & TGZWAPIRemote(iFace).FWVersion)
                                    End If

                                Else
                                    bup.Append("Mode: Unknown")
                                End If
                                bup.Append("</td>")

                                ' Remotes have no Node Info link, so this column gets a
                                ' non-breaking space to keep the row's cell count.
                                bup.Append(HTML_StartCell(trclass(row), 1, 3, False, 0))
                                bup.Append("&nbsp;")
                                bup.Append("</td>")
                            Else
                                bup.Append(HTML_StartCell(trclass(row), 5, 3, False, 0))
                                bup.Append("</td>")
                            End If

                        Else
                            bup.Append(HTML_StartCell(trclass(row), 9, 3, False, 0))
                            bup.Append("</td>")
                        End If

                    Else
                        bup.Append(HTML_StartCell(trclass(row), 9, 3, False, 0))
                        bup.Append("</td>")
                    End If

                    bup.Append("</tr>" & vbCrLf)

                Next

            End If

            ' The row style is toggled once more so that the add row differs in style from the
            ' last remote row, or from the main section when there are no remotes.
            row = row Xor 1

            bup.Append("<tr>")
            bup.Append(HTML_StartCell("", 9, 2, True, 0))
            bup.Append("<hr noshade>")
            bup.Append("</td>")
            bup.Append("</tr>" & vbCrLf)

            bup.Append("<tr>")
            bup.Append(HTML_StartCell(trclass(row), 1, 2, True, 0))
            ' The add drop-down always starts at index 0 ("None"), so nothing is added unless
            ' another type is chosen.
            bup.Append(FormDropDown("Add a Remote Interface:", "ZWIFACE_ADD_ONE", ZWInterfaceList, 5, 0, True, False))
            bup.Append("</td>")

            bup.Append(HTML_StartCell(trclass(row), 8, 3, False, 0))
            bup.Append("&nbsp;")
            bup.Append("</td>")

            bup.Append("</tr>" & vbCrLf)

            bup.Append("" & vbCrLf)

        Catch ex As Exception
            ' An exception anywhere in the remote section is logged and swallowed. Rows appended
            ' before the failure stay in bup, and the rows after it are not written.
            WriteMon("Error", "Exception building configuration page for additional ZWave interfaces: " & ex.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Writes six heading cells (location, IP address, port, home ID/nodes, status, node info).
    ''' These line up with the cells the main interface row emits when initialized. The method is
    ''' called only in that case.
    ''' </summary>
    Private Sub GetConfPage_Interfaces_ZWave_ColumnHeadings(ByRef bup As System.Text.StringBuilder)

        'laying down the column headings for ZWAVE
        bup.Append(HTML_StartCell("tablecolumn", 3, 3, False, 0))
        bup.Append("Location")
        bup.Append("</td>")

        bup.Append(HTML_StartCell("tablecolumn", 1, 3, False, 0))
        bup.Append("IP Address")
        bup.Append("</td>")

        bup.Append(HTML_StartCell("tablecolumn", 1, 3, False, 0))
        bup.Append("IP or COM Port")
        bup.Append("</td>")

        bup.Append(HTML_StartCell("tablecolumn", 1, 3, False, 0))
        bup.Append("Home ID / Nodes")
        bup.Append("</td>")

        bup.Append(HTML_StartCell("tablecolumn", 1, 3, False, 0))
        bup.Append("Status")
        bup.Append("</td>")

        bup.Append(HTML_StartCell("tablecolumn", 1, 3, False, 0))
        bup.Append("Node Info")
        bup.Append("</td>")

    End Sub

End Module
