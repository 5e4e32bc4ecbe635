Imports System.Threading

Partial Module ZWave_Devices

#Region "Device Synch"

    ''' <summary>
    ''' Phase 2 of 3. With NotNew True the device already exists, so ref, location, node id,
    ''' address, poll settings and the node-detail load are skipped, and a name is only filled in
    ''' where it is empty. Device type, the misc bits and CustomStatus are reset on every call.
    ''' </summary>
    Private Sub SyncNodes_Step1_NewDevice_2_Base(ByRef dvNew As Classes.DeviceClass, ByRef id As Short, ByRef ntype As ZW_Constants.ZW_GENERIC_DEVICE_CLASS, Optional ByVal NotNew As Boolean = False)

        '----------------------------------------------
        ' This is phase 2 of 3 that needs to be done for new devices.
        ' The second phase does the following:
        '  -Assigns a new HC:DC code
        '  -Assigns a location (default location)
        '  -Adds the new device to the device collection
        '  -Loads the device with all it's details
        '  -Sets the device type & class
        '----------------------------------------------

        Dim code As String = ""
        Dim dloc As String = GetConfigSetting("AutoHome", "Settings", "DefaultLocation", "Z-Wave Interface")

        Try

            ' A fresh CustomStatus replaces any existing one, also on NotNew calls, so earlier
            ' status items are dropped.
            dvNew.CustomStatus = New Classes.CustomStatus
            dvNew.CustomStatus.ItemStatus = New Collection

            If Not NotNew Then

                ' A ref already assigned is kept; GenDevRef runs only when ref is 0.
                If dvNew.ref = 0 Then
                    dvNew.ref = GenDevRef()
                End If

                ''Set the default location for the device
                dvNew.location = dloc
                If Global_Vars.bUseLocation2 Then
                    dvNew.location2 = "Z-Wave"
                End If

                ''Set the z-wave node id on the device
                dvNew.zwave_nodeid = id

                ''We need to assign a new address for the device
                code = Global_Utils.GetFreeVirtualCode(dvNew)

                ''Save it to the device
                dvNew.hc = Mid(code, 1, 1) 'GetFreeVirtualCode returns HC & DC without any punctuation
                ' The first character is the house code and the rest is the device code, e.g.
                ' "Q12" gives hc "Q" and dc "12".
                dvNew.dc = Mid(code, 2)

                ''Add the device to the devices collection
                Global_Utils.DV_Request(Global_Enums.DeviceList_Request.Add_Device, dvNew)

            End If

            If Not NotNew Then

                ''Set the default poll rate for the device
                dvNew.zwave_polltimer = 600
                dvNew.zwave_pollrate = 0

            End If

            ''We need to set what KIND OF DEVICE this device is!
            dvNew.zwave_nodetype = ntype

            ''Set the default misc settings for the device
            dvNew.misc = dvNew.misc Or 4096

            Try
                ' A failure is logged, and classification below still runs on whatever class info
                ' the device already has.
                If Not NotNew Then LoadNodeDetails(dvNew, True, True, False, False, False)
            Catch ex As Exception
                WriteMon("Error", "Exception in SyncNodes(NewDevice) caused by LoadNodeDetails: " & ex.Message, "")
            End Try

            ''-----------------------------

            ''Let's try figuring out some details about this thing...
            Dim linked As Boolean = False

            ' Order matters here. The remote-switch reset comes after the class checks, so it
            ' overrides them. The thermostat and radiator-valve checks come after that and can set
            ' linked back to True.
            If Count_Device_Command_Classes(dvNew) > 1 Then ' do we have more than one class

                linked = True

            End If

            If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MULTI_CHANNEL_V2) Then

                linked = True

            End If

            If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Or ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then

                If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then

                    linked = True

                End If

            End If

            ' Keep this between the class checks above and the thermostat checks below.
            If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH Then

                ''Remote switches should never get associations.
                ''They are a remote after all!
                linked = False

            End If

            ''-------------

            If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                ''Assume this is a thermostat
                linked = True
            End If

            If gZwave.IsDanfossRadiator(dvNew) Then
                ''Assume all Danfoss radiator valves are linked
                linked = True
            End If

            ''HERE IS WHERE WE SHOULD SET SPECIAL DEVICE TYPES!

            If linked Then

                ' A node matching the RET-BZ check gets thermostat handling whatever its generic
                ' type.
                If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Or gZwave.IsDanfossRETBZ(dvNew) Then
                    'this is a thermostat

                    dvNew.dev_type_string = "Z-Wave Thermostat"

                    ' On re-sync a user-set name is kept. New devices always get the default with
                    ' the node id, e.g. node 7 becomes "Z-Wave Thermostat 7".
                    If NotNew Then
                        If String.IsNullOrEmpty(dvNew.Name) Then
                            dvNew.Name = "Z-Wave Thermostat " & dvNew.zwave_nodeid.ToString
                        End If
                    Else
                        dvNew.Name = "Z-Wave Thermostat " & dvNew.zwave_nodeid.ToString
                    End If

                    If gZwave.IsDanfossRadiator(dvNew) Then
                        ''A Danfoss radiator valve NEEDS to use UseSetCmd because 255 is NOT an ON command!!
                        dvNew.misc = dvNew.misc Or 4096 Or 16
                        dvNew.status_support = False ' These must not support status commands...
                    ElseIf gZwave.IsDanfossRETBZ(dvNew) Then
                        ' the Danfoss RET-BZ electronic thermostats (Best Intelligent) don't respond to GET commands.
                        ' they only update on SET command.
                        dvNew.misc = dvNew.misc Or 4096 Or 16
                        dvNew.status_support = False ' These must not support status commands...
                    Else
                        dvNew.misc = dvNew.misc Or 4096 Or 64 Or 16
                        dvNew.status_support = True
                    End If

                Else
                    'this is a root device - no user control
                    dvNew.dev_type_string = "Z-Wave Root Device"

                    If NotNew Then
                        If String.IsNullOrEmpty(dvNew.Name) Then
                            dvNew.Name = "Root Device " & dvNew.zwave_nodeid.ToString
                        End If
                    Else
                        dvNew.Name = "Root Device " & dvNew.zwave_nodeid.ToString
                    End If
                    dvNew.ZWave_CommandClass = 0

                    dvNew.misc = dvNew.misc Or 4096 Or 16
                    dvNew.status_support = False ' These must not support status commands...

                    ' The meter bit is added only when class info is present.
                    If dvNew.ZWave_Classes_Present Then
                        If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_METER) Then
                            dvNew.misc = dvNew.misc Or 4096 Or 131072
                        End If
                    End If

                End If

                ' Set any control pairs for the device
                SetDevString(dvNew.hc.Trim, dvNew.dc.Trim, "No Status", False)

            Else

                ' The device is NOT linked (generic)

                dvNew.dev_type_string = gZwave.GetNodeTypeString(ntype)

                If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Or ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then
                    ' this is some other kind of controller, not a classic but doesn't provide association classes
                    ' could be the scene controller, which doesn't actually tell us it's a controller.

                    If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_CONTROLLER_CONF) Then
                        dvNew.status_support = True

                    Else
                        dvNew.status_support = False
                        dvNew.can_dim = False
                        SetDevString(dvNew.hc.Trim, dvNew.dc.Trim, "No Status", False)
                        dvNew.misc = dvNew.misc Or 131072 Or 16

                        ' The first valid remote interface with this node id decides. An empty
                        ' friendly name leaves the name as it was.
                        If gZwaveRemoteCol IsNot Nothing Then
                            If gZwaveRemoteCol.Count > 0 Then
                                For Each zwr As ZwaveAPI In gZwaveRemoteCol
                                    If ValidZWAPI(zwr) Then
                                        If zwr.NodeID = id Then
                                            ' we need to locate a DeviceClass and update the Name if possible
                                            If Not String.IsNullOrEmpty(zwr.gFriendlyName) Then dvNew.Name = zwr.gFriendlyName
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        ' Fallback name, e.g. node 12 gives the type string followed by " 12".
                        If String.IsNullOrEmpty(dvNew.Name) Then dvNew.Name = gZwave.GetNodeTypeString(ntype) & " " & id.ToString

                    End If

                End If

                ' This replaces the type string set above. The default name carries no node id, so
                ' several remotes share it.
                If ntype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH Then
                    dvNew.dev_type_string = "Z-Wave Remote Switch"

                    If NotNew Then
                        If String.IsNullOrEmpty(dvNew.Name) Then dvNew.Name = "Z-Wave Remote Switch"
                    Else
                        dvNew.Name = "Z-Wave Remote Switch"
                    End If

                    ' can_dim is set True for manufacturer 0x1A with product type 0x4441, for
                    ' manufacturer 0x1, and for 0 or -1. Any other manufacturer leaves can_dim as
                    ' it was.
                    If dvNew.zwave_MFG_ID = &H1A Then
                        If dvNew.zwave_MFG_Prod_Type = &H4441 Then
                            ' this is the Nexia Remote
                            '' this remote 'fakes' dimming with it's scene behavior.
                            '' it is actually a button.
                            dvNew.can_dim = True

                        End If

                    ElseIf dvNew.zwave_MFG_ID = &H1 Then
                        'Vision Remote code
                        dvNew.can_dim = True

                    ElseIf (dvNew.zwave_MFG_ID = 0 Or dvNew.zwave_MFG_ID = -1) Then
                        '' just a remote control that's not programmed/included yet
                        dvNew.can_dim = True

                    End If

                End If

            End If

        Catch ex As Exception
            'something happened in this method...
            WriteMon("Error", "Exception in phase 2 of new Z-Wave Device (" & Erl.ToString & "): " & ex.Message, "")
            ' Bit 64 of gDebug gates the Z-Wave debug output here as throughout this module.
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception in phase 2 of new Z-Wave Device (" & Erl.ToString & "): " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' from_learn is only read here.
    ''' </summary>
    Private Sub SyncNodes_Step1_NewDevice_3_Finish(ByRef from_learn As Boolean, ByVal NodeNum As Integer, ByRef dvNew As Classes.DeviceClass)

        ' Handles step 3 of 3 process of adding a new device

        Try

            ' Names and locations come from the replication data only when learning and that data
            ' is valid. Otherwise they are asked from the node itself.
            If from_learn And gZwave.zwave1.CooperReplication_DataValid Then

                'This is a Cooper device - all the names and locations are already set

                Dim dloc As String = GetConfigSetting("AutoHome", "Settings", "DefaultLocation", "Z-Wave Interface")

                Try

                    For Each dv As ZwaveAPI.CDeviceInfo In gZwave.zwave1.Cdevices

                        If dv.Node_ID = NodeNum Then

                            dvNew.Name = ByteArrayToStringUpToNull(dv.Name)
                            ' When replicating locations, only Location_Index 1 to 74 is used. Any
                            ' other index leaves the fields alone, so the default fallback below
                            ' applies.
                            If gZwave.zwave1.CooperReplication_LocTherm Then
                                ' we are replicating the Home Controller for the Cooper Z-Wave Thermostat
                                If dv.Location_Index > 0 And dv.Location_Index < 75 Then
                                    ' we have a valid location setting from the device
                                    If bUseLocation2 Then

                                        ' bLocationFirst decides which of the two location fields
                                        ' receives the replicated location.
                                        If bLocationFirst Then

                                            dvNew.location = gZwave.zwave1.CLocations(dv.Location_Index).Trim

                                        Else

                                            dvNew.location2 = gZwave.zwave1.CLocations(dv.Location_Index).Trim

                                        End If

                                    Else

                                        dvNew.location = gZwave.zwave1.CLocations(dv.Location_Index).Trim

                                    End If
                                End If
                            Else
                                ' With no FixedLocations list the location is left for the default
                                ' fallback below.
                                If FixedLocations IsNot Nothing Then
                                    ' we are NOT replicating the Home Controller for the Cooper Z-Wave Thermostat  
                                    ' make sure we filtered the locations list
                                    Try
                                        ' An index outside the list throws, and the catch puts in
                                        ' the default location instead.
                                        dvNew.location = FixedLocations(dv.Location_Index)
                                    Catch ex As Exception
                                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception loading entry from fixed location list (RESOURCE): " & ex.Message)
                                        dvNew.location = dloc
                                    End Try
                                End If
                            End If
                            ' These fallbacks run after both branches, so a matched device ends
                            ' with a non-empty location. A node not found in Cdevices keeps its
                            ' phase-2 values.
                            If String.IsNullOrEmpty(dvNew.location2) And bUseLocation2 Then
                                dvNew.location2 = "Z-Wave"
                            End If
                            If String.IsNullOrEmpty(dvNew.location) Then dvNew.location = dloc
                            Exit For

                        End If

                    Next

                Catch ex As Exception
                    WriteMon("Error", "Exception in SyncNodes(NewDevice) processing Cooper: " & ex.Message, "")
                End Try

            Else

                ' Only nodes advertising NODE_NAMING are asked. Filtering runs before the empty
                ' test, so a reply made only of invalid characters keeps the phase-2 value.
                If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NODE_NAMING) Then

                    WriteMon("Z-Wave", "Getting node and location name from device...", "")

                    '' Node Location
                    Dim zlocation As String = gZwave.Get_NodeName_Location_Real(dvNew.zwave_nodeid, True)

                    ' filters invalid characters from the string
                    zlocation = gZwave.FilterCharacters(zlocation)

                    If zlocation <> "" Then
                        WriteMon("Z-Wave", "Node reports it's location is: " & zlocation, "")
                        dvNew.location = zlocation
                    Else
                        WriteMon("Z-Wave", "Node did not report it's location or location not set, using the default location.", "")
                    End If

                    '' Node Name
                    Dim zname As String = gZwave.Get_NodeName_Name_Real(dvNew.zwave_nodeid, True)

                    ' filters invalid characters from the string
                    zname = gZwave.FilterCharacters(zname)
                    If zname <> "" Then
                        WriteMon("Z-Wave", "Node reports it's name is: " & zname, "")
                        dvNew.Name = zname
                    Else
                        WriteMon("Z-Wave", "Node did not report it's name or name not set, using the default name.", "")
                    End If

                End If

            End If

        Catch ex As Exception
            ''something happened in this method...
            WriteMon("Error", "Exception in phase 3 of new Z-Wave Device (" & Erl().ToString & "): " & ex.Message, "")
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception in phase 3 of new Z-Wave Device (" & Erl.ToString & "): " & ex.Message)
        End Try

    End Sub

