' Applies one bulk operation from a posted device form to a list of devices. It first scans the
' form's name/value pairs for a "doit" trigger, the operation name, a comma-separated list of
' device refs, and the target location or export file. For move, move2, copy, hide, unhide and
' delete, it looks up each ref in DeviceListSL under "K" plus the ref, changes the device and
' records the change through SaveConfigItem and DV_Request. Export instead writes the devices into
' a separate database file. A changing operation sets bReturn, and then saved state, the event
' list, locations, the phone app and, when flagged, voice commands are refreshed once for the
' whole batch.
Partial Module Web_UI_Devices

#Region "URL Operations"
    ''' <summary>
    ''' Returns nothing and reads only the pairs in state. Every outcome, including a missing
    ''' trigger or an unusable list, ends with a silent Exit Sub, and a log entry is written only
    ''' for some export failures.
    ''' </summary>
    Public Sub HandleDeviceOperationPost(ByRef state As StateObject)



        Dim iIndex As Integer
        Dim bRebuildVoice As Boolean = False
        Dim sList As String = ""
        Dim myArray() As String
        Dim w As Integer
        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim p As Scheduler.Classes.DeviceClass
        Dim n As Integer
        Dim s As String
        Dim sDeviceOp As String = ""
        Dim sNewLocationSelect As String = ""
        Dim sNewLocationText As String = ""
        Dim sNewLocation As String = ""
        Dim gotdoitpost As Boolean
        Dim expfile As String = ""
        Dim bExportOver As Boolean
        Dim gotone As Boolean
        Dim bReturn As Boolean

        ' With On Error Resume Next, a failing statement such as a bad conversion or a failed
        ' lookup is skipped and execution continues. The Err.Clear and Err.Number checks around
        ' each UBound call depend on this.
        On Error Resume Next

#Region "Handle Multiple Devices"
        gotdoitpost = False
        bExportOver = False

        For iIndex = 0 To state.lPairs - 1
            ' Any pair whose name starts with "doit" in any letter case, such as "DoIt_Move",
            ' counts as the submit trigger. All other names must match exactly and in lower case.
            ' If a name repeats, the last value wins, and moveloc, moveloc2 and copyloc all fill
            ' the same selection variable.
            Select Case Left(LCase(state.tPair(iIndex).Name), 4)
                Case "doit"
                    gotdoitpost = True
                Case Else
                    Select Case state.tPair(iIndex).Name
                        Case "devoplinklist"
                            sList = state.tPair(iIndex).Value
                        Case "devop"
                            sDeviceOp = state.tPair(iIndex).Value
                        Case "moveloc"
                            sNewLocationSelect = Trim(state.tPair(iIndex).Value)
                        Case "moveloc2"
                            sNewLocationSelect = Trim(state.tPair(iIndex).Value)
                        Case "copyloc"
                            sNewLocationSelect = Trim(state.tPair(iIndex).Value)
                        Case "newlocation"
                            sNewLocationText = Trim(state.tPair(iIndex).Value)
                        Case "newlocation2"
                            sNewLocationText = Trim(state.tPair(iIndex).Value)
                        Case "exportfile"
                            expfile = Trim(state.tPair(iIndex).Value)
                        Case "exportover"
                            ' Only the presence of the exportover pair matters here; its value is
                            ' never read.
                            bExportOver = True
                    End Select
            End Select
        Next

        ' Without a doit pair, the sub returns before any device is touched.
        If Not gotdoitpost Then
            Exit Sub
        End If

        bReturn = False
        ' The operation is compared upper-cased, so "move" and "Move" both match. An unknown or
        ' empty operation matches no case, which leaves bReturn False, so nothing is refreshed.
        Select Case UCase(sDeviceOp)
            Case "MOVE"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                ' For example, "12,34,56" splits into three elements with UBound 2. A failure in
                ' UBound is caught by the Err.Number test rather than raised.
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()

                ' Typed text takes precedence over the dropdown. With text "Garage" and selection
                ' "Kitchen", the result is "Garage". With both empty, the devices get an empty
                ' location.
                If Len(Trim(sNewLocationText)) > 0 Then
                    sNewLocation = sNewLocationText
                Else
                    sNewLocation = sNewLocationSelect
                End If
                sNewLocation = Trim(sNewLocation)
                For n = 0 To UBound(myArray)
                    ' Val reads the leading number, so "12" gives 12 and "abc" gives 0. A ref that
                    ' DeviceExists rejects is skipped before the list lookup.
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then
                        Continue For
                    End If
                    ' The log line is written before the assignment, so it still holds the old
                    ' location.
                    WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.location & _
                                    ", New " & gLocLabel & ": " & sNewLocation & _
                                    ", Device name is: " & dv.Name, "")
                    dv.location = sNewLocation
                    ' Each device is saved inside the loop, but the shared refreshes wait until
                    ' after it.
                    SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                    bReturn = True
                    ' A device with bit 512 set and bit 64 clear only raises the flag here. The
                    ' voice commands are rebuilt once, after all devices are processed.
                    If (dv.misc And 512) = 512 Then
                        If Not ((dv.misc And 64) = 64) Then
                            bRebuildVoice = True
                        End If
                    End If
                    ' For a device with bit 4096 set, a valid node id and support for command
                    ' class 119, the node is reprogrammed through Program_NodeName with Both after
                    ' its location changes.
                    If (dv.misc And 4096) = 4096 Then
                        If ValidNode(dv.zwave_nodeid) AndAlso _
                               gZwave.NodeSupportsClass(dv, CType(119, Zensys.ZWave.CommandClasses.Types)) Then
                            Program_NodeName(dv, Program_NodeName_Function.Both, False)
                        End If
                    End If
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.ref, Classes.Delete_Add_Change.Change)
                Next
            ' Mirrors MOVE but changes location2 and logs with gLocLabel2. Here the change event
            ' is raised before the voice and node checks instead of after them.
            Case "MOVE2"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                If Len(Trim(sNewLocationText)) > 0 Then
                    sNewLocation = sNewLocationText
                Else
                    sNewLocation = sNewLocationSelect
                End If
                sNewLocation = Trim(sNewLocation)
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then
                        Continue For
                    End If
                    WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.location2 & _
                                    ", New " & gLocLabel2 & ": " & sNewLocation & _
                                    ", Device name is: " & dv.Name, "")
                    dv.location2 = sNewLocation
                    SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.ref, Classes.Delete_Add_Change.Change)
                    bReturn = True
                    If (dv.misc And 512) = 512 Then
                        If Not ((dv.misc And 64) = 64) Then
                            bRebuildVoice = True
                        End If
                    End If
                    If (dv.misc And 4096) = 4096 Then
                        If ValidNode(dv.zwave_nodeid) AndAlso _
                               gZwave.NodeSupportsClass(dv, CType(119, Zensys.ZWave.CommandClasses.Types)) Then
                            Program_NodeName(dv, Program_NodeName_Function.Both, False)
                        End If
                    End If
                Next
            ' Each source device is cloned into a new DeviceClass with a fresh ref from GenDevRef
            ' and the target location. The source itself is not modified.
            Case "COPY"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                If Len(Trim(sNewLocationText)) > 0 Then
                    sNewLocation = sNewLocationText
                Else
                    sNewLocation = sNewLocationSelect
                End If
                sNewLocation = Trim(sNewLocation)
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If

                    dv = CType(DeviceListSL("K" & Trim(myArray(n))), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then
                        Continue For
                    End If
                    WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv) & ", Destination location: " & sNewLocation, "")
                    p = New Scheduler.Classes.DeviceClass(hsiface)
                    CopyDeviceClass(p, dv)
                    p.ref = GenDevRef()
                    p.location = sNewLocation
                    If p.Name.Contains(" Copy") = False Then
                        p.Name &= " Copy"
                    End If
                    ' Finds a free name by numbering. "Lamp" becomes "Lamp Copy", and the loop
                    ' then tries "Lamp Copy(1)", "Lamp Copy(2)" and so on until
                    ' DeviceExistsLocationName reports no clash at p's location and location2. A
                    ' source already named "Lamp Copy(3)" is cut back at " Copy(" and renumbered
                    ' from (1). After (151) is tried, the loop stops and uses that name without
                    ' further checks.
                    iIndex = 1
                    Do
                        If p.Name.Contains(" Copy(") Then
                            w = InStr(p.Name, " Copy(")
                        Else
                            w = InStr(p.Name, " Copy")
                        End If
                        If w = 0 Then
                            s = p.Name & " Copy" & "(" & iIndex.ToString & ")"
                        Else
                            s = Left(p.Name, w - 1) & " Copy" & "(" & iIndex.ToString & ")"
                        End If
                        If DeviceExistsLocationName(p.location, p.location2, s) = False Then
                            Exit Do
                        End If
                        If iIndex > 150 Then
                            Exit Do
                        End If
                        iIndex += 1
                    Loop
                    p.Name = s
                    ' The copy joins the device list before it is saved, and its change event is
                    ' an Add rather than a Change.
                    DV_Request(DeviceList_Request.Add_Device, p)
                    SaveConfigItem(DBSaveWhat.Devices, p, False, 0)
                    If (p.misc And 4096) = 4096 Then
                        If ValidNode(p.zwave_nodeid) AndAlso _
                               gZwave.NodeSupportsClass(p, CType(119, Zensys.ZWave.CommandClasses.Types)) Then
                            Program_NodeName(p, Program_NodeName_Function.Both, False)
                        End If
                    End If
                    SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, p.ref, Classes.Delete_Add_Change.Add)
                    bReturn = True
                    ' The voice rebuild test reads the source device's misc bits.
                    If (dv.misc And 512) = 512 Then
                        If Not ((dv.misc And 64) = 64) Then
                            bRebuildVoice = True
                        End If
                    End If
                Next

            Case "HIDE"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then
                        Continue For
                    End If
                    ' Bit 32 of misc marks a device as hidden. An already hidden device is neither
                    ' saved nor announced, but it still sets bReturn, so the final refresh runs.
                    If (dv.misc And 32) > 0 Then
                        'already hidden
                    Else
                        WriteMon("MultiDevice Hide", "Device: " & DeviceName(dv) & " is being hidden.", "")
                        dv.misc = dv.misc Or 32
                        SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.ref, Classes.Delete_Add_Change.Change)
                    End If
                    bReturn = True
                Next
            Case "UNHIDE"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then
                        Continue For
                    End If
                    If (dv.misc And 32) > 0 Then
                        WriteMon("MultiDevice UnHide", "Device: " & DeviceName(dv) & " is being unhidden.", "")
                        ' And Not 32 clears only that bit; for example, misc 48 becomes 16.
                        dv.misc = dv.misc And Not 32
                        SaveConfigItem(DBSaveWhat.Devices, dv, False, 0)
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, 0, dv.ref, Classes.Delete_Add_Change.Change)
                    Else
                        'already visible
                    End If
                    bReturn = True
                Next
            Case "DELETE"
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)


                    If dv Is Nothing Then
                        Continue For
                    End If
                    ' The voice check runs first, while dv is still available to read.
                    If (dv.misc And 512) = 512 Then
                        If Not ((dv.misc And 64) = 64) Then
                            bRebuildVoice = True
                        End If
                    End If
                    ' Deletion order: the database record is removed by ref, SetDevString then
                    ' clears the string for the device's hc and dc, and finally the device is
                    ' removed from the list using the element text as posted. Unlike the other
                    ' cases, no config change event is raised.
                    SaveConfigItem(DBSaveWhat.DeleteDevice, Nothing, False, dv.ref)
                    SetDevString(dv.hc, dv.dc, "", False)
                    DV_Request(DeviceList_Request.Delete_Device, myArray(n))
                    bReturn = True
                Next
            Case "EXPORT" 'export device
                If Len(Trim(sList)) = 0 Then
                    Exit Sub
                End If
                If Len(Trim(expfile)) = 0 Then
                    WriteMon("Multi-Device Export", "Export failed due to not being provided a valid export database destination filename.", "")
                    Exit Sub
                End If
                ' A name with no colon that doesn't already contain gExePath is placed under it,
                ' so "backup" becomes gExePath\backup. The Replace on the next line then collapses
                ' any doubled backslashes.
                If InStr(expfile, ":") = 0 And InStr(expfile.ToUpper, gExePath.ToUpper) = 0 Then
                    expfile = gExePath & "\" & expfile
                End If
                expfile = Replace(expfile, "\\", "\")
                iIndex = Len(expfile)
                ' Scans from the end for the extension dot and stops at the first separator.
                ' "C:\x\devs" reaches "\" first, so iIndex becomes 0 and ".mdb" is appended.
                ' "C:\x\devs.txt" finds the dot, and ".txt" is replaced to give "devs.mdb".
                ' "devs.MDB" is kept as is.
                Do While iIndex >= 1
                    If Mid(expfile, iIndex, 1) = "." Then
                        Exit Do
                    End If
                    If Mid(expfile, iIndex, 1) = "\" Or Mid(expfile, iIndex, 1) = "/" Then
                        iIndex = 0
                        Exit Do
                    End If
                    iIndex -= 1
                Loop
                If iIndex < 2 Then
                    expfile &= ".mdb"
                Else
                    If Mid(expfile, iIndex).ToUpper <> ".MDB" Then
                        expfile = Left(expfile, iIndex) & "mdb"
                    End If
                End If
                expfile = Trim(expfile)
                ' An export target equal to gConfigFilename, ignoring case, ends the sub without
                ' writing anything.
                If Trim(expfile).ToUpper = gConfigFilename.ToUpper Then
                    Exit Sub
                End If
                ' The fully resolved path must start with gExePath plus a separator, ignoring
                ' case. A name that resolves outside that folder, for example through "..\", is
                ' refused and logged.
                If Not IO.Path.GetFullPath(expfile).StartsWith(IO.Path.GetFullPath(gExePath).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    WriteMon("Multi-Device Export", "Export failed due to not being provided a valid export database destination filename.", "")
                    Exit Sub
                End If
                ' An existing file is deleted only when exportover was posted. Otherwise the
                ' existing file is opened as it is rather than created.
                If My.Computer.FileSystem.FileExists(expfile) And bExportOver Then
                    IO.File.Delete(expfile)
                End If
                WriteMon("Multi-Device Export", "Exporting devices to " & expfile, "")
                ' HSDB_IE is created on first use and kept for later exports. SetDB points it at
                ' this export's file.
                If HSDB_IE Is Nothing Then
                    HSDB_IE = New BravoBexDB
                End If
                If Not My.Computer.FileSystem.FileExists(expfile) Then
                    HSDB_IE.CreateDB(expfile)
                End If
                HSDB_IE.SetDB(expfile)
                ' The list is split again only after the file has been prepared, so an unusable
                ' list can still leave a newly created database behind.
                myArray = Split(Trim(sList), ",")
                Err.Clear()
                w = UBound(myArray)
                If w < 0 Or Err.Number <> 0 Then
                    Exit Sub
                End If
                Err.Clear()
                For n = 0 To UBound(myArray)
                    If DeviceExists(CInt(Val(myArray(n)))) = False Then
                        Continue For
                    End If
                    dv = CType(DeviceListSL("K" & myArray(n)), Scheduler.Classes.DeviceClass)
                    If dv Is Nothing Then Continue For
                    ' A failed SaveDevice is logged, and the loop moves on to the next device.
                    gotone = HSDB_IE.SaveDevice(dv)
                    If gotone = False Then
                        WriteMon("Multi-Device Export", "Export failed.", "")
                    End If
                    ' Export sets bReturn to False on every pass, so the final refresh block never
                    ' runs for an export.
                    bReturn = False
                Next
                HSDB_IE.CDConnection()
                HSDB_IE.ChangePassword("")
        End Select


        ' The refreshes run once per post, in this order: saved device state, event list cleanup,
        ' an optional voice command rebuild, the locations list, then the phone app notification
        ' when one exists.
        If bReturn Then
            SaveDeviceState()
            CleanEventList()
            If bRebuildVoice Then
                Call gSpeech.CreateVoiceCommands()
            End If
            SetLocationsList()
            If Not gPhoneApp Is Nothing Then
                gPhoneApp.ConfigChange()
            End If

            Exit Sub
        End If

#End Region
    End Sub
#End Region

End Module
