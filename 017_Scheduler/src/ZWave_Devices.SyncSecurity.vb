' Synchronizes an already-known Z-Wave device with its live node. SyncNodes_HaveDevice first makes
' sure a device that advertises the security class has a secure command-class list, filled by
' SyncNodes_SecurityClasses, and only then lets LoadNodeDetails refresh it.
' SyncNodes_SecurityClasses asks the node, polls the shared gZwave node table for about six
' seconds, and if that yields nothing falls back to a fixed list chosen by identifying the device
' from its version data. SyncNodes_Step2_ClassSubDevices merges normal and secure classes and
' sends the device to multi-channel, multi-instance, thermostat, single-class or multi-class child
' creation.
Option Strict Off
Option Explicit On 

#Region "Imports"

Imports Zensys.ZWave
Imports Zensys.ZWave.Devices
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.CommandClasses

Imports ZWaveNode = Zensys.ZWave.Devices.ZWaveNode

#End Region

Partial Module ZWave_Devices

#Region "ZWave Devices - Part 5"

    ''' <summary>
    ''' Refreshes a device that already exists. InitOK is an output: it is false if the secure class
    ''' fetch fails or anything throws, and otherwise it is whatever LoadNodeDetails leaves in it.
    ''' ReloadAll switches all four LoadNodeDetails flags on together.
    ''' </summary>
    Private Sub SyncNodes_HaveDevice(ByRef dv As Scheduler.Classes.DeviceClass, ByRef id As Short, ByRef InitOK As Boolean, Optional ByVal ReloadAll As Boolean = False)

        ' The device exists - update everything

        gZwave.SyncNodesStatus = "Reloading information for device " & DeviceName(dv)

        WriteMon("Z-Wave", "---------------------------------------------------------------------------------", "")
        WriteMon("Z-Wave", "********** Reloading Z-Wave Device with Node ID of " & id.ToString & " **********", "")

        Try

            ' Secure classes are fetched only when the device supports the security class and no
            ' secure list is stored, whether that list is Nothing or empty, so a device with a
            ' saved list skips the network round trip.
            If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_SECURITY) Then
                Dim sec_nf As Boolean = False
                If dv.ZWave_Class_Array_Secure Is Nothing Then
                    sec_nf = True
                ElseIf dv.ZWave_Class_Array_Secure.Length < 1 Then
                    sec_nf = True
                End If
                If sec_nf Then
                    InitOK = SyncNodes_SecurityClasses(dv)
                    If Not InitOK Then
                        WriteMon("Z-Wave", "Warning: Could not get SECURE command classes for node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ".  Cannot continue.", "")
                        If ((gDebug And 64) = 64) Then fDEBUG_ZW("Warning: Could not get SECURE command classes for node " & dv.zwave_nodeid.ToString & ", " & DeviceName(dv) & ".  Cannot continue.")
                        ' Leaving the Try here skips LoadNodeDetails entirely, so a secure device
                        ' without its secure class list is never reloaded in this pass.
                        Exit Try
                    End If
                End If
            End If

            ' The same InitOK variable is passed through, so the reload's own result replaces the
            ' true left by a successful secure class fetch.
            If ReloadAll Then
                LoadNodeDetails(dv, True, True, True, True, InitOK)
            Else
                LoadNodeDetails(dv, False, False, False, False, InitOK)
            End If

        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception synchronizing existing device: " & ex.Message, "")
            If ((gDebug And 64) = 64) Then fDEBUG_ZW("Exception synchronizing existing device: " & ex.Message)
            ' Any exception counts as a failed initialisation for the caller, even if the secure
            ' class fetch already succeeded.
            InitOK = False
        End Try

        ' This closing banner is written on every path, including failures, so each header in the
        ' monitor log has a matching footer.
        WriteMon("Z-Wave", "========== Done with Z-Wave Device with Node ID of " & id.ToString & " ==========", "")

    End Sub

    ''' <summary>
    ''' Runs security inclusion for the node and returns true only when Security_Add_Node reports
    ''' success. A null device, an invalid node id or an exception all give false, and the exception
    ''' path ends at the final Return False.
    ''' </summary>
    Private Function SyncNodes_SecuritySchemeKey(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        Dim success As Boolean = False

        Dim nodeid As Integer = dv.zwave_nodeid
        If ZW_Constants.InvalidNode(nodeid) Then Return False

        Try

            WriteMon("Z-Wave", "Negotiating SECURITY SCHEME for " & DeviceName(dv) & " (" & nodeid.ToString & ")", "")

            success = Security_Add_Node(nodeid)

            If Not success Then
                ' These two messages only advise the user. The method does not retry, and the
                ' caller decides what a false result means.
                WriteMon("Z-Wave", "Failed to get SECURITY SCHEME from node " & nodeid.ToString & ".  Device may not be added properly to BravoBex.", "")
                WriteMon("Z-Wave", "The security device may have a timeout when adding to the network, bring the device close to BravoBex and use the Add Node button to add it (remove it first)", "")
                If ((gDebug And 64) = 64) Then fDEBUG_ZW("Error, Security Add Node returned FALSE")
                Return False
            End If

            Return True

        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception in Security Scheme Key: " & ex.Message, "")
            If ((gDebug And 64) = 64) Then fDEBUG_ZW("Exception in Security Scheme Key: " & ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Fills the device's secure command-class list in up to three stages: a live
    ''' SECURITY_SUPPORTED query, then a fixed list for a device recognised by its version data,
    ''' then a final check. The result is true when the live reply arrived with a non-null list, or
    ''' when the device ends up with a non-empty secure list.
    ''' </summary>
    Private Function SyncNodes_SecurityClasses(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        Dim success As Boolean = False

        Dim nodeid As Integer = dv.zwave_nodeid
        If ZW_Constants.InvalidNode(nodeid) Then Return False

        WriteMon("Z-Wave", "Getting SECURITY class information for " & DeviceName(dv) & " (" & nodeid.ToString & ")", "")

        ' A successful send here means only that the request went out. The secure class data
        ' arrives separately and sets HaveSecureClassInfo on the shared node entry, which is why
        ' the loop below polls it.
        success = gZwave.Get_SECURITY_SUPPORTED_Real(nodeid, False, -1)

        If success Then

            Dim st As Stopwatch = New Stopwatch()
            st.Start()

            ' The loop checks the flag every 100 ms and yields through ZWave_DoEvents so the reply
            ' can be processed meanwhile. The condition is tested after each pass, so the flag is
            ' checked at least once and at most about 60 times, roughly 6 seconds, before the loop
            ' gives up.
            Do
                If gZwave.zwave1.ZWNodes(nodeid).HaveSecureClassInfo Then
                    Exit Do
                End If
                System.Threading.Thread.Sleep(100)
                ZWave_DoEvents()
            Loop While st.ElapsedMilliseconds <= 5999

            If gZwave.zwave1.ZWNodes(nodeid).HaveSecureClassInfo Then

                If Not gZwave.zwave1.ZWNodes(nodeid).ClassesSupportedSecure Is Nothing Then
                    If gZwave.zwave1.ZWNodes(nodeid).ClassesSupportedSecure.Length > 0 Then

                        'remove specific classes not supported
                        Dim fcc As CommandClasses.Types
                        Dim alist As New List(Of CommandClasses.Types)
                        ' Association, power level, mark and manufacturer-specific codes are
                        ' dropped from the reported secure list before it is stored on the device.
                        ' For example, a reply of [association, battery, mark] stores only
                        ' [battery].
                        For Each fcc In gZwave.zwave1.ZWNodes(nodeid).ClassesSupportedSecure
                            If fcc = CommandClasses.Types.COMMAND_CLASS_ASSOCIATION Or _
                                fcc = CommandClasses.Types.COMMAND_CLASS_ASSOCIATION Or _
                                fcc = CommandClasses.Types.COMMAND_CLASS_POWERLEVEL Or _
                                fcc = CommandClasses.Types.COMMAND_CLASS_MARK Or _
                                fcc = CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC Then
                                'Can not add device
                            Else
                                alist.Add(fcc)
                            End If
                        Next
                        ' If every reported class was filtered out, the device's existing secure
                        ' list is left untouched, yet the method still returns true below.
                        If alist.Count > 0 Then
                            dv.ZWave_Classes_Set_Array_Secure = alist.ToArray
                            Try
                                ' A failed save is ignored, so the in-memory list stays set and
                                ' the method's result does not depend on persistence.
                                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                            Catch exx As Exception
                            End Try
                        End If

                    Else
                        ' An empty reported list resets the node's flag so a later call will query
                        ' again. Control still reaches the Return True below, because that return
                        ' sits outside this inner check.
                        gZwave.zwave1.ZWNodes(nodeid).HaveSecureClassInfo = False
                    End If

                    If ((gDebug And 64) = 64) Then fDEBUG_ZW("Node " & nodeid.ToString & " Supported Secure=" & dv.ZWave_Classes_Get_Names_Secure)
                    WriteMon("Z-Wave", "Node " & nodeid.ToString & " Supported Secure Classes=" & dv.ZWave_Classes_Get_Names_Secure, "")
                    Return True

                End If
            End If

        End If

        ' This stage runs only when the live query failed, timed out, or returned a Nothing list,
        ' and the device still has no stored secure list.
        Dim sec_nf As Boolean = False
        If dv.ZWave_Class_Array_Secure Is Nothing Then
            sec_nf = True
        ElseIf dv.ZWave_Class_Array_Secure.Length < 1 Then
            sec_nf = True
        End If

        If sec_nf Then

            Try

                ' The fallback needs the version class. The cached ZWave_Node_Version is
                ' preferred, and the node is queried only when the cache is empty.
                If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_VERSION) Then

                    Dim v_ver As String = ""

                    If String.IsNullOrEmpty(dv.ZWave_Node_Version) Then
                        v_ver = gZwave.Get_Version_Real(dv, False)
                    Else
                        v_ver = dv.ZWave_Node_Version
                    End If

                    ' With no version text from the cache or the node, identification is
                    ' impossible, so the fallback is abandoned. Control then goes to the final
                    ' check, which returns false.
                    If String.IsNullOrEmpty(v_ver) And String.IsNullOrEmpty(dv.ZWave_Node_Version) Then
                        Exit Try
                    End If

                    Dim Schlage_ver As String = ""
                    Schlage_ver = Schlage_Decode(dv, Schlage_Decode_Enum.Product)
                    Schlage_ver = Schlage_Decode(dv, Schlage_Decode_Enum.Version)

                    Dim rval As Schlage_Lock_Enum = Schlage_Lock_Enum.Unknown
                    rval = Schlage_Lock(dv)

                    ' Only a device identified as Version1 gets a secure list without a live
                    ' reply. Any other result leaves the list empty and the final check fails.
                    If rval = Schlage_Lock_Enum.Version1 Then

                        Dim an_list As List(Of CommandClasses.Types) = New List(Of CommandClasses.Types)

                        an_list.Add(&H80)
                        an_list.Add(&H71)
                        an_list.Add(&H62)
                        an_list.Add(&H63)
                        an_list.Add(&H70)
                        an_list.Add(&H20)
                        an_list.Add(&H86)

                        ' The same fixed list is written to the device and to the shared node
                        ' entry, and the node's flag is set. Later code that reads either source,
                        ' or checks HaveSecureClassInfo, then sees a complete answer and does not
                        ' query again.
                        dv.ZWave_Classes_Set_Array_Secure = an_list.ToArray
                        gZwave.zwave1.ZWNodes(nodeid).ClassesSupportedSecure = an_list.ToArray
                        gZwave.zwave1.ZWNodes(nodeid).HaveSecureClassInfo = True

                        Try
                            SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
                        Catch ex As Exception
                        End Try

                        If ((gDebug And 64) = 64) Then fDEBUG_ZW("Node " & nodeid.ToString & " Supported Secure (By ID)=" & dv.ZWave_Classes_Get_Names_Secure)
                        WriteMon("Z-Wave", "Node " & nodeid.ToString & " Supported Secure (By ID) Classes=" & dv.ZWave_Classes_Get_Names_Secure, "")

                    End If

                End If

            Catch ex As Exception

            End Try

        End If

        ' Whichever stage ran, this final test decides the result: the device must now hold a
        ' non-empty secure list for the method to return true.
        sec_nf = False
        If dv.ZWave_Class_Array_Secure Is Nothing Then
            sec_nf = True
        ElseIf dv.ZWave_Class_Array_Secure.Length < 1 Then
            sec_nf = True
        End If

        If sec_nf Then
            WriteMon("Z-Wave", "Failed (A) to get SECURE command classes from node " & nodeid.ToString & ".  Device may not be added properly to BravoBex.", "")
            If ((gDebug And 64) = 64) Then fDEBUG_ZW("Error, Get_SECURITY_SUPPORTED returned FALSE")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a display name from the sensor type's enum name: underscores become spaces, then each
    ''' word is proper-cased. CO2_Level becomes "Co2 Level" under proper case, so that one value is
    ''' overridden with "CO2 Level".
    ''' </summary>
    Friend Function CleanZWMultiSensorType(ByVal ZWM As ZW_Constants.ZW_Multilevel_Sensor_Type) As String

        Dim sIn As String = ZWM.ToString

        sIn = Replace(sIn, "_", " ")

        sIn = StrConv(sIn, vbProperCase)

        If ZWM = ZW_Constants.ZW_Multilevel_Sensor_Type.CO2_Level Then
            sIn = "CO2 Level"
        End If

        Return sIn

    End Function

    ''' <summary>
    ''' Returns the number that follows "lib:" in a version string, or -1 when the string is empty
    ''' or lacks either "lib:" or "app:". For example, "Lib: 2.78 App: 1.0" becomes "2.78 / 1.0"
    ''' after the replacements, the first split part is "2.78 ", and Val gives 2.78. Text with no
    ''' leading number gives 0 from Val, not -1.
    ''' </summary>
    Friend Function ZWave_Lib_Version(ByVal sIn As String) As Single

        If StringIsNullOrEmpty(sIn) Then Return -1
        If Not sIn.ToLower.Contains("lib:") Then Return -1
        If Not sIn.ToLower.Contains("app:") Then Return -1

        sIn = Replace(sIn.ToLower, "lib:", "")
        ' Replacing "app:" with "/" makes the library value the first field of the split whatever
        ' text surrounds it. The match is case-insensitive because the string is lowered first.
        sIn = Replace(sIn.ToLower, "app:", "/").Trim

        Dim ss() As String = Split(sIn, "/")
        Dim v As Single

        v = Val(ss(0).Trim)

        Return v

    End Function

    ''' <summary>
    ''' Decides how a node is broken into child devices. It merges the normal and secure class
    ''' lists, may hand off to the multi-channel or multi-instance helpers, creates thermostat and
    ''' wake-up extras, and finally creates children for one class or for many. When the device name
    ''' contains "Root Device", it is changed to "Child" while children are created and restored
    ''' afterwards.
    ''' </summary>
    Private Sub SyncNodes_Step2_ClassSubDevices(ByRef dv As Scheduler.Classes.DeviceClass, ByRef ntype As ZW_Constants.ZW_GENERIC_DEVICE_CLASS, ByRef id As Short, ByVal NotNew As Boolean, ByVal NoQueue As Boolean)

        Dim AddedRootDevice As Boolean = False
        Dim won As String = ""
        Dim alist As SortedList
        Dim RootAddChild0 As SortedList = New SortedList
        Dim RootNameCleaned As String = ""
        Dim DontSetChildNames As Boolean = False

        If dv Is Nothing Then Exit Sub
        If dv.Name Is Nothing Then dv.Name = ""

        Dim MultiChannel As Boolean = False
        Dim BitMaskArray() As CommandClasses.Types = Nothing

        alist = New SortedList()

        ' Normal and secure classes go into one SortedList keyed by enum name. A class present in
        ' both lists therefore appears once, and the merged order is alphabetical by name, not by
        ' class code.
        If dv.ZWave_Classes_Present Then
            If Not dv.ZWave_Class_Array Is Nothing Then
                If dv.ZWave_Class_Array.Length > 0 Then
                    Dim Zcc1 As CommandClasses.Types
                    For Each Zcc1 In dv.ZWave_Class_Array
                        Try
                            If Not alist.ContainsKey(Zcc1.ToString) Then alist.Add(Zcc1.ToString, Zcc1)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End If

        If dv.ZWave_Secure_Classes_Present Then
            If Not dv.ZWave_Class_Array_Secure Is Nothing Then
                If dv.ZWave_Class_Array_Secure.Length > 0 Then
                    Dim Zcc1 As CommandClasses.Types
                    For Each Zcc1 In dv.ZWave_Class_Array_Secure
                        Try
                            If Not alist.ContainsKey(Zcc1.ToString) Then alist.Add(Zcc1.ToString, Zcc1)
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End If

        Dim ChildList As New List(Of CommandClasses.Types)

        For i As Integer = 0 To alist.Count - 1
            ' Each stored class is converted to a byte and back to the class type, so the order of
            ' BitMaskArray follows the sorted names. If both lists are empty, BitMaskArray stays
            ' Nothing, which blocks the multi-instance branch below.
            ChildList.Add(CByte(alist.GetByIndex(i)))
        Next

        If ChildList.Count > 0 Then BitMaskArray = ChildList.ToArray

        If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE) Then
            If dv.ZWave_Classes_Present = True Or dv.ZWave_Secure_Classes_Present = True Then
                If BitMaskArray Is Nothing = False Then

                    If Not dv.MISC_Check(dvMISC.MISC_UNUSED_03) Then
                        Dim MInstanceVer As Byte = 0
                        Try
                            MInstanceVer = gZwave.Get_CC_Version_Real(dv, CommandClasses.Types.COMMAND_CLASS_MULTI_INSTANCE, NoQueue)
                        Catch ex As Exception
                            MInstanceVer = 0
                        End Try
                    End If

                    Dim isMC As Boolean = False
                    isMC = clsZwave.IsMultiChannel(dv)

                    ' Multi-channel and multi-instance nodes take different helpers. If the chosen
                    ' helper reports an error, the whole method stops, so no thermostat, wake-up
                    ' or single-class children are created for that node.
                    If isMC Then
                        If Not SyncNodes_Step2_ClassSubDevices_Multi_Channel(dv, BitMaskArray, AddedRootDevice, NoQueue, DontSetChildNames) Then
                            If ((gDebug And 64) = 64) Then fDEBUG_ZW("Error getting multi-instance or multi-channel information from node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")")
                            WriteMon("Warning", "An error was reported attempting to get multi-channel or multi-instance information from node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")", "")
                            Exit Sub
                        End If
                    Else
                        If Not SyncNodes_Step2_ClassSubDevices_Multi_Instance(dv, BitMaskArray, AddedRootDevice, NoQueue, DontSetChildNames) Then
                            If ((gDebug And 64) = 64) Then fDEBUG_ZW("Error getting multi-instance or multi-channel information from node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")")
                            WriteMon("Warning", "An error was reported attempting to get multi-channel or multi-instance information from node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ")", "")
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then

            RootNameCleaned = dv.Name
            DontSetChildNames = False

            If dv.Name.Contains("Root Device") Then
                DontSetChildNames = True
                dv.Name = Replace(dv.Name, "Root Device", "Child")
            End If

            ' Radiator thermostats get a climate-schedule child and a battery child instead of a
            ' thermostat-mode child. The early exit after saving skips the wake-up handling and
            ' the class-count logic below.
            If gZwave.IsDanfossRadiator(dv) Then

                If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                If ((gDebug And 64) = 64) Then fDEBUG_ZW("  Creating child device for Danfoss device " & DeviceName(dv) & " of class COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE")
                If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                SyncNodes_Step2_ClassSubDevices_UtilChild(dv, CommandClasses.Types.COMMAND_CLASS_CLIMATE_CONTROL_SCHEDULE, NoQueue, -1, False)

                If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                If ((gDebug And 64) = 64) Then fDEBUG_ZW("  Creating child device for Danfoss device " & DeviceName(dv) & " of class COMMAND_CLASS_BATTERY")
                If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                SyncNodes_Step2_ClassSubDevices_UtilChild(dv, CommandClasses.Types.COMMAND_CLASS_BATTERY, NoQueue, -1, False)

                If DontSetChildNames = True Then
                    dv.Name = RootNameCleaned
                End If

                ' A radiator still named "unknown…" is renamed using its node id. For example,
                ' node 12 becomes "Radiator Thermostat 12".
                If dv.Name.ToLower.StartsWith("unknown") Then dv.Name = "Radiator Thermostat " & dv.zwave_nodeid.ToString
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)

                Exit Sub

            End If

            If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
            If ((gDebug And 64) = 64) Then fDEBUG_ZW("  Creating Non-MultiInstance (C) child device of " & DeviceName(dv) & " of class THERMOSTAT_MODE")
            If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
            ' Every other thermostat gets a thermostat-mode child. Unlike the radiator branch, it
            ' then goes on to the wake-up and class-count steps.
            SyncNodes_Step2_ClassSubDevices_UtilChild(dv, CommandClasses.Types.COMMAND_CLASS_THERMOSTAT_MODE, NoQueue, -1, True)

            If DontSetChildNames = True Then
                dv.Name = RootNameCleaned
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
            End If

        End If

        ' For wake-up devices, the version 2 capability query is only logged when it succeeds, and
        ' a wake-up notification is issued either way. Exceptions from either call are swallowed
        ' so child creation can continue.
        If dv.ZWave_CheckClass(CommandClasses.Types.COMMAND_CLASS_WAKE_UP) Then
            Try
                'Vers 2
                If gZwave.Get_WakeUpV2_Capabilities_Real(dv, NoQueue) Then
                    WriteMon("Z-Wave", "Node " & dv.zwave_nodeid.ToString & " (" & DeviceName(dv) & ") supports the Wake-Up Command Class Version 2 - Capabilities were retrieved successfully.", "")
                End If
                gZwave.WakeUpNotification(dv.zwave_nodeid, NoQueue, False)
            Catch ex As Exception
            End Try
        End If

        ' A root device added by the multi-channel or multi-instance helper ends the method here,
        ' so no second set of children is made from the root's own classes.
        If AddedRootDevice Then
            'dont add a root device reference.  Root device stored as dv (sent to this subroutine)
            Exit Sub
        End If


        ' Count_Device_Command_Classes picks the path. With zero classes, only a default name from
        ' the node type is set. With more than one, the multi-class helper is used. With exactly
        ' one, a single child is created for that class.
        If Count_Device_Command_Classes(dv) = 0 Then
            If String.IsNullOrEmpty(dv.Name) Then dv.Name = ""
            If dv.Name.Trim = "" Then
                dv.Name = gZwave.GetNodeTypeString(dv.zwave_nodetype)
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
            End If
        Else
            If Count_Device_Command_Classes(dv) > 1 Then
                SyncNodes_Step2_ClassSubDevices_NonMulti(dv, BitMaskArray, RootNameCleaned, DontSetChildNames, RootAddChild0, NoQueue)
            Else
                Dim Zcc1 As CommandClasses.Types
                Zcc1 = Get_Single_Device_Command_Class(dv)
                ' A lone mark on a generic or static controller that reports no normal classes is
                ' treated as controller replication, so the controller still gets a child. Any
                ' other lone mark produces no child.
                If Zcc1 = CommandClasses.Types.COMMAND_CLASS_MARK Then
                    If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Or _
                        dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then
                        If Not dv.ZWave_Classes_Present Then
                            Zcc1 = CommandClasses.Types.COMMAND_CLASS_CONTROLLER_REPLICATION
                        End If
                    End If
                End If
                If Zcc1 <> CommandClasses.Types.COMMAND_CLASS_MARK Then
                    RootNameCleaned = dv.Name
                    DontSetChildNames = False
                    If dv.Name.Contains("Root Device") Then
                        DontSetChildNames = True
                        dv.Name = Replace(dv.Name, "Root Device", "Child")
                    End If
                    If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                    If ((gDebug And 64) = 64) Then fDEBUG_ZW("  Creating Non-MultiInstance (E) child device of " & DeviceName(dv) & " of class " & Zcc1.ToString)
                    If ((gDebug And 64) = 64) Then fDEBUG_ZW("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")

                    ' Multilevel sensors go through their own helper. Every other single class
                    ' uses the generic child helper.
                    If Zcc1 = CommandClasses.Types.COMMAND_CLASS_SENSOR_MULTILEVEL Then SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel(dv, Zcc1, NoQueue, -1, True) Else SyncNodes_Step2_ClassSubDevices_UtilChild(dv, Zcc1, NoQueue, -1, True) ' a sensor's type comes from its report (as in ZWave_Devices.MultiChannel)

                    If DontSetChildNames = True Then dv.Name = RootNameCleaned

                    SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)

                End If

            End If

            ' Whatever path was taken, a device left with a blank name gets its node-type string
            ' and is saved.
            If String.IsNullOrEmpty(dv.Name) Then dv.Name = ""

            If dv.Name.Trim = "" Then
                dv.Name = gZwave.GetNodeTypeString(dv.zwave_nodetype)
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
            End If

        End If

    End Sub

#End Region

End Module
