' Applies a posted device-edit form to the device held in gTempDV and returns that device's ref,
' or zero. HandleDevicePost reads the name/value pairs in state several times in a fixed order:
' cancel, custom-status key add/delete/save, checkbox-driven misc flags, device delete, a large
' per-field assignment pass, a pass that derives flags from the device type, and then the save
' action. Cancel, delete, key add and key delete jump straight to EndAll and skip the later
' passes. Every path that reaches EndAll, other than cancel and delete, then forwards the filtered
' pairs to gHSPI.PutPlugConfigDevice with a one-letter command chosen along the way. The device
' object, the shared DeviceTypes list and several globals used by the Z-Wave, speech and config
' code are changed in place.
Imports System
Imports System.Math
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports Zensys.ZWave

Partial Module Web_UI_Devices

    ''' <summary>
    ''' Returns DV.ref when bReturn is True at the end, and 0 otherwise, because Return Nothing and
    ''' Exit Function both yield 0 for an Integer function. bReturn starts True. Cancel, delete and
    ''' save clear it, and addkey or a plugin-reported change sets it. So a post with no action
    ''' button returns the ref, while a save returns 0 unless the plugin reports a change. state is
    ''' changed in place (the devtype value can be blanked), and that changes what is later
    ''' forwarded.
    ''' </summary>
    Public Function HandleDevicePost(ByRef state As StateObject, ByRef page As String) As Integer
        ' Passed to SetConfigChangeEvent on save: DeviceListSL.Count for a new-device post, and 1
        ' for an existing device.
        Dim DVon As Integer
        Dim Cmdc As Integer
        Dim devnum As Integer
        Dim changed As Boolean
        Dim Commands() As Classes.clsPair
        Dim DV As Classes.DeviceClass = Nothing
        Dim NewDVType As Classes.DeviceType = Nothing
        Dim dv_itemstatus As ItemStatus
        Dim x As Integer
        Dim thermport As Short
        Dim Z3 As Integer
        Dim swc As String = ""
        Dim command As String = ""
        Dim bReturn As Boolean
        Dim dimsupport As String
        Dim bCheckForVoiceCommandChange As Boolean

        ' Val reads the number that starts at the fifth character of page. If no number starts
        ' there the result is 0, which is treated as a new device. After the branch below, devnum
        ' only serves as a loop counter and as the holder of a deleted device's ref.
        devnum = Val(Mid(page, 5))
        bReturn = True

        bCheckForVoiceCommandChange = False

        Try

            ' first, see if add or delete
            If devnum = 0 Then
                ' Both branches edit gTempDV. The number only decides between command "N" with
                ' DVon as the list count, and a blank command with DVon of 1.
                DVon = DeviceListSL.Count
                DV = gTempDV
                command = "N"
            Else ' not a delete, try to get device
                DV = gTempDV
                If DV Is Nothing Then
                    Exit Function
                Else
                    DVon = 1
                End If
            End If


        Catch ex As Exception
            WriteMon("Error", "H_DevicePost devnum Section, " & ex.Message, "")
        End Try

        Try
            ' Records, before the flags are cleared further down, whether the device was
            ' voice-enabled and not a thermostat. The save step compares this snapshot with the
            ' new state to decide whether speech commands must be rebuilt.
            If (DV.misc And &H200) = 512 Then
                If ((DV.misc And &H40) <> 64) Then '' was 256+512 previously, before localization
                    bCheckForVoiceCommandChange = True
                End If
            End If

        Catch ex As Exception
        End Try

        Try
            For Z3 = 0 To state.lPairs - 1
                ' Matched case-insensitively on the ".x" coordinate field that an image submit
                ' button posts.
                If LCase(state.tPair(Z3).Name) = "cancel.x" Then

                    ' The plugin gets a single empty pair with command "C". Its exceptions are
                    ' ignored and its result is unused, because bReturn is False and the function
                    ' returns 0.
                    ReDim Commands(0)
                    Commands(0) = New Classes.clsPair
                    command = "C"
                    bReturn = False

                    Try
                        changed = gHSPI.PutPlugConfigDevice(Commands, command, DV)
                    Catch ex As Exception
                    End Try

                    ' At EndAll, command "C" jumps past pair forwarding to NoLoop.
                    GoTo EndAll

                End If


            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost keydel Section, " & ex.Message, "")
        End Try


        '----- CustomStatus Keys -----

        ' add keys for custom status-pages

        Try
            For Z3 = 0 To state.lPairs - 1
                ' Only the first "ircommand" pair is used. The GoTo leaves every loop, so no other
                ' field of this post is applied, but the pairs are still forwarded with the
                ' current command.
                If state.tPair(Z3).Name = "addkey" Then ' found add key
                    For x = 0 To state.lPairs - 1
                        If state.tPair(x).Name = "ircommand" Then
                            dv_itemstatus = New ItemStatus
                            Try
                                ' The containers are created lazily, so the first key added to a
                                ' device does not fail on a missing collection.
                                If DV.CustomStatus Is Nothing Then DV.CustomStatus = New Classes.CustomStatus
                                If DV.CustomStatus.ItemStatus Is Nothing Then DV.CustomStatus.ItemStatus = New Collection
                                dv_itemstatus.value = KeyUniqueValue(DV.CustomStatus.ItemStatus)
                            Catch ex As Exception
                                WriteMon("Error", "H_DevicePost addkey-KUV Section, " & ex.Message, "")
                            End Try

                            swc = ""
                            ' devnum is reused as a counter here. The first non-empty "irzone"
                            ' pair wins, and with none the command gets no prefix.
                            For devnum = 0 To state.lPairs - 1
                                If state.tPair(devnum).Name = "irzone" Then
                                    If state.tPair(devnum).Value <> "" Then
                                        swc = "[" & state.tPair(devnum).Value & "]"
                                        Exit For
                                    End If
                                End If

                            Next
                            ' For example, irzone "2" and ircommand "abc" are stored as "[2]abc".
                            ' The label on the next line is taken from the raw ircommand value,
                            ' without the zone prefix.
                            dv_itemstatus.ircommand = swc & state.tPair(x).Value
                            dv_itemstatus.label = MidString(state.tPair(x).Value, 2, ",")
                            Try
                                dv_itemstatus.Unique = GenCSRef(DV)
                                DV.CustomStatus.ItemStatus.Add(dv_itemstatus)
                            Catch ex As Exception
                                WriteMon("Error", "H_DevicePost addkey-CSAdd Section, " & ex.Message, "")
                            End Try
                            bReturn = True
                            GoTo EndAll

                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost addkey Section, " & ex.Message, "")
        End Try


        ' kill keys for custom status-pages
        Try
            For Z3 = 0 To state.lPairs - 1
                If Mid(state.tPair(Z3).Name, 1, 6) = "keydel" Then
                    ' The digits after "keydel" form a 1-based Collection index, so "keydel1"
                    ' removes the first item. With no digits Val gives 0, Remove throws, the error
                    ' is logged, and the GoTo is skipped, so processing continues.
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 7)))
                    DV.CustomStatus.ItemStatus.Remove(x)
                    GoTo EndAll
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost keydel Section, " & ex.Message, "")
        End Try

        ' save keys for custom status pages
        Try
            ' Each field name carries the 1-based item index after its prefix, so "keylabel3"
            ' edits the third item. A single Try wraps the loop, so one bad index stops the
            ' remaining key fields and logs the error.
            For Z3 = 0 To state.lPairs - 1
                If Mid(state.tPair(Z3).Name, 1, 8) = "keylabel" Then
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 9)))
                    DV.CustomStatus.ItemStatus(x).label = state.tPair(Z3).Value
                End If
                If Mid(state.tPair(Z3).Name, 1, 10) = "keycommand" Then
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 11)))
                    DV.CustomStatus.ItemStatus(x).ircommand = state.tPair(Z3).Value
                End If
                If Mid(state.tPair(Z3).Name, 1, 6) = "ir_row" Then
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 7)))
                    DV.CustomStatus.ItemStatus(x).ir_row = state.tPair(Z3).Value
                End If
                If Mid(state.tPair(Z3).Name, 1, 9) = "ir_column" Then
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 10)))
                    DV.CustomStatus.ItemStatus(x).ir_column = state.tPair(Z3).Value
                End If
                If Mid(state.tPair(Z3).Name, 1, 8) = "ir_image" Then
                    x = CInt(Val(Mid(state.tPair(Z3).Name, 9)))
                    DV.CustomStatus.ItemStatus(x).image = state.tPair(Z3).Value
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost keysave Section, " & ex.Message, "")
        End Try

        ' set to blank misc flags
        DV.misc = DV.misc And &HFFFFFFDF 'Clear 32 - hide device
        DV.misc = DV.misc And &HFFFFFFF7 'Clear  No Log
        DV.misc = DV.misc And &HFFFFFDFF 'Clear 512 - voice command
        DV.misc = DV.misc And &HFFFFFBFF 'Clear 1024 - voice confirm
        DV.misc = DV.misc And &HFFFFFF7F 'Clear 128 - include_pf

        ' Clears the association status text for each post.
        gZwaveAssociationStatus = ""


        ' True when a non-empty "sel_type" was posted. In that case the "devtype" field neither
        ' matches nor creates a type, and the sel_type pass decides the device type.
        Dim bThermSent As Boolean = False
        For Z3 = 0 To state.lPairs - 1
            If state.tPair(Z3).Name = "sel_type" Then
                If state.tPair(Z3).Value <> "" Then
                    bThermSent = True
                    Exit For

                End If
            End If
        Next

        ' Check for obvious commands
        For Z3 = 0 To state.lPairs - 1
            ' Delete goes through the plugin first with command "D", and then through the device
            ' store.
            If LCase(state.tPair(Z3).Name) = "del_device.x" Then 'delete device
                ReDim Commands(0)
                Commands(0) = New Classes.clsPair
                command = "D"
                bReturn = False

                Try
                    changed = gHSPI.PutPlugConfigDevice(Commands, command, DV)
                Catch ex As Exception
                End Try

                ' The ref is kept in devnum because DV is dropped before the list lookups below.
                SaveConfigItem(DBSaveWhat.DeleteDevice, Nothing, False, DV.ref)
                devnum = DV.ref

                DV = Nothing
                ' The hc and dc lookup needs the "K"-prefixed entry in DeviceListSL, so it runs
                ' before the delete request is issued.
                SetDevString(CStr(DeviceListSL("K" & devnum.ToString).hc), CStr(DeviceListSL("K" & devnum.ToString).dc), "", False)
                DV_Request(DeviceList_Request.Delete_Device, devnum)
                SaveDeviceState()
                CleanEventList()
                ' EndAll skips forwarding for "D". bReturn is False, so NoLoop returns 0 and never
                ' dereferences the now-Nothing DV.
                GoTo EndAll
            End If

        Next

        ' big case
        Try
            ' Sensor subtype follows the same checkbox pattern: it is reset to 0 here and raised
            ' to 99 only when "hsm100_query" is posted.
            If clsZwave.IsHSM100(DV) Or clsZwave.IsHSM101(DV) Then
                DV.ZWave_SensorSubType = 0
            End If
            ' Pairs are applied in posted order, so a later pair for the same property wins; for
            ' example, "devloc" and "sel_loc" both set location. The whole pass is in one Try, so
            ' an exception on any pair stops the rest of the pass.
            For Z3 = 0 To state.lPairs - 1
                Select Case state.tPair(Z3).Name
                    Case "include_pf"
                        DV.misc = DV.misc Or &H80 'MISC is used tempararily as a strage locaiton
                    Case "ZWNode"
                        thermport = 0
                        DV.zwave_nodeid = CShort(Val(Trim(state.tPair(Z3).Value)))
                    Case "zpollvalue"
                        ' For battery devices with MFG_ID 59, 265 or 144, a rate from 1 to 3599 is
                        ' raised to 3600; for example, 600 becomes 3600. A rate of 0 or 3600 and
                        ' above is kept. The poll timer is then reloaded so the countdown restarts
                        ' at the new rate.
                        DV.zwave_pollrate = CInt(Val(state.tPair(Z3).Value))
                        If gZwave IsNot Nothing Then
                            If DV.zwave_MFG_ID = 59 Or DV.zwave_MFG_ID = 265 Or DV.zwave_MFG_ID = 144 Then 'Adjust for Aeon lipo powered devices
                                If DV.ZWave_CheckClass(CommandClasses.Types.Battery) Then
                                    If DV.zwave_pollrate > 0 And DV.zwave_pollrate < 3600 Then
                                        WriteMon("Warning", "Device " & DeviceName(DV) & " should not be polled more frequently than once a day due to significant reduction in battery life.  Polling for this device has been reset to 1 hour.", "")
                                        DV.zwave_pollrate = 3600
                                    End If
                                End If
                            End If
                        End If
                        DV.zwave_polltimer = DV.zwave_pollrate
                    Case "zremoteinterface"
                        ' A posted 0 is stored as -1, and the primary interface's own node ID is
                        ' stored as 0. For example, if zwave1.NodeID is 1, posting 1 stores 0. The
                        ' remote-interface cache is then reloaded for this device.
                        DV.zwave_remote_id = CInt(Val(state.tPair(Z3).Value.Trim))
                        If DV.zwave_remote_id = 0 Then DV.zwave_remote_id = -1
                        If DV.zwave_remote_id = gZwave.zwave1.NodeID Then DV.zwave_remote_id = 0
                        gZwave.LoadOneRemoteInterfaceCache(DV)
                    Case "voice_command"
                        DV.misc = DV.misc Or &H200 '512
                    Case "voice_confirm"
                        DV.misc = DV.misc Or &H400  '1024
                    Case "hsm100_query"
                        DV.ZWave_SensorSubType = 99
                    Case "no_logging"
                        DV.misc = DV.misc Or &H8  '8
                    Case "hide_device"
                        DV.misc = DV.misc Or &H20  '32
                    Case "devname"
                        ' A blank name is replaced with "UnKnown", so the device never ends up
                        ' with an empty name.
                        If DV.Name <> Trim(state.tPair(Z3).Value) Then
                            DV.Name = Trim(state.tPair(Z3).Value)
                            If DV.Name = "" Then DV.Name = "UnKnown"
                        End If
                    Case "devloc"
                        If DV.location <> Trim(state.tPair(Z3).Value) Then DV.location = Trim(state.tPair(Z3).Value)
                    Case "devloc2"
                        If DV.location2 <> state.tPair(Z3).Value.Trim Then
                            DV.location2 = state.tPair(Z3).Value.Trim
                        End If
                    Case "sel_loc"
                        ' Unlike "devloc", this field also writes an empty location. When both
                        ' fields are posted, whichever comes later in the pairs wins.
                        If DV.location <> state.tPair(Z3).Value.Trim Then
                            If Not String.IsNullOrEmpty(state.tPair(Z3).Value.Trim) Then
                                DV.location = state.tPair(Z3).Value.Trim
                            Else
                                DV.location = ""
                            End If
                        End If
                    Case "sel_loc2"
                        If Not String.IsNullOrEmpty(state.tPair(Z3).Value.Trim) Then
                            DV.location2 = state.tPair(Z3).Value.Trim
                        Else
                            DV.location2 = ""
                        End If
                    Case "devtype"
                        ' Skipped when sel_type was posted. DeviceTypes is indexed 1 to Count and
                        ' matched on exact dev_type. On a match the pair value is blanked, which
                        ' skips type creation below and also means the forwarded pair carries an
                        ' empty value.
                        If state.tPair(Z3).Value <> "" Then
                            If Not bThermSent Then
                                For devnum = 1 To DeviceTypes.Count
                                    If state.tPair(Z3).Value = DeviceTypes(devnum).dev_type Then
                                        DV.dev_type_string = DeviceTypes(devnum).dev_type
                                        state.tPair(Z3).Value = ""
                                        Exit For
                                    End If
                                Next


                                ' An unknown type name creates a new DeviceType. Its Attributes
                                ' and the device's flags are built from the other posted checkbox
                                ' pairs. For example, "preset_dim" plus "statreq" gives Attributes
                                ' 7, sets misc bit 1, and sets can_dim and status_support to True.
                                If state.tPair(Z3).Value <> "" Then
                                    NewDVType = New Classes.DeviceType
                                    NewDVType.dev_type = state.tPair(Z3).Value
                                    NewDVType.Attributes = 0

                                    For x = 0 To state.lPairs - 1
                                        ' "no_dim" and "dim_sup" are applied in pair order, so a
                                        ' "dim_sup" that comes after "no_dim" sets can_dim back to
                                        ' True.
                                        If state.tPair(x).Name = "no_dim" Then DV.can_dim = False
                                        If state.tPair(x).Name = "dim_sup" Then
                                            dimsupport = state.tPair(x).Value
                                            Select Case dimsupport
                                                Case "std_dim"
                                                    NewDVType.Attributes = NewDVType.Attributes Or &H1
                                                    DV.can_dim = True
                                                Case "preset_dim"
                                                    ' The Attributes-to-misc mapping here (4→1, 8→2,
                                                    ' &H400→&H2000, &H10→4, &H20→&H10) matches the one
                                                    ' the sel_type pass uses, so both paths give the
                                                    ' same flags.
                                                    NewDVType.Attributes = NewDVType.Attributes Or &H4 Or &H1
                                                    DV.misc = DV.misc Or &H1
                                                    DV.can_dim = True
                                                Case "ext_dim"
                                                    NewDVType.Attributes = NewDVType.Attributes Or &H8 Or &H1
                                                    DV.misc = DV.misc Or &H2
                                                    DV.can_dim = True
                                                Case "direct_dim"
                                                    NewDVType.Attributes = NewDVType.Attributes Or &H400 Or &H1
                                                    DV.misc = DV.misc Or &H2000
                                                    DV.can_dim = True
                                            End Select
                                        End If
                                        If state.tPair(x).Name = "statreq" Then
                                            NewDVType.Attributes = NewDVType.Attributes Or &H2
                                            DV.status_support = True
                                        End If
                                        If state.tPair(x).Name = "switchlinc" Then
                                            NewDVType.Attributes = NewDVType.Attributes Or &H10
                                            DV.misc = DV.misc Or &H4
                                        End If
                                        If state.tPair(x).Name = "status_only" Then
                                            NewDVType.Attributes = NewDVType.Attributes Or &H20
                                            DV.misc = DV.misc Or &H10
                                        End If
                                    Next

                                    ' The new type joins the shared DeviceTypes list, so later
                                    ' posts with this name find it instead of creating another.
                                    DeviceTypes.Add(NewDVType)
                                    DV.dev_type_string = NewDVType.dev_type
                                End If
                            End If
                        End If

                    Case "thermport"
                        ' This checks the thermostat bit as it was before the sel_type pass below,
                        ' which may change it. A non-numeric, non-empty value stores "ERR", and an
                        ' empty value leaves iomisc unchanged.
                        If (DV.misc And &H40) = 64 Then
                            If Not IsNumeric(state.tPair(Z3).Value) Then
                                If state.tPair(Z3).Value <> "" Then DV.iomisc = "ERR" : bReturn = True
                            Else
                                DV.iomisc = state.tPair(Z3).Value
                            End If
                        End If
                    Case "housecode"
                        DV.hc = state.tPair(Z3).Value
                    Case "unitcode"
                        DV.dc = state.tPair(Z3).Value
                    Case "input_type"
                        DV.iotype = CType(Val(state.tPair(Z3).Value), Short)
                    Case "repair_node"
                        Dim rn_State As ZW_Constants.RNNU_ARR_Returns
                        Try
                            ' The "repair_node" and "repair_node_full" cases differ only in the
                            ' second argument, 1 or 0. A thrown exception maps to Unknown, which
                            ' falls through to the Case Else message. The result is shown through
                            ' gZwaveNodeNeighborStatus.
                            rn_State = gZwave.Optimize_Node(DV.zwave_nodeid, 1, False, True)
                        Catch ex As Exception
                            rn_State = ZW_Constants.RNNU_ARR_Returns.Unknown
                        End Try
                        Select Case rn_State
                            Case ZW_Constants.RNNU_ARR_Returns.AlreadyOptimized
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route is not applicable for this node."
                            Case ZW_Constants.RNNU_ARR_Returns.CantOptimizeaController
                                gZwaveNodeNeighborStatus = "Not attempted on a controller."
                            Case ZW_Constants.RNNU_ARR_Returns.EnvironmentError
                                gZwaveNodeNeighborStatus = "Not attempted due to an environment error."
                            Case ZW_Constants.RNNU_ARR_Returns.EROptimizeFailed
                                gZwaveNodeNeighborStatus = "Optimize encountered an error, Add Return Route was not attempted."
                            Case ZW_Constants.RNNU_ARR_Returns.NoresponseToOptimize
                                gZwaveNodeNeighborStatus = "Optimize was not started - no response error from the node, Add Return Route was not attempted."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedFailed
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route encountered an Error."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedNoRt
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route could not find a return route."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedNotAttempted
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route was not done."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedSUCRT
                                gZwaveNodeNeighborStatus = "Optimization and Add Return Route succeeded."
                            Case Else
                                gZwaveNodeNeighborStatus = "Failed due to an unknown error."
                        End Select
                    Case "repair_node_full"
                        Dim rn_State As ZW_Constants.RNNU_ARR_Returns
                        Try
                            ' This mapping of results to text must stay identical to the one in
                            ' "repair_node".
                            rn_State = gZwave.Optimize_Node(DV.zwave_nodeid, 0, False, True)
                        Catch ex As Exception
                            rn_State = ZW_Constants.RNNU_ARR_Returns.Unknown
                        End Try
                        Select Case rn_State
                            Case ZW_Constants.RNNU_ARR_Returns.AlreadyOptimized
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route is not applicable for this node."
                            Case ZW_Constants.RNNU_ARR_Returns.CantOptimizeaController
                                gZwaveNodeNeighborStatus = "Not attempted on a controller."
                            Case ZW_Constants.RNNU_ARR_Returns.EnvironmentError
                                gZwaveNodeNeighborStatus = "Not attempted due to an environment error."
                            Case ZW_Constants.RNNU_ARR_Returns.EROptimizeFailed
                                gZwaveNodeNeighborStatus = "Optimize encountered an error, Add Return Route was not attempted."
                            Case ZW_Constants.RNNU_ARR_Returns.NoresponseToOptimize
                                gZwaveNodeNeighborStatus = "Optimize was not started - no response error from the node, Add Return Route was not attempted."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedFailed
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route encountered an Error."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedNoRt
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route could not find a return route."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedNotAttempted
                                gZwaveNodeNeighborStatus = "Optimization succeeded - Add Return Route was not done."
                            Case ZW_Constants.RNNU_ARR_Returns.OptimizedSUCRT
                                gZwaveNodeNeighborStatus = "Optimization and Add Return Route succeeded."
                            Case Else
                                gZwaveNodeNeighborStatus = "Failed due to an unknown error."
                        End Select
                    Case "find_interface"
                        Try
                            ' Runs only when remote interfaces are known. Any failure is ignored.
                            If gZwaveRemoteCol.Count > 0 Then gZwave.Find_Best_Interface(DV, Nothing, False)
                        Catch
                        End Try
                    Case "remove_node"
                        gZwave.RemoveFailedNodeQueued(DV.zwave_nodeid)
                End Select
            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost (big_case) Section, " & ex.Message, "")
        End Try

        Try
            ' Runs after the big case, so flags derived from the selected type override those set
            ' while creating a type from "devtype". The For Each reuses NewDVType as its loop
            ' variable.
            For Z3 = 0 To state.lPairs - 1
                Select Case state.tPair(Z3).Name
                    Case "sel_type"
                        If state.tPair(Z3).Value <> "" Then
                            For Each NewDVType In DeviceTypes
                                If state.tPair(Z3).Value = NewDVType.dev_type Then
                                    DV.dev_type_string = NewDVType.dev_type
                                    ' Every type-derived bit and capability is cleared before
                                    ' being re-derived, so switching types drops the old type's
                                    ' bits.
                                    DV.misc = DV.misc And &HFFFFFFBF 'Clear 64 - thermostat
                                    DV.misc = DV.misc And &HFFFFFFFE 'Clear 1 - xten_dim_preset
                                    DV.misc = DV.misc And &HFFFFFFFD 'Clear 2 - xten_dim_ext
                                    DV.misc = DV.misc And &HFFFFDFFF 'Clear 8192 - direct dim
                                    DV.misc = DV.misc And &HFFFFFFEF 'Clear 16 - statusonly
                                    DV.misc = DV.misc And &HFFFFFFFB 'Clear 4 - switchlinc
                                    DV.misc = DV.misc And &HFFFFF7FF 'Clear 2048 - no_valid_poll

                                    DV.can_dim = False
                                    DV.status_support = False
                                    If (NewDVType.Attributes And &H40) <> 0 Then DV.misc = DV.misc Or &H40 '64 thermostat
                                    ' The three dim modes exclude one another, because each one
                                    ' clears the other two. They are checked in order preset, ext,
                                    ' direct, so the last one present wins; for example,
                                    ' Attributes &H0C leaves only misc bit 2.
                                    If (NewDVType.Attributes And &H4) <> 0 Then
                                        DV.can_dim = True
                                        DV.misc = DV.misc Or &H1 '1 xten_dim_preset
                                        DV.misc = DV.misc And &HFFFFFFFD
                                        DV.misc = DV.misc And &HFFFFDFFF
                                    End If
                                    If (NewDVType.Attributes And &H8) <> 0 Then
                                        DV.can_dim = True
                                        DV.misc = DV.misc Or &H2 '2 xten_dim_ext
                                        DV.misc = DV.misc And &HFFFFFFFE
                                        DV.misc = DV.misc And &HFFFFDFFF
                                    End If
                                    If (NewDVType.Attributes And &H400) <> 0 Then
                                        DV.can_dim = True
                                        DV.misc = DV.misc Or &H2000 'direct dim
                                        DV.misc = DV.misc And &HFFFFFFFE
                                        DV.misc = DV.misc And &HFFFFFFFD
                                    End If
                                    ' Bit 1 grants dimming on its own. Bits 4, 8 and &H400 above
                                    ' grant it as well.
                                    If (NewDVType.Attributes And &H1) <> 0 Then DV.can_dim = True
                                    If (NewDVType.Attributes And &H2) <> 0 Then DV.status_support = True
                                    If (NewDVType.Attributes And &H20) <> 0 Then DV.misc = DV.misc Or &H10 '16 statusonly
                                    If (NewDVType.Attributes And &H10) <> 0 Then DV.misc = DV.misc Or &H4 '4 switchlinc
                                    If (NewDVType.Attributes And &H80) <> 0 Then DV.misc = DV.misc Or &H800 '2048 - no_valid_poll
                                    Exit For
                                End If
                            Next
                        End If

                End Select
            Next
        Catch ex As Exception
            WriteMon("Error", "H_DevicePost (set dv misc) Section, " & ex.Message, "")
        End Try

        ' check for edits
        For x = 0 To state.lPairs - 1
            Select Case LCase(state.tPair(x).Name)
                Case "editdevice.x"
                    ' Save: bReturn is cleared, so the function returns 0 unless the plugin
                    ' reports a change, and "S" is forwarded as the command.
                    bReturn = False

                    command = "S"
                    Try
                        If DV Is Nothing Then
                            Exit Try
                        End If
                        Dim devDef As Classes.DeviceClass
                        ' For an existing device, the listed entry is updated through
                        ' CopyDeviceClass and its ref is forced to DV.ref. A new device is added
                        ' through DV_Request and becomes devDef itself.
                        If DeviceExists(gTempDV.ref) Then
                            devDef = DeviceListSL("K" & CStr(gTempDV.ref))
                            CopyDeviceClass(devDef, DV)
                            devDef.ref = DV.ref
                        Else
                            DV_Request(DeviceList_Request.Add_Device, DV)
                            devDef = DV
                        End If
                        ' Speech commands are rebuilt when the device now qualifies for voice and
                        ' did not before, or when the voice bit is now clear and it qualified
                        ' before.
                        If (DV.misc And &H200) = 512 Then
                            If ((DV.misc And &H40) <> 64) Then '' was 256+512 previously, before localization
                                If Not bCheckForVoiceCommandChange Then
                                    gSpeech.CreateVoiceCommands()
                                End If
                            End If
                        Else
                            If bCheckForVoiceCommandChange Then
                                gSpeech.CreateVoiceCommands()
                            End If
                        End If
                        ' The edit is persisted, locations are rebuilt, a pending device update is
                        ' flagged, a change event carrying DVon is raised, and then the event list
                        ' is refreshed.
                        SaveConfigItem(DBSaveWhat.Devices, devDef, False, 0)
                        SetLocationsList()
                        gPendDevUpdate = True
                        SetConfigChangeEvent(Classes.ConfigChangeType.change_device, DVon, devDef.ref, Classes.Delete_Add_Change.Change)
                        UpdateEventList()
                        Try
                            ' Thermostat devices get an immediate poll. Any failure is ignored.
                            If (DV.misc And &H40) <> 0 Then
                                gPISC_Ref.KickThermPoll()
                            End If
                        Catch
                        End Try
                        Try
                            ' Only for devices with misc bit &H1000 whose node supports command
                            ' class &H77. The name is always sent, and the location is location2
                            ' only when bUseLocation2 is set and bLocationFirst is not.
                            If (DV.misc And &H1000) <> 0 Then
                                If gZwave.NodeSupportsClass(DV, CType(&H77, CommandClasses.Types)) Then
                                    Dim strLoc As String
                                    strLoc = ""
                                    If bUseLocation2 Then
                                        If bLocationFirst Then strLoc = DV.location Else strLoc = DV.location2
                                    Else
                                        strLoc = DV.location
                                    End If
                                    gZwave.Set_NodeName_Name_Real(DV.zwave_nodeid, DV.Name, True, False)
                                    gZwave.Set_NodeName_Location_Real(DV.zwave_nodeid, strLoc, True, False)
                                End If
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Exception programming the Z-Wave node name or location for " & DeviceName(DV) & ": " & ex.Message, "")
                        End Try
                    Catch ex As Exception
                        WriteMon("Error", "H_DevicePost FINISH Section, " & ex.Message, "")
                    End Try

                    ' The phone app is notified on every "editdevice.x", even when the save block
                    ' threw.
                    If gPhoneApp IsNot Nothing Then
                        gPhoneApp.ConfigChange()
                    End If

            End Select
        Next

