#Region "Imports"

Imports System.Threading
Imports Scheduler.Classes
Imports Scheduler.ZWNet.CC
Imports Scheduler.ZWNet.CC.DMX


#End Region

Partial Module ZWave_Devices

    ''' <summary>
    ''' Ensure that we have the correct information about the device.
    ''' </summary>
    ''' <param name="dv">DeviceClass object of the device to load node details for.</param>
    ''' <param name="GetVersion">Should we load the version information, this takes a bit of time.</param>
    ''' <param name="GetAssociationLimits">Should we get real information about the Association Limitaions.</param>
    ''' <param name="Result">Should we return if this method was successful.</param>
    Friend Sub LoadNodeDetails(ByRef dv As DeviceClass, ByVal GetVersion As Boolean, ByVal GetAssociationLimits As Boolean, Optional ByVal ForceLoadOfManufacturerID As Boolean = False, Optional ByVal ForceGetClasses As Boolean = False, Optional ByRef Result As Boolean = False)
        Dim mfgID As Integer
        Dim dClasses As String = ""

        ' Starts False so every early return reports failure.
        Result = False

        Try
            Dim p As DeviceClass = Nothing

            If ((dv.misc And 262144) <> 0) Or ZW_Constants.InvalidNode(dv.zwave_nodeid) Then
                'This is a child device (could be or could not be sleeping)
                Try
                    p = ZWave_Utils.Get_ZWave_Parent(dv)
                Catch ex As Exception
                    p = Nothing
                End Try
            End If

            ' dv is ByRef, so from here the caller's variable points at the parent. Every later
            ' read, write and the final save then apply to the parent. If the lookup throws or
            ' returns Nothing, the original device is kept.
            If p IsNot Nothing Then dv = p

            mfgID = dv.zwave_MFG_ID

            If dv.zwave_classes Is Nothing Then
                dClasses = ""
            Else
                dClasses = dv.zwave_classes
            End If

            'Get Z-Wave interface, this all takes awhile
            Dim HCI As ZwaveAPI = Nothing

            HCI = GetInterfaceZWAPI(dv.zwave_nodeid)
            If HCI Is Nothing Then
                If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("BravoBex cannot load node details because the requested Z-Wave interface is not operational.")
                WriteMon("Error", "BravoBex cannot load node details because the requested Z-Wave interface is not operational.", "")
                Result = False
                ' Returns before SaveConfigItem, so nothing is saved.
                Return
            End If

            ' Interfaces reporting a Serial API version below 4 skip the node info request and get
            ' fixed defaults instead.
            If HCI.SerialAPIVersion >= 4 Then
                Dim hasBeenSeen As Boolean = False
                Dim node_response As Boolean = False

                node_response = SyncNodes_GetNodeInfo_Classes(dv, HCI, ForceGetClasses, False)

                ' A generic controller that did not answer returns without saving. Any other
                ' device that did not answer falls through to the else branch and still saves.
                If (HCI.ZWNodes(dv.zwave_nodeid).BasicType = ZW_Constants.ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_CONTROLLER) And (HCI.ZWNodes(dv.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER) Then
                    If Not node_response Then
                        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") did not respond to NODE_INFO request and it is a Generic Controller - ending LoadNodeDetails.")
                        Result = False
                        Return
                    End If
                End If

                If node_response Then 'Will mean has been seen
                    'The ZWave interface has seen the device, the node info should be up to date
                    'OR if not then we have tried to update it from the network.
                    Try
                        If HCI.BaudChange IsNot Nothing Then
                            If HCI.BaudChange.Count > 0 Then Global_Vars.gZwave.ProcessBaudChanges()
                        End If
                    Catch ex As Exception
                        ' A failure here is only logged and does not affect Result.
                        WriteMon("Z-Wave Warning", "Could not process change queue: " & ex.Message, "")
                        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Error, could not process change queue: " & ex.Message)
                    End Try

                    ' Set before the remaining queries. An exception later still turns it back to
                    ' False in the outer Catch.
                    Result = True

                    Dim ztmp2 As String = ""

                    If Not dv.ZWave_Classes_Present Then
                        WriteMon("Z-Wave", "Device: " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ") does not report as supporting any Z-Wave classes.", "")
                    Else
                        For i As Integer = 0 To dv.ZWave_Class_Array.Length - 1
                            If ztmp2.Trim = "" Then
                                ztmp2 = dv.ZWave_Class_Array(i).ToString
                            Else
                                ztmp2 &= ", " & dv.ZWave_Class_Array(i).ToString
                            End If
                        Next
                        WriteMon("Z-Wave", "Device: " & DeviceName(dv) & " (Node " & dv.zwave_nodeid.ToString & ") supports class(es): " & ztmp2, "")
                    End If

                    If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC) Then
                        ' zwave_MFG_ID doubles as a retry state: 0 means never tried, -1 means no
                        ' manufacturer class, and values below -1 count failed attempts. Both 0
                        ' and below -1 trigger another request.
                        If (dv.zwave_MFG_ID < -1) Or (dv.zwave_MFG_ID = 0) Or ForceLoadOfManufacturerID Then
                            'do not have MFG_ID, and if not < -1 then we have not tried it yet
                            'Request information from the device MFG_ID
                            Global_Vars.gZwave.Get_Set_Manufacturer_ID(dv, False)

                            'Do we have it?.
                            If (dv.zwave_MFG_ID = 0) Then dv.zwave_MFG_ID = -4 'We don't, try what ever we had before (hope it's correct and if not correctly identify it with time)
                            ' If the request leaves the value at 0, it becomes -4 and then -3.
                            ' Later failing calls step it -2, then -1, and -1 no longer qualifies
                            ' for a retry.
                            If dv.zwave_MFG_ID < -1 Then dv.zwave_MFG_ID += 1 'Keep track of the number of times we have tried.
                        End If
                    Else
                        If (dv.zwave_MFG_ID = 0) Then
                            WriteMon("Z-Wave", "Z-Wave device " & dv.zwave_nodeid.ToString & " does not support manufacturer specific class, manufacturer unknown", "")
                            ' Marking -1 stops this message repeating and keeps the device out of
                            ' the retry condition.
                            dv.zwave_MFG_ID = -1
                        End If
                    End If

                    'cooper (all?) needs COMMAND_CLASS SWITCH_ALL to function with all devices, otherwise 
                    'button on device turns off device and only network can turn on
                    Try
                        If dv.zwave_MFG_ID = 26 Then
                            If dv.zwave_MFG_Prod_Type = 21330 Or dv.zwave_MFG_Prod_Type = 17473 Then
                                If Not dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) Then
                                    Dim ztmp As String = ""

                                    ztmp = dv.ZWave_Classes_Get_String
                                    ' Appends the class's numeric byte value as text. This only
                                    ' changes the stored list; the device is not asked.
                                    ztmp = ztmp & ", " & CByte(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL).ToString
                                    dv.ZWave_Classes_Set_String = ztmp
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Exception making the Cooper (ALL) change: " & ex.Message)
                    End Try

                Else
                    WriteMon("Warning", "Could not get supported classes from device with ID " & dv.zwave_nodeid & ". Using existing information or defaults.", "")
                    Result = False
                    ' Skips the version and association queries but still saves the existing
                    ' record, with Result left False.
                    GoTo SaveDevice
                End If

                'Get the version of the device
                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) Then
                    Dim sVersionString As String = ""

                    ' The cached version is reused unless it is empty or GetVersion forces a fresh
                    ' request.
                    If String.IsNullOrEmpty(dv.ZWave_Node_Version) Or (GetVersion = True) Then
                        sVersionString = Global_Vars.gZwave.Get_Version_Real(dv, False)
                    Else
                        sVersionString = dv.ZWave_Node_Version
                    End If

                    If String.IsNullOrEmpty(sVersionString) And String.IsNullOrEmpty(dv.ZWave_Node_Version) Then
                        WriteMon("Z-Wave", "No version information available for device.", "")
                    Else
                        Dim tVersionDeviceFormat As String = ""

                        tVersionDeviceFormat = Schlage_Decode(dv, Schlage_Decode_Enum.Product)

                        If Not String.IsNullOrEmpty(tVersionDeviceFormat) Then
                            WriteMon("Z-Wave", "Schlage Lock Product = " & tVersionDeviceFormat, "")
                        End If

                        tVersionDeviceFormat = Schlage_Decode(dv, Schlage_Decode_Enum.Version)

                        If Not String.IsNullOrEmpty(tVersionDeviceFormat) Then
                            WriteMon("Z-Wave", "Schlage Lock Version = " & tVersionDeviceFormat, "")
                        End If

                        WriteMon("Z-Wave", "Z-Wave device " & dv.zwave_nodeid.ToString & " version: " & sVersionString, "")
                    End If

                End If

                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Then
                    ' Re-query when forced, or when either the group limit or the per-group counts
                    ' were never loaded.
                    If GetAssociationLimits Or (dv.zwave_max_groups < 1) Or (dv.ZWave_Assoc_Groups_Count < 1) Then

                        ' If Get_Assoc_Groupings_Limit throws, this 1 stays on the object in
                        ' memory, but the save is skipped.
                        dv.zwave_max_groups = 1

                        dv.zwave_max_groups = Global_Vars.gZwave.Get_Assoc_Groupings_Limit(dv, False)

                        If Not Global_Vars.gZwave.Get_Assoc_Group_Node_Limits(dv, False) Then
                            ' When per-group limits are unknown, the message falls back to the
                            ' overall group limit.
                            If (dv.ZWave_Assoc_Groups_Count < 1) Then
                                WriteMon("Z-Wave Warning", "Failed to get the association group node limits - assuming " & dv.zwave_max_groups.ToString & " groups are available.", "")
                            Else
                                WriteMon("Z-Wave Warning", "Failed to get the association group node limits - assuming " & dv.ZWave_Assoc_Groups_Count.ToString & " groups are available.", "")
                            End If
                        Else
                            WriteMon("Z-Wave", "Device supports " & dv.ZWave_Assoc_Groups_Count & " groups for associations", "")
                        End If

                        ' Both branches call this, so it runs for every device with the
                        ' association class, whether or not limits were re-queried.
                        Call EnableInstantStatus(dv, False)
                    Else
                        Call EnableInstantStatus(dv, False)
                    End If
                End If

                Result = True
            Else

                ' Fallback defaults: four association groups numbered 1 to 4. Assoc_Grp_InUse(3)
                ' holds four elements, indexes 0 to 3.
                dv.zwave_max_groups = 4

                Dim Assoc_Grp_InUse(3) As Int32

                For AG_Count As Integer = 0 To 3
                    Assoc_Grp_InUse(AG_Count) = AG_Count + 1
                Next

                dv.ZWave_Assoc_Groups_Integer = Assoc_Grp_InUse
                dv.ZWave_Got_Assoc_Group_Limits = True

                ' This replaces the whole stored class list with the association class alone.
                dv.ZWave_Classes_Set_String = CStr(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION)

                If (dv.zwave_MFG_ID < -1) Or (dv.zwave_MFG_ID = 0) Then
                    'do not have MFG_ID, and if not < -1 then we have not tried it yet
                    'Request information from the device MFG_ID
                    Global_Vars.gZwave.Get_Set_Manufacturer_ID(dv, False)

                    'Do we have it?.
                    If (dv.zwave_MFG_ID = 0) Then dv.zwave_MFG_ID = -4 'We don't, try what ever we had before (hope it's correct and if not correctly identify it with time)
                    ' Same retry counter as the newer-interface path: -4 becomes -3 and climbs to
                    ' -1, where requests stop.
                    If dv.zwave_MFG_ID < -1 Then dv.zwave_MFG_ID += 1 'Keep track of the number of times we have tried.
                End If

                Result = True
            End If

SaveDevice:

            SaveConfigItem(Global_Enums.DBSaveWhat.Devices, dv, False, 0)

        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception in Load Node Details(" & Erl.ToString & "): " & ex.Message, "")
            If (Global_Vars.gDebug And 64) = 64 Then fDEBUG_ZW("Exception in Load Node Details(" & Erl.ToString & "): " & ex.Message)
            Result = False
        End Try

    End Sub

End Module