#Region "Z-Wave+ devices"

    ''' <summary>
    ''' Returns True only after the node confirms the network key. Before the key is sent, the
    ''' security subsystem must exist and a security scheme must be negotiated; either failure
    ''' returns False straight away.
    ''' </summary>
    Private Function Security_Add_Node(ByVal NodeID As Integer) As Boolean

        Try

            If clsZwave.gZWSecurity Is Nothing Then
                WriteMon("Error", "The Z-Wave Security Subsystem is not initialized.  Cannot add a secure node. Please restart BravoBex to try again.", "")
                Return False
            End If


            If Not gZwave.Get_SECURITY_SCHEME_Real(NodeID, True) Then
                WriteMon("Error", "Z-Wave was unable to negotiate a compatible security scheme with node " & NodeID.ToString, "")
                Return False
            End If

            ' The flag is cleared before the key is sent, so a verify left over from an earlier
            ' node cannot end the wait below.
            clsZwave.gZWSecurity.NetworkKeyVerifyReceived = False

            Dim ntxStatus As Scheduler.ZWSecurity.Communication.TXStatus = clsZwave.gZWSecurity.NetworkKeySet(CByte(NodeID))

            Select Case ntxStatus
                ' Incomplete_PreviousTxActive goes on to the wait just as OK does; every other
                ' status aborts.
                Case Scheduler.ZWSecurity.Communication.TXStatus.OK
                    ' we can wait for the Network Key verification
                Case Scheduler.ZWSecurity.Communication.TXStatus.Incomplete_PreviousTxActive
                    ' hope this doesn't happen
                Case Else
                    WriteMon("Error", "Node " & NodeID.ToString & " did not receive or accept our network security key - cannot continue.", "")
                    Return False
            End Select

            ' we need to remain in this loop until NetworkKeyVerifyReceived = True

            Dim swToMe As New Stopwatch

            ' DoEvents keeps the form responsive during the wait. The loop ends only once the
            ' verify flag becomes True.
            Do

                ZWave_DoEvents()
                Thread.Sleep(100)

            Loop While clsZwave.gZWSecurity.NetworkKeyVerifyReceived = False

            ' were we successful?
            If clsZwave.gZWSecurity.NetworkKeyVerifyReceived Then
                WriteMon("Z-Wave", "Security device (Node " & NodeID.ToString & ") successfully added.", "")
            Else
                Return False
            End If

            Return True

        Catch ex As Exception
            ' error

            WriteMon("Z-Wave Error", "Exception adding secure node (" & Erl.ToString & "): " & ex.Message, "")
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception adding secure node (" & Erl.ToString & "): " & ex.Message)

            Return False

        End Try


    End Function


#End Region


#End Region

#Region "Findings"

    ''' <summary>
    ''' The return value is the result of Get_Protocol_NodeInfo, or True when class info was already
    ''' cached. Whether class info actually arrived during the wait does not change it.
    ''' </summary>
    Private Function SyncNodes_GetNodeInfo_Classes(ByRef dv As Classes.DeviceClass, ByRef ZInterface As ZwaveAPI, Optional ByVal ForceReload As Boolean = False, Optional ByVal NoQueue As Boolean = False) As Boolean
        ' Sends the command to the ZInterface to retrieve the node device class info
        ' Returns False if the device did not respond with a valid response OR if there was an error

        If dv Is Nothing Then Return False
        If ZInterface Is Nothing Then Return False
        Dim qres, have_class_info As Boolean
        have_class_info = False
        qres = False

        If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes STARTING for node " & dv.zwave_nodeid.ToString & ", ForceReload=" & ForceReload.ToString)
        Try

            If Not ForceReload Then

                ' Cached class info skips the request unless ForceReload is set.
                If ZInterface.ZWNodes(dv.zwave_nodeid).HaveClassInfo Then
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", have_class_info is already TRUE")
                    have_class_info = True
                End If

            End If

            If Not have_class_info Then

                If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", REQUESTING NODEINFO")

                qres = gZwave.Get_Protocol_NodeInfo(dv.zwave_nodeid, NoQueue)

                Dim sw As New Stopwatch
                sw.Start()

                ' Polls every 100 ms until elapsed time passes 5999 ms, about 6 s. Class info on
                ' either ZInterface or the main zwave1 interface ends the wait.
                Do

                    ZWave_DoEvents()

                    If ZInterface.ZWNodes(dv.zwave_nodeid).HaveClassInfo Then
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", ZInterface have_class_info is now TRUE")
                        Exit Do
                    End If

                    If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).HaveClassInfo Then
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", zwave1 have_class_info is now TRUE")
                        Exit Do
                    End If

                    ' wait a little bit
                    Thread.Sleep(100)

                Loop Until sw.ElapsedMilliseconds > 5999

                If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", Get NodeInfo exited, Time=" & sw.ElapsedMilliseconds.ToString)

            Else

                qres = True

            End If

            ' ZInterface is preferred and zwave1 is only a fallback. If neither has class info,
            ' the device's class arrays are left as they were.
            If ZInterface.ZWNodes(dv.zwave_nodeid).HaveClassInfo Then
                If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", Setting classes from ZWInterface.")
                dv.ZWave_Classes_Set_Array = ZInterface.ZWNodes(dv.zwave_nodeid).ClassesSupported
                dv.ZWave_Classes_Set_Array_Secure = ZInterface.ZWNodes(dv.zwave_nodeid).ClassesSupportedSecure
            Else
                If gZwave.zwave1.ZWNodes(dv.zwave_nodeid).HaveClassInfo Then
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("SyncNodes_GetNodeInfo_Classes for node " & dv.zwave_nodeid.ToString & ", Setting classes from (Main) interface.")
                    dv.ZWave_Classes_Set_Array = gZwave.zwave1.ZWNodes(dv.zwave_nodeid).ClassesSupported
                    dv.ZWave_Classes_Set_Array_Secure = gZwave.zwave1.ZWNodes(dv.zwave_nodeid).ClassesSupportedSecure
                End If
            End If

        Catch ex As Exception
            If (gDebug And 64) = 64 Then fDEBUG_ZW("ERROR: Exception in SyncNodes_GetNodeInfo_Classes: " & ex.Message)
        End Try

        Return qres

    End Function

#End Region


End Module