EndAll:


        ' Cancel and delete have already called the plugin themselves, so forwarding is skipped
        ' for them.
        If command = "D" Or command = "C" Then GoTo NoLoop

        If state.lPairs > 0 Then
            Dim cnt As Integer
            Dim commandPairs() As Global_Enums.pair

            cnt = -1
            ' The array gets lPairs+1 slots. cnt holds the last filled index and stays -1 when no
            ' pair passes OKToPassNVPair.
            ReDim commandPairs(state.lPairs)
            For Cmdc = 0 To state.lPairs - 1

                If OKToPassNVPair(state.tPair(Cmdc).Name) Then
                    cnt += 1
                    commandPairs(cnt).Name = state.tPair(Cmdc).Name
                    commandPairs(cnt).Value = state.tPair(Cmdc).Value
                End If
            Next

            If cnt > -1 Then

                ' Commands is sized to exactly the accepted pairs. When none pass, the plugin is
                ' not called and bReturn is left as it was.
                ReDim Commands(cnt)
                For Cmdc = 0 To cnt
                    Commands(Cmdc) = New Classes.clsPair
                    Commands(Cmdc).Name = commandPairs(Cmdc).Name
                    Commands(Cmdc).Value = commandPairs(Cmdc).Value
                Next


                ' command is "N" for a new device, "S" after a save, and blank for other posts on
                ' an existing device.
                changed = gHSPI.PutPlugConfigDevice(Commands, command, DV)


                If changed Then
                    bReturn = True
                End If
            End If
        End If

NoLoop:

        ' Cancel and delete reach this line with bReturn False, so a Nothing DV is never
        ' dereferenced here.
        If bReturn Then
            Return DV.ref
        End If
        Return Nothing
    End Function

End Module
