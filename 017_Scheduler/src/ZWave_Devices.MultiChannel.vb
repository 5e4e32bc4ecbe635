' Builds the child devices that represent a Z-Wave node's command classes, and runs a full resync
' of one node. Multi_Channel asks the node for its endpoint count and then each endpoint's
' capability report. It creates one child per valid class per endpoint, then hands off to
' NonMulti, which creates children with instance -1 for the node's own classes. Multi_Instance
' instead asks, class by class, how many instances exist, and creates that many children or one
' non-instanced child. Each creation briefly renames a parent whose name contains "Root Device" to
' "Child" and restores the name afterwards, while SyncSingleNode_Queued confirms the device,
' rebuilds its base and child devices, and reads current levels with gZwave.SyncingNodes set.
Option Strict On
Option Explicit On
Option Compare Binary


Imports Scheduler.Classes
Imports Scheduler.Global_Utils

Imports Zensys.ZWave
Imports Zensys.ZWave.Xml

Partial Module ZWave_Devices

#Region "ZWave Sync Nodes"
    ''' <summary>
    ''' Creates one non-instanced child (instance -1) per usable class in Classes, with special
    ''' routing for the meter and multilevel sensor classes and a few device-specific exclusions.
    ''' NamePre and ReSave are overwritten for each class and handed back to the caller through
    ''' ByRef. Any exception ends the whole loop, so classes after the failing one get no child. The
    ''' failure is reported both to debug output and to the monitor log.
    ''' </summary>
    Private Sub SyncNodes_Step2_ClassSubDevices_NonMulti(ByRef dv As DeviceClass, ByRef Classes() As CommandClasses.Types, ByRef NamePre As String, ByRef ReSave As Boolean, ByRef MICheck As SortedList, ByRef NoQueue As Boolean)
        Try
            ' The classes array is processed only when the device reports either plain or secure
            ' classes; otherwise nothing is created and nothing is saved.
            If dv.ZWave_Classes_Present Or dv.ZWave_Secure_Classes_Present Then
                If Classes IsNot Nothing Then 'ZWAVE-265 fix (true fix will occur in CYNOREL)
                    ' Single-entry arrays are skipped as well as empty ones, so a node advertising
                    ' exactly one class gets no non-instanced child here.
                    If Classes.Length > 1 Then 'skip this node if its the IBT or hidden module or HomeManageables Temp/Humdity sensor, etc.
                        For TC As Integer = 0 To Classes.Length - 1
                            If Not Valid_Device_Command_Class(Classes(TC)) Then Continue For

                            ' Thermostat mode never gets its own child here, and the lock class is
                            ' also skipped on any device that has thermostat mode.
                            If Classes(TC) <> CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE Then
                                If (Classes(TC) = CommandClasses.Types.COMMAND_CLASS_LOCK) And dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE) Then
                                    Continue For
                                End If

                                ' The name is captured before every class so the "Root Device" to
                                ' "Child" swap below can be undone; dv carries the swapped name
                                ' while the child helpers run.
                                NamePre = dv.Name
                                ReSave = False

                                If dv.Name.Contains("Root Device") Then
                                    ReSave = True
                                    dv.Name = Replace(dv.Name, "Root Device", "Child")
                                End If

                                If Classes(TC) = CommandClasses.Types.COMMAND_CLASS_METER Then
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Non-MultiInstance (D) METER child devices of " & DeviceName(dv) & " of class " & Classes(TC).ToString)
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    ' Meter children go to the meter helper; -1 marks no endpoint
                                    ' or instance, whereas the multi-channel and multi-instance
                                    ' paths pass a number of 1 or more.
                                    SyncNodes_Step2_ClassSubDevices_UtilChild_Meter(dv, Classes(TC), NoQueue, -1, False)

                                ElseIf Classes(TC) = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then
                                    ' Multilevel sensor children are skipped entirely for the
                                    ' HomeManageables temperature/humidity device and for the
                                    ' HSM100.
                                    If Not clsZwave.IsHomeManageablesTempHumidity(dv) Then
                                        If Not clsZwave.IsHSM100(dv) Then
                                            'Ignore here, as we handle this differently for Sensor Multi for the HSM100
                                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Non-MultiInstance (SM) child device of " & DeviceName(dv) & " of class " & Classes(TC).ToString)
                                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                            SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(dv, Classes(TC), NoQueue, -1, False)
                                        End If
                                    End If
                                ElseIf clsZwave.IsCooperSceneController(dv) And Classes(TC) = CommandClasses.Types.COMMAND_CLASS_APPLICATION_STATUS Then
                                    'Cooper Scene Controller, ignore this class
                                Else
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Non-MultiInstance (E) child device of " & DeviceName(dv) & " of class " & Classes(TC).ToString)
                                    If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                                    ' Every class not special-cased above gets a generic child
                                    ' with instance -1.
                                    SyncNodes_Step2_ClassSubDevices_UtilChild(dv, Classes(TC), NoQueue, -1, False)
                                End If

                                ' The name is restored before the save below so the stored parent
                                ' keeps its original name.
                                If ReSave Then dv.Name = NamePre 'restore it to what it was

                                ' Unlike the multi-channel and multi-instance paths, the parent is
                                ' saved after every processed class, whether or not its name was
                                ' changed.
                                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                            End If
                        Next
                    End If
                End If
            End If 'dv.ZWave_Classes_Present

        Catch ex As Exception
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Exception in SyncNodes_Step2_ClassSubDevices_NonMulti: " & ex.Message)
            WriteMon("Z-Wave Error", "Devices may not have been created properly due to an exception in SyncNodes_Step2_ClassSubDevices_NonMulti: " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Discovers multi-channel endpoints and creates one child per valid class on each endpoint,
    ''' then lets NonMulti create non-instanced children for the node's own classes. Returns False
    ''' without creating anything when the device is Nothing or the endpoint report is missing,
    ''' short, of the wrong class or command, or lists zero endpoints. Otherwise returns True, even
    ''' if individual endpoints were skipped. DidMulti is set True as soon as any endpoint class
    ''' passes the filters, and ReSave is passed on to NonMulti, which may overwrite it.
    ''' </summary>
    Private Function SyncNodes_Step2_ClassSubDevices_Multi_Channel(ByRef dv As DeviceClass, ByRef Classes() As CommandClasses.Types, ByRef DidMulti As Boolean, ByRef NoQueue As Boolean, ByRef ReSave As Boolean) As Boolean
        If dv Is Nothing Then Return False
        ' The endpoint reply is read as byte 0 command class, byte 1 command, byte 2 flags and
        ' byte 3 endpoint count, so at least four bytes are required.
        Dim ret As Byte() = gZwave.Get_MultiChannelEndPoints_Real(dv.zwave_nodeid, NoQueue)
        If ret Is Nothing Then Return False
        If ret.Length < 4 Then Return False
        If ret(0) <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2 Then Return False
        If ret(1) <> ZW_Constants.ZW_CLASS_MULTI_CHANNEL.END_POINT_REPORT Then Return False
        Dim Identical As Boolean = False 'We are ignoring the identical feature of EP handling
        Dim Dynamic As Boolean = False 'We are ignoring the dynamic feature of the EP handling

        If (CInt(ret(2)) And -1) <> 0 Then Identical = True
        If (CInt(ret(2)) And -1) <> 0 Then Dynamic = True

        ' Only the low seven bits hold the count. For example, a count byte of 131 gives 131 And
        ' 127 = 3, so endpoints 1, 2 and 3 are queried.
        Dim iEndPoints As Byte = CType(CInt(ret(3)) And 127, Byte)
        If iEndPoints < 1 Then Return False

        Dim slist As String = ""
        Dim CChg As List(Of MCPacket) = New List(Of MCPacket)
        Dim cmd As Byte()
        ' Endpoints are queried one at a time in ascending order. An endpoint whose reply is
        ' missing, short or mismatched produces no packet, while the rest still proceed.
        For EP As Byte = 1 To iEndPoints
            cmd = gZwave.Get_MultiChannelCapabilityGet_Real(dv.zwave_nodeid, EP, NoQueue)
            If cmd Is Nothing Then Continue For
            ' The capability reply is read as byte 0 class, byte 1 command, byte 2 endpoint number
            ' (low seven bits), byte 3 generic class, byte 4 specific class, and bytes 5 onward
            ' the endpoint's command classes.
            If cmd.Length < 5 Then Continue For
            If cmd(0) <> Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2 Then
                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Error, expected command class MULTI_CHANNEL_V2 from node " & dv.zwave_nodeid.ToString & ", but got " & cmd(0).ToString & " instead.")
                Continue For
            End If
            If cmd(1) <> ZW_Constants.ZW_CLASS_MULTI_CHANNEL.CAPABILITY_REPORT Then
                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Error, expected command class MULTI_CHANNEL_V2/CAPABILITY_REPORT from node " & dv.zwave_nodeid.ToString & ", but got " & cmd(1).ToString & " instead.")
                Continue For
            End If
            ' A reply whose masked endpoint number differs from the one requested is dropped; for
            ' example, asking for endpoint 3 and receiving 2 skips endpoint 3.
            If (CInt(cmd(2)) And 127) <> EP Then
                If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Error, expected command class MULTI_CHANNEL_V2/CAPABILITY_REPORT number " & EP.ToString & " from node " & dv.zwave_nodeid.ToString & ", but got " & (cmd(2) And 127).ToString & " instead.")
                Continue For
            End If
            Dim iGen As ZW_Constants.ZW_GENERIC_DEVICE_CLASS = CType(cmd(3), ZW_Constants.ZW_GENERIC_DEVICE_CLASS)
            Dim iSpec As ZW_Constants.ZW_SPECIFIC_DEVICE_CLASS = CType(cmd(4), ZW_Constants.ZW_SPECIFIC_DEVICE_CLASS)
            Dim p As New MCPacket
            p.EP = EP
            p.Generic = iGen
            p.Specific = iSpec
            p.CC = New List(Of CommandClasses.Types)
            slist = ""
            Dim tmp As CommandClasses.Types
            ' Each byte from index 5 becomes one class entry. A reply of exactly five bytes yields
            ' a packet with an empty class list, which the creation loop later skips.
            For i As Integer = 5 To cmd.Length - 1
                tmp = CType(cmd(i), CommandClasses.Types)
                ' Battery is left off HSM100 endpoint lists, so no per-endpoint battery child is
                ' created for it.
                If clsZwave.IsHSM100(dv) And tmp = CommandClasses.Types.COMMAND_CLASS_BATTERY Then
                    Continue For
                End If
                p.CC.Add(tmp)
                If String.IsNullOrEmpty(slist) Then
                    slist = tmp.ToString
                Else : slist += ", " & tmp.ToString
                End If
            Next
            CChg.Add(p)
        Next

        Dim NamePre2 As String = ""
        Dim MICheck As New SortedList
        'For Dynamic End Points, it seems you need to issue a Multi_CHannel_Capability_Get to as many EP as you can to 
        'know if you have any missing check points. For instance accessing EPs 1,4,5,9 will show up the way EPs are allocated 
        'for Identical Device classes... so if it goes to a dynamic end point only you are likely only going to get the next in line to be allocated.
        Try
            ' Creation starts only after all endpoints have been queried. It runs in endpoint
            ' order and, within an endpoint, in the order the classes appeared in its report.
            For Each ch As MCPacket In CChg
                If ch.CC Is Nothing Then Continue For
                If ch.CC.Count < 1 Then Continue For
                For Each cc As CommandClasses.Types In ch.CC
                    If Not Valid_Device_Command_Class(cc) Then Continue For

                    ' Battery classes on endpoints of a Danfoss RXZ device produce no child.
                    If cc = CommandClasses.Types.COMMAND_CLASS_BATTERY And gZwave.IsDanfossRXZ(dv) Then Continue For

                    DidMulti = True 'Doesn't have to be in the bit 28 of the Generic ZW+ Info ID to be considered here.

                    'Mark that this was found
                    Try
                        ' Keys are "K" plus the class byte in decimal, e.g. "K50" for byte 50. A
                        ' class seen on a second endpoint raises a duplicate-key error that is
                        ' swallowed, so each class is recorded once and its children are still
                        ' created.
                        MICheck.Add("K" & CType(cc, Byte).ToString, cc)
                    Catch ex As Exception
                    End Try

                    Dim iEP As Integer
                    Try
                        iEP = ch.EP

                        ' Class bytes not defined in the CommandClasses.Types enum are ignored;
                        ' iEP always comes from a packet whose endpoint is 1 or higher.
                        If [Enum].IsDefined(GetType(CommandClasses.Types), cc) And iEP > 0 Then
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Multi-Channel child of " & DeviceName(dv) & " of class " & cc.ToString & " and Instance=" & iEP.ToString)
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")

                            NamePre2 = dv.Name
                            ReSave = False

                            If dv.Name.Contains("Root Device") Then
                                ReSave = True
                                dv.Name = Replace(dv.Name, "Root Device", "Child")
                            End If

                            ' This uses the same three-way routing as the non-instanced path, but
                            ' passes the endpoint number as the instance instead of -1.
                            If cc = CommandClasses.Types.COMMAND_CLASS_METER Then
                                SyncNodes_Step2_ClassSubDevices_UtilChild_Meter(dv, cc, NoQueue, iEP, False)
                            ElseIf cc = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then
                                SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(dv, cc, NoQueue, iEP, False)
                            Else
                                SyncNodes_Step2_ClassSubDevices_UtilChild(dv, cc, NoQueue, iEP, False)
                            End If

                            ' Here the parent is saved only when its name was actually changed and
                            ' restored.
                            If ReSave Then
                                dv.Name = NamePre2 'restore it to what it was
                                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                            End If
                        End If
                    Catch ex As Exception
                        ' If a child helper throws after the rename, the original name is put back
                        ' so the parent is not left called "Child"; the loop then continues with
                        ' the next class.
                        If ReSave AndAlso Not String.IsNullOrEmpty(NamePre2) Then dv.Name = NamePre2 'restore it to what it was
                        WriteMon("Warning", "Exception getting multi-CHANNEL information for " & DeviceName(dv) & ":=" & ex.Message, "")
                    End Try
                Next
            Next

            'Here, we need to add in the non-MUlti portions!
            'For these things we use dv.ZWAVE_Classes_Present, etc...
            'We never change the Name of the parent device at this point
            SyncNodes_Step2_ClassSubDevices_NonMulti(dv, Classes, NamePre2, ReSave, MICheck, NoQueue)
        Catch ex As Exception
            ' Failures outside the per-class handler return False, skipping any remaining
            ' endpoints and the NonMulti step.
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Exception in SyncNodes_Step2_ClassSubDevices_Multi_Channel: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Asks the node, one class at a time, how many instances of that class it has. It creates a
    ''' child per instance when there are two or more, or one non-instanced child (instance -1)
    ''' otherwise. Returns False for a Nothing device or class array, True for an empty array, and
    ''' True after the loop even if some classes failed. A failure for one class is logged as a
    ''' warning and the next class is tried, and DidMulti is set for every class that passes the
    ''' filters, before the node is queried.
    ''' </summary>
    Private Function SyncNodes_Step2_ClassSubDevices_Multi_Instance(ByRef dv As DeviceClass, ByRef Classes() As CommandClasses.Types, ByRef DidMulti As Boolean, ByRef NoQueue As Boolean, ByRef ReSave As Boolean) As Boolean
        If dv Is Nothing Then Return False
        If Classes Is Nothing Then Return False 'fixed for ZWV-265
        If Classes.Length < 1 Then Return True 'skip this node if its the IBT or hidden module or HomeManageables Temp/Humdity sensor, etc.

        Dim NamePre As String = ""
        Try
            For Each cc As CommandClasses.Types In Classes
                If Not Valid_Device_Command_Class(cc) Then Continue For

                If cc = CommandClasses.Types.COMMAND_CLASS_BATTERY And gZwave.IsDanfossRXZ(dv) Then Continue For

                DidMulti = True

                Try
                    ' The reply's first two bytes must equal 96 and 5, followed by the class the
                    ' report concerns and its instance count. Any other reply skips the class and
                    ' creates no child at all.
                    Dim bRet() As Byte = gZwave.Get_MultiInstance_Real(dv.zwave_nodeid, cc, NoQueue)
                    If bRet Is Nothing Then Continue For
                    If bRet.Length < 4 Then Continue For
                    If bRet(0) <> 96 Then Continue For
                    If bRet(1) <> 5 Then Continue For

                    Dim iClass As CommandClasses.Types = CType(bRet(2), CommandClasses.Types)

                    ' For example, a reply of 96, 5, cc, 3 creates three children with instances
                    ' 1, 2 and 3. A count of 1 or 0, or a reply naming a different class, falls
                    ' through to the single non-instanced child below.
                    Dim iCnt As Integer = bRet(3)
                    If [Enum].IsDefined(GetType(CommandClasses.Types), iClass) And iCnt > 1 And iClass = cc Then
                        For i As Integer = 1 To iCnt
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Multi-Instance child of " & DeviceName(dv) & " of class " & iClass.ToString & " and Instance=" & i.ToString)
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("ooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooooo")

                            NamePre = dv.Name
                            ReSave = False

                            If dv.Name.Contains("Root Device") Then
                                ReSave = True
                                dv.Name = Replace(dv.Name, "Root Device", "Child")
                            End If

                            If iClass = CommandClasses.Types.COMMAND_CLASS_METER Then
                                SyncNodes_Step2_ClassSubDevices_UtilChild_Meter(dv, iClass, NoQueue, i, False)
                            ElseIf iClass = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then
                                SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(dv, iClass, NoQueue, i, False)
                            Else
                                SyncNodes_Step2_ClassSubDevices_UtilChild(dv, iClass, NoQueue, i, False)
                            End If

                            If ReSave Then
                                dv.Name = NamePre 'restore it to what it was
                                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                            End If
                        Next i
                    Else
                        ' The fallback uses the class that was asked about, not the one in the
                        ' reply, so a reply naming another class still yields a child for cc.
                        iClass = cc
                        If [Enum].IsDefined(GetType(CommandClasses.Types), iClass) Then
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("  Creating Non-MultiInstance (B) child device of " & DeviceName(dv) & " of class " & iClass.ToString)
                            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")

                            NamePre = dv.Name
                            ReSave = False

                            If dv.Name.Contains("Root Device") Then
                                ReSave = True
                                dv.Name = Replace(dv.Name, "Root Device", "Child")
                            End If

                            ' Unlike the instanced branch, meter has no special case here and goes
                            ' to the generic helper.
                            If iClass = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then
                                SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(dv, iClass, NoQueue, -1, False)
                            Else
                                SyncNodes_Step2_ClassSubDevices_UtilChild(dv, iClass, NoQueue, -1, False)
                            End If

                            If ReSave Then
                                dv.Name = NamePre 'restore it to what it was
                                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A failure on one class is reported and the loop moves on to the next class.
                    WriteMon("Warning", "Exception getting multi-instance information for " & DeviceName(dv) & ":=" & ex.Message, "")
                End Try
            Next cc

        Catch ex As Exception
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Exception in SyncNodes_Step2_ClassSubDevices_Multi_Instance: " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resyncs one node that is already known as a device: it confirms the device, rebuilds its
    ''' base and child devices, enables instant status and reads current levels. Returns False if
    ''' the device is Nothing, lacks bit 4096 in misc, is not found by SyncNodes_HaveDevice, or an
    ''' exception occurs. Otherwise returns True and marks the config as pending save.
    ''' </summary>
    Friend Function SyncSingleNode_Queued(ByRef dv As DeviceClass) As Boolean
        Dim HaveIt As Boolean = False

        Try
            If dv Is Nothing Then
                Return False
            Else
                ' Bit 4096 of misc must be set for the sync to go ahead; with it cleared, the
                ' method returns False before touching gZwave.SyncingNodes.
                If (dv.misc And 4096) <> 0 Then
                    'proceed with sync - otherwise this node no longer exists
                Else
                    Return False
                End If
            End If

        Catch ex As Exception
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Exception-A in SyncSingleNode: " & ex.Message)
            Return False
        End Try

        ' SyncingNodes stays True for the whole sync and is reset to False on each of the three
        ' exits below: device not found, exception, and success.
        gZwave.SyncingNodes = True
        Try
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Starting SyncSingleNode with device " & DeviceName(dv) & " at node " & dv.zwave_nodeid.ToString)

            ' This must run before the build steps because it sets HaveIt; when HaveIt stays
            ' False, nothing is rebuilt.
            SyncNodes_HaveDevice(dv, dv.zwave_nodeid, HaveIt, True)
            If Not HaveIt Then 'check to make sure that we have this current device, create it if not.
                gZwave.SyncingNodes = False
                Return False
            End If

            ' The base device is handled before the class sub-devices, and instant status is
            ' enabled only after both.
            SyncNodes_Step1_NewDevice_2_Base(dv, dv.zwave_nodeid, dv.zwave_nodetype, True)

            SyncNodes_Step2_ClassSubDevices(dv, dv.zwave_nodetype, dv.zwave_nodeid, True, False)

            EnableInstantStatus(dv, False)

            ' A node advertising the security class has its levels read only when it also has a
            ' non-empty secure class array. Without one, the level read is skipped, while nodes
            ' without the security class are always read. Both reads pass eWaitOrNot.Wait.
            If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                'Here, my friends, we find SOME Honeywell Thermostats. And some other ZWave Plus Devices that advertise this....
                If dv.ZWave_Class_Array_Secure IsNot Nothing AndAlso dv.ZWave_Class_Array_Secure.Length > 0 Then
                    WriteMon("Z-Wave", "Getting the current level for the node and any child devices...", "")
                    gZwave.GetAllLevels(dv, clsZwave.eWaitOrNot.Wait, False, False)
                End If
            Else 'no extra wait
                WriteMon("Z-Wave", "Getting the current level for the node and any child devices...", "")
                gZwave.GetAllLevels(dv, clsZwave.eWaitOrNot.Wait, False, False)
            End If

            WriteMon("Z-Wave", "********** Done with sync of Z-Wave Device with Node ID of " & dv.zwave_nodeid.ToString & " **********", "")

            ' This runs last, after levels are read, and only on the success path.
            SetLocationsList()
        Catch ex As Exception
            If (gDebug And DebugVals.ZWV_Debug) = DebugVals.ZWV_Debug Then fDEBUG_ZW("Exception-B in SyncSingleNode: " & ex.Message)
            gZwave.SyncingNodes = False
            Return False
        End Try

        gZwave.SyncingNodes = False
        ' Only a successful sync sets gSaveConfigPending; the failing exits leave it unchanged.
        gSaveConfigPending = True

        Return True
    End Function
#End Region

End Module
