' Imports notwithstanding, the module reconciles the node list reported by the Z-Wave interface
' with the program's device list. SyncNodes_Start walks each reported node, skips the controller
' itself and remote interfaces, and looks for an existing device with the same node ID and node
' type. Unmatched nodes go through SyncNodes_Step1_NewDevice, which pings the node, reads its node
' info and classes (including secure key exchange and manufacturer data), then builds the base and
' sub-devices. Matched nodes are re-synced instead. The Schlage helpers decode the product code
' and firmware version from data stored on a device during that process.
#Region "Imports"
Imports System.Text
Imports Scheduler.Classes
Imports Microsoft.Win32
Imports Scheduler.clsDeviceEnumeration
Imports System.Text.RegularExpressions


#End Region
Partial Module ZWave_Devices

#Region "New Node Sync Functions"

    ''' <summary>
    ''' Shared gZwave flags (SyncingNodes, PollingSuspended, SyncNodesStatus) are set while the loop
    ''' runs and reset on every exit path that leaves the method normally. Progress goes both to the
    ''' monitor log and, through WriteTerm, to the optional state/sb pair. from_learn suppresses
    ''' re-sync work for nodes that already have devices. FullSync additionally rebuilds base and
    ''' class sub-devices for them.
    ''' </summary>
    Public Sub SyncNodes_Start(Optional ByVal from_learn As Boolean = False, Optional ByRef state As StateObject = Nothing, Optional ByVal FullSync As Boolean = False)
        Dim rBoolean As Boolean
        Dim sb As New StringBuilder
        Dim dvEnum As clsDeviceEnumeration
        Dim dv As DeviceClass = Nothing
        Dim found As Boolean
        Dim node As Integer
        Dim i As Integer
        Dim status_msg As String = ""
        WriteMon("Z-Wave", "Getting Z-Wave node list...", "")
        gZwave.SyncNodesStatus = "Getting Z-Wave node list..."
        Dim node_type As ZW_GENERIC_DEVICE_CLASS

        ' Bit 64 of gDebug gates all Z-Wave debug tracing in this module.
        If (gDebug And 64) = 64 Then fDEBUG_ZW(" ")
        If (gDebug And 64) = 64 Then fDEBUG_ZW("PROCEDURE: SyncNodes - Started with from_learn=" & from_learn.ToString)
        If (gDebug And 64) = 64 Then fDEBUG_ZW(" ")
        ' The result is a ';'-separated list of "node,type" entries; an empty result means no
        ' nodes, and the method returns before polling is suspended or any flag is set to syncing.
        status_msg = gZwave.zwave1.GetNodeList

        If String.IsNullOrEmpty(status_msg) Then
            WriteMon("Z-Wave", "Found 0 nodes", "")
            gZwave.gNodesAddedCount = 0
            gZwave.SyncingNodes = False
            gZwave.SyncNodesStatus = "Done"
            WriteTerm("No nodes were found in the Z-Wave interface.", state, sb, 1, "")
            Return
        End If

        Dim sNodes() As String
        ' For example, "1,2;5,16" gives two entries, so the count reported below is 2 even though
        ' one of them may be the controller itself.
        sNodes = Split(status_msg, Delimiter:=";")

        WriteMon("Z-Wave", "Found " & sNodes.Length.ToString & " Z-Wave nodes", "")
        WriteTerm("The Z-Wave network has " & sNodes.Length.ToString & " nodes.", state, sb, 1, "")
        ' Polling is suspended for the whole sync so that node queries made below do not compete
        ' with regular status polling.
        gZwave.SyncingNodes = True
        gZwave.PollingSuspended = True

        WriteMon("Z-Wave", "Syncing Z-Wave nodes with device list...", "")
        gZwave.SyncNodesStatus = "Finding missing nodes"
        gZwave.gNodesAddedCount = 0
        gZwave.gLimitedDevices = False

        Try
            For i = 0 To sNodes.Length - 1
                ' The abort flag is consumed (reset to False) here so that a later sync does not
                ' stop immediately.
                If ZWave_Replication_Abort_Flag Then
                    ZWave_Replication_Abort_Flag = False
                    WriteTerm("Z-Wave Node Sync was aborted early by the user.", state, sb, 1, "#FF0000")
                    WriteMon("Z-Wave Warning", "Z-Wave Node Sync was aborted early by the user.", "")
                    Exit For
                End If

                ' When the request came from a web page whose socket has since closed, there is no
                ' one to report to, so the loop stops.
                If state IsNot Nothing AndAlso state.workSocket IsNot Nothing AndAlso state.workSocket.Connected = False Then
                    WriteMon("Warning", "Aborting sync because web page was closed.", "")
                    Exit For
                End If

                ' Val converts a non-numeric field to 0, so a malformed entry yields node 0 rather
                ' than a parse exception.
                Dim sNode() As String = Split(sNodes(i), Delimiter:=",")

                node = Val(sNode(0))
                node_type = Val(sNode(1))

                found = False

                ' The interface's own node ID is never turned into a device.
                If gZwave IsNot Nothing AndAlso gZwave.zwave1 IsNot Nothing AndAlso gZwave.zwave1.NodeID = node Then
                    'Do not add the controller node as a device.
                    Continue For
                Else
                    ' Nodes that belong to any known remote interface in gZwaveRemoteCol are also
                    ' skipped. Null entries in the collection are ignored.
                    If gZwaveRemoteCol IsNot Nothing AndAlso gZwaveRemoteCol.Count > 0 Then
                        Dim rFound As Boolean = False
                        For Each ci As ZwaveAPI In gZwaveRemoteCol
                            If Not (ci Is Nothing) Then
                                If ci.NodeID = node Then
                                    rFound = True
                                    Exit For
                                End If
                            End If
                        Next
                        If rFound Then Continue For
                    End If
                End If

                ' With an empty device list the enumeration is skipped, found stays False and the
                ' node is treated as new.
                If DeviceListSL.Count = 0 Then GoTo AS2
                dvEnum = CType(DV_Request(DeviceList_Request.Get_Enumerator, ""), clsDeviceEnumeration)
                Do While Not dvEnum.Finished
                    dv = dvEnum.GetNext
                    If dv Is Nothing Then Continue Do
                    ' Only devices with bit 4096 of misc set are matched. A device counts as
                    ' existing only if both node ID and node type agree, so a node whose type
                    ' changed is added as a new device.
                    If (dv.misc And 4096) <> 0 Then
                        If (dv.zwave_nodeid = node) And dv.zwave_nodetype = node_type Then
                            found = True
                            Exit Do
                        End If
                    End If
                Loop
AS2:
                ' When found is True, dv still references the matching device from the enumeration
                ' loop. The re-sync branch below depends on that.
                If Not found Then
                    ' Add this node to the device list
                    WriteTerm("Found node " & node.ToString & ".  Retrieving class and manufacturer information from the node.", state, sb, 1, "")
                    Dim success As Boolean = True

                    ' The step builds and registers the device itself. It is then looked up again
                    ' by node ID because no device is returned.
                    success = SyncNodes_Step1_NewDevice(node, node_type, from_learn)
                    If Not success Then
                        WriteTerm("Failed to get basic node information from new node " & node.ToString & ", cannot continue to load this node.", state, sb, 1, "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Failed to get basic node information from new node " & node.ToString & ", cannot continue to load this node.")
                    Else
                        dv = Nothing
                        Try
                            ' A lookup failure is treated the same as not finding the device, so
                            ' only the status refresh is skipped.
                            dv = Find_First_Device_Using_ZWave_NodeID(node)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If Not dv Is Nothing AndAlso dv.zwave_nodeid = node Then
                            ' Secure devices are polled only once their secure class array has
                            ' been filled. Otherwise the status request would go out before the
                            ' secure classes are known.
                            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY) Then
                                If dv.ZWave_Class_Array_Secure IsNot Nothing AndAlso dv.ZWave_Class_Array_Secure.Length > 0 Then
                                    WriteTerm("Updating the status for newly added device: " & DeviceName(dv), state, sb, 1, "")
                                    ' Device is Security enabled, update it's status here just in case.
                                    'Trying this non-threaded this time.
                                    gZwave.GetAllLevels(dv, clsZwave.eWaitOrNot.Wait, False, False)

                                End If
                            Else
                                WriteTerm("Updating the status for newly added device: " & DeviceName(dv), state, sb, 1, "")
                                gZwave.GetAllLevels(dv, clsZwave.eWaitOrNot.Wait, False, False)
                            End If

                        End If
                    End If
                Else
                    ' A learn-mode sync leaves existing devices untouched and reports nothing for
                    ' them.
                    If from_learn Then
                        'Just learning a new node that likely existed before, don't want more work here
                    Else
                        WriteTerm("Device " & DeviceName(dv) & " already exists for node " & node.ToString & ".  Syncing node information with the BravoBex device.", state, sb, 1, "")

                        ' A full sync refreshes node info and, only if the node answered (rBoolean
                        ' True), rebuilds the base device and its class sub-devices. An exception
                        ' here is reported and treated as an unreachable node.
                        If FullSync Then
                            Try
                                SyncNodes_HaveDevice(dv, node, rBoolean, True)
                                If rBoolean Then
                                    SyncNodes_Step1_NewDevice_2_Base(dv, dv.zwave_nodeid, dv.zwave_nodetype, True)
                                    SyncNodes_Step2_ClassSubDevices(dv, dv.zwave_nodetype, dv.zwave_nodeid, True, False)
                                End If
                            Catch ex As Exception
                                WriteTerm("Exception attempting to re-sync device " & DeviceName(dv) & ": " & ex.Message, state, sb, 1, "#FF0000")
                                rBoolean = False
                            End Try
                        Else
                            ' In a normal sync, rBoolean is filled by reference with whether the
                            ' node could be reached.
                            SyncNodes_HaveDevice(dv, node, rBoolean, False)
                        End If

                        If Not rBoolean Then
                            If Not from_learn Then
                                WriteTerm("Device " & DeviceName(dv) & " at node " & node.ToString & " could not be reached - no updates to the device information available.", state, sb, 1, "")
                                WriteMon("Z-Wave Warning", "Re-Sync failed to get node information from " & DeviceName(dv), "")
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex_abort As Threading.ThreadAbortException
            ' The runtime re-raises ThreadAbortException after this handler, so the cleanup after
            ' the loop will not run. The flags are restored here instead.
            gSaveConfigPending = True
            gZwave.SyncingNodes = False
            gZwave.PollingSuspended = False
            gZwave.SyncNodesStatus = "Aborted"
        Catch ex As Exception
            ' For other exceptions execution continues to the thermostat check and final cleanup
            ' below, which also release polling.
            WriteMon("Error", "Exception synchronizing nodes (" & Erl().ToString & "), error is: " & ex.Message, "")
            gZwave.SyncingNodes = False
        End Try


        Try
            ' Thermostat handling runs only once Z-Wave is initialized. A missing ThermPlug
            ' triggers interface discovery; an existing one is asked to convert devices.
            If gZwaveInitialized Then
                If gHSPI.GotZWThermostats Then
                    'check to be sure the plug-in is loading the thermostat functions
                    If ThermPlug Is Nothing Then
                        WriteTerm("A Z-Wave thermostat device was found in the network - initializing thermostat functionality in BravoBex.", state, sb, 1, "")
                        gHSPI.FindInterfaces(True)
                    Else
                        If Not state Is Nothing Then
                            WriteTerm("Instructing the Z-Wave thermostat functions in BravoBex to verify all Z-Wave thermostats.", state, sb, 1, "")
                        End If
                        ThermPlug.ConvertDevices()
                    End If
                End If
                ' CheckThermExists is called with -1 whenever ThermPlug exists after the step
                ' above, whether or not thermostats were reported.
                If ThermPlug IsNot Nothing Then ThermPlug.CheckThermExists(-1)
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception synchronizing nodes and checking for ZW thermostats: " & ex.Message, "")
        End Try

        ' The locations list is rebuilt after devices may have been added, and a configuration
        ' save is requested.
        SetLocationsList()

        gSaveConfigPending = True
        gZwave.SyncingNodes = False
        gZwave.PollingSuspended = False
        gZwave.SyncNodesStatus = "Done"

    End Sub

    ''' <summary>
    ''' Selects which value Schlage_Decode extracts: the firmware version string or the 4-character
    ''' product code.
    ''' </summary>
    Enum Schlage_Decode_Enum
        [Version]
        [Product]

    End Enum

    ''' <summary>
    ''' Result of Schlage_Lock: Unknown when no version can be decoded, Version1 for version "2.4",
    ''' and After_Version1 for any other decoded version.
    ''' </summary>
    Enum Schlage_Lock_Enum
        Unknown
        Version1
        After_Version1

    End Enum

    ''' <summary>
    ''' Decode Schlage Devices from Manufacturer Product Report ID and Type, (ie, ProductType = IK01 and ProductID = C343 = cKPF).
    ''' </summary>
    ''' <returns>Product as 4 character string like cKP1, cKP2, cDL1 etc.  Nothing if there was an issue with the DeviceClass, or it was not a Schlage device to begin with.</returns>
    Friend Function Schlage_Decode(ByRef dv As DeviceClass, ByVal What As Schlage_Decode_Enum) As String
        ' Only devices with manufacturer ID 59 are decoded; every other device yields Nothing.
        If dv Is Nothing Then Return Nothing
        If dv.zwave_MFG_ID <> 59 Then Return Nothing

        If What = Schlage_Decode_Enum.Product Then
            'Check VID/PID to identify device
            If ((dv.zwave_MFG_Prod_ID = 0) And (dv.zwave_MFG_Prod_Type = 0)) Then Return Nothing

            ' A product type and ID of both 0 means the manufacturer data was never retrieved, so
            ' the check above returns Nothing first.
            Dim bytes(3) As Byte
            Try
                ' Each 16-bit value is split into its high and low byte, type first, then ID. For
                ' example, type &H0102 gives bytes 1 and 2. Values outside 0..65535 overflow
                ' CByte, and the catch returns Nothing.
                bytes(0) = CByte(dv.zwave_MFG_Prod_Type \ 256)
                bytes(1) = CByte(dv.zwave_MFG_Prod_Type And &HFF)
                bytes(2) = CByte(dv.zwave_MFG_Prod_ID \ 256)
                bytes(3) = CByte(dv.zwave_MFG_Prod_ID And &HFF)

                Dim strProduct As String = ""
                ' The four bytes are read as ASCII characters, giving the 4-character product
                ' string compared elsewhere.
                strProduct = System.Text.Encoding.ASCII.GetString(bytes)
                Return strProduct
            Catch ex As Exception
                Return Nothing
            End Try
        ElseIf What = Schlage_Decode_Enum.Version Then
            'Check software version to determine lock version

            If String.IsNullOrEmpty(dv.ZWave_Node_Version) Then Return Nothing
            ' The version text must contain both the "Lib:" and "App:" markers. Otherwise it is
            ' treated as not decodable.
            If Not dv.ZWave_Node_Version.Contains("Lib:") Then Return Nothing

            If Not dv.ZWave_Node_Version.Contains("App:") Then Return Nothing

            Try
                Dim v As String = ""
                v = dv.ZWave_Node_Version

                ' After "Lib: " is removed, the text must split on " App: " into exactly two
                ' parts, and the application part must split on "." into exactly two parts.
                v = Replace(v, "Lib: ", "")

                Dim vv() As String = Split(v, " App: ")

                If vv Is Nothing Then Return Nothing
                If vv.Length <> 2 Then Return Nothing

                Dim v1 As String = ""
                v1 = vv(1)

                vv = Split(v1, ".")

                If vv Is Nothing Then Return Nothing
                If vv.Length <> 2 Then Return Nothing

                ' Val takes the leading number of the application major part. A value above 255
                ' overflows CByte and ends in Nothing.
                Dim oApp As Byte = CByte(Val(vv(0).Trim))

                ' The high nibble becomes the major version and the low nibble the minor version.
                ' For example, an application value of 36 (&H24) gives "2.4".
                Dim oMajor As Byte = CByte(oApp And &HF0)
                oMajor = oMajor >> 4

                Dim oMinor As Byte = CByte(oApp And &HF)

                Dim s As String = oMajor.ToString & "." & oMinor.ToString

                Return s
            Catch ex As Exception
                Return Nothing
            End Try

        End If


        Return Nothing

    End Function

    ''' <summary>
    ''' Determines if the device is Schlage and if it is which version of lock.
    ''' </summary>
    Friend Function Schlage_Lock(ByRef dv As DeviceClass) As Schlage_Lock_Enum

        ' The decoded version decides the lock generation. An undecodable or non-manufacturer-59
        ' device is Unknown.
        If dv Is Nothing Then Return Schlage_Lock_Enum.Unknown

        Dim s As String = ""
        s = Schlage_Decode(dv, Schlage_Decode_Enum.Version)

        If String.IsNullOrEmpty(s) Then Return Schlage_Lock_Enum.Unknown

        ' Only the exact version "2.4" counts as Version1. Any other decoded version, such as
        ' "3.0", is After_Version1.
        If s.Trim = "2.4" Then
            Return Schlage_Lock_Enum.Version1
        Else
            Return Schlage_Lock_Enum.After_Version1
        End If


    End Function

    ''' <summary>
    ''' Returns True only when the node answered, its node info was read, and sub-device creation
    ''' did not throw. gNodesAddedCount is raised both on success and for unreachable nodes, but not
    ''' when reading node info fails.
    ''' </summary>
    Private Function SyncNodes_Step1_NewDevice(ByRef NodeNum As Integer, ByRef ntype As ZW_GENERIC_DEVICE_CLASS, ByRef from_learn As Boolean) As Boolean

        Dim dvNew As DeviceClass = Nothing

        ' The new device gets a freshly generated reference before any node communication, and it
        ' is passed through all later steps.
        dvNew = New DeviceClass(hsiface)
        dvNew.zwave_nodeid = NodeNum
        dvNew.ref = GenDevRef()
        Dim dev_cmd_result As Boolean

        ' A null command is sent to check that the node responds. Listening nodes and
        ' non-listening nodes that are not generic controllers both get it. Only non-listening
        ' generic controllers are skipped and reported as not reachable.
        If gZwave.zwave1.IsListening(NodeNum) Then
            dev_cmd_result = gZwave.Send_NullCommand_Queued(NodeNum, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
        ElseIf gZwave.zwave1.ZWNodes(NodeNum).BasicType = ZW_BASIC_DEVICE_CLASS.BASIC_TYPE_CONTROLLER And gZwave.zwave1.ZWNodes(NodeNum).GenericType = ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
            dev_cmd_result = False
        Else
            dev_cmd_result = gZwave.Send_NullCommand_Queued(NodeNum, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK)
        End If

        If dev_cmd_result Then
            Dim node_info_result As Boolean = SyncNodes_Step1_NewDevice_1_NodeInfo(NodeNum, ntype, dvNew)

            ' The base device is built whether or not node info succeeded. Only the finishing and
            ' class sub-device steps depend on node_info_result.
            SyncNodes_Step1_NewDevice_2_Base(dvNew, NodeNum, ntype, False)

            ' An exception while creating class sub-devices fails the whole step, so the caller
            ' reports the node as not loaded.
            If node_info_result Then
                'Check for and apply sub-device types.
                SyncNodes_Step1_NewDevice_3_Finish(from_learn, NodeNum, dvNew)

                Try
                    SyncNodes_Step2_ClassSubDevices(dvNew, ntype, NodeNum, False, False)
                Catch ex As Exception
                    WriteMon("Error", "Exception in SyncNodes(NewDevice) setting DeviceType: " & ex.Message, "")
                    Return False
                End Try
            Else
                Return False
            End If
        Else
            ' An unreachable node still counts toward gNodesAddedCount even though no device setup
            ' follows.
            WriteMon("Z-Wave Warning", "The new node (" & NodeNum.ToString & ") is not a listening device, or it is currently not responding.  If this is a listening type device and it is not a generic controller, please make sure it is awake before trying Import/Rescan again.", "")
            gZwave.gNodesAddedCount += 1
            Return False
        End If
        gZwave.gNodesAddedCount += 1
        WriteMon("Z-Wave", "********** Done with Z-Wave Device with Node ID of " & NodeNum.ToString & " **********", "")

        Return True

    End Function

    ''' <summary>
    ''' Returns False when node info cannot be read, when secure key exchange or secure class
    ''' retrieval fails, or on any exception. It returns True early when the interface has no class
    ''' info for the node. Manufacturer data and Schlage associations are best-effort and do not
    ''' change the result.
    ''' </summary>
    Private Function SyncNodes_Step1_NewDevice_1_NodeInfo(ByVal NodeNum As Integer, ByRef ntype As ZW_GENERIC_DEVICE_CLASS, ByRef dvNew As DeviceClass) As Boolean
        Dim s As String = ""

        Dim rBoolean As Boolean  ' general boolean variable used for results return from functions

        Try
            WriteMon("Z-Wave", "**********", "")
            WriteMon("Z-Wave", "********** Adding Z-Wave Device with Node ID of " & NodeNum.ToString & " Type " & ntype.ToString & "=" & Hex(CInt(ntype)) & "H **********", "")
            WriteMon("Z-Wave", "**********", "")
            gZwave.SyncNodesStatus = "Adding Z-Wave device " & NodeNum.ToString & " type is " & ntype.ToString & "=" & Hex(CInt(ntype)) & "H"

            'get some more node protocol info like capability and security byte
            rBoolean = SyncNodes_GetNodeInfo_Classes(dvNew, gZwave.zwave1, True, False)

            If rBoolean Then
                ' Without class info there is nothing more to query, and the node is still treated
                ' as a success.
                If Not gZwave.zwave1.ZWNodes(NodeNum).HaveClassInfo Then Return True

                If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SECURITY) Then 'This is a secure node.  Need to exchange the network key, and sync secure classes.
                    Try
                        ' Before the key exchange, the queued command list is given up to about 20
                        ' seconds (checked every 100 ms) to drain. Any error during the wait is
                        ' ignored.
                        If gZwave.zwCmdQ.Count > 0 Then
                            WriteMon("Z-Wave Warning", "Waiting up to 20 seconds for Z-Wave commands to finish processing before continuing...", "")
                            Dim stpw As New System.Diagnostics.Stopwatch
                            stpw.Start()
                            Do
                                ZWave_DoEvents()
                                Threading.Thread.Sleep(100)
                                If gZwave.zwCmdQ.Count = 0 Then Exit Do
                                If stpw.ElapsedMilliseconds > 19999 Then Exit Do
                            Loop
                            stpw.Stop()
                            stpw = Nothing
                        End If
                    Catch ex As Exception
                    End Try

                    ' Secure class retrieval is attempted only after a successful key exchange. A
                    ' failure in either step fails the node.
                    rBoolean = SyncNodes_SecuritySchemeKey(dvNew)

                    If rBoolean Then
                        'verify the security commands successfully populated the classes array.
                        WriteMon("Z-Wave", "Z-Wave Security Scheme and Key Exchange was successful for node " & NodeNum.ToString & ", now waiting for the device to finish storing information before proceeding...", "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave Security Scheme and Key Exchange was successful for node " & NodeNum.ToString & ", now waiting for the device to finish storing information before proceeding...")
                        ' A fixed wait of about 5 seconds gives the device time to store the
                        ' exchanged key before its secure classes are requested.
                        Dim stpw As New System.Diagnostics.Stopwatch
                        stpw.Start()
                        Do
                            Threading.Thread.Sleep(100)
                            ZWave_DoEvents()
                            If stpw.ElapsedMilliseconds > 4999 Then Exit Do
                        Loop
                        stpw.Stop()
                        stpw = Nothing

                        If Not SyncNodes_SecurityClasses(dvNew) Then
                            WriteMon("Z-Wave Warning", "Failed to retrieve SECURITY classes for node " & NodeNum.ToString & " - device may not operate properly.", "")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Failed to retrieve SECURITY classes for node " & NodeNum.ToString & " - device may not operate properly.")
                            Return False
                        Else
                            WriteMon("Z-Wave", "Successfully retrieved SECURITY classes for node " & NodeNum.ToString & ".", "")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Successfully retrieved SECURITY classes for node " & NodeNum.ToString & ".")
                        End If
                    Else
                        WriteMon("Z-Wave Warning", "Failed to add new SECURE node " & NodeNum.ToString & " to the network securely - device will not operate properly.", "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Failed to add new SECURE node " & NodeNum.ToString & " to the network securely - device will not operate properly.")
                        Return False
                    End If

                    If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.MANUFACTURER_SPECIFIC) Then
                        dvNew.zwave_nodeid = NodeNum
                        ' A manufacturer ID below 1 means it is not yet known. After the request,
                        ' the ID is polled every 100 ms for up to about 10 seconds, and the code
                        ' moves on even if it never arrives.
                        If dvNew.zwave_MFG_ID < 1 Then
                            gZwave.Get_Set_Manufacturer_ID(dvNew, False)

                            Dim stw As New System.Diagnostics.Stopwatch
                            stw.Start()
                            Do
                                Threading.Thread.Sleep(100)
                                ZWave_DoEvents()
                                If dvNew.zwave_MFG_ID > 0 Then Exit Do
                                If stw.ElapsedMilliseconds > 9999 Then Exit Do
                            Loop
                            stw.Stop()
                            stw = Nothing
                        End If

                    End If
                    ' The product code is decoded from the manufacturer data read just above, so
                    ' this works only if that request completed within the wait.
                    If dvNew.zwave_MFG_ID = 59 Then
                        'Schlage Devices REQUIRE association to BravoBex to work correctly.
                        If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ASSOCIATION) Then
                            Dim schlage_product As String = ""
                            schlage_product = Schlage_Decode(dvNew, Schlage_Decode_Enum.Product)
                            If Not String.IsNullOrEmpty(schlage_product) Then
                                ' Only products "cKPL" and "cKPD" get the associations, and only
                                ' if the device supports the association class.
                                If schlage_product.Trim = "cKPL" Or schlage_product.Trim = "cKPD" Then
                                    WriteMon("Z-Wave", "Adding associations to BravoBex for Schlage " & schlage_product & " REQUIRED for proper operation...", "")
                                    Dim ass_result As String = ""

                                    ' Group 2 is associated before group 1. Each result string is
                                    ' only logged, and a failure does not stop the add.
                                    ass_result = gZwave.Set_Association_Add_BravoBex(dvNew, 2, True)

                                    WriteMon("Z-Wave", "Schlage " & schlage_product & " association to BravoBex at Group 2 result: " & ass_result, "")
                                    ass_result = ""

                                    ass_result = gZwave.Set_Association_Add_BravoBex(dvNew, 1, True)

                                    WriteMon("Z-Wave", "Schlage " & schlage_product & " association to BravoBex at Group 1 result: " & ass_result, "")

                                End If
                            End If
                        End If

                    End If
                Else
                    ' Non-secure nodes skip the key exchange and only have their manufacturer ID
                    ' requested, with the same 10-second polling wait.
                    If dvNew.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.MANUFACTURER_SPECIFIC) Then
                        dvNew.zwave_nodeid = NodeNum
                        If dvNew.zwave_MFG_ID < 1 Then
                            gZwave.Get_Set_Manufacturer_ID(dvNew, False)

                            Dim stw As New System.Diagnostics.Stopwatch
                            stw.Start()
                            Do
                                Threading.Thread.Sleep(100)
                                ZWave_DoEvents()
                                If dvNew.zwave_MFG_ID > 0 Then Exit Do
                                If stw.ElapsedMilliseconds > 9999 Then Exit Do
                            Loop
                            stw.Stop()
                            stw = Nothing
                        End If

                    End If

                End If
            Else
                ' A failed node info read stops device creation for this node. The caller then
                ' logs that basic node information was unavailable.
                WriteMon("Z-Wave Warning", "Failed to get Node Info for new node " & NodeNum.ToString & ", will NOT continue creating a device.", "")
                Return False
            End If

        Catch ex As Exception
            ' Any exception in this phase is logged and reported to the caller as a failed node.
            WriteMon("Error", "Exception in phase 1 of new Z-Wave Device (" & Erl().ToString & "): " & ex.Message, "")
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception in phase 1 of new Z-Wave Device (" & Erl().ToString & "): " & ex.Message)
            Return False
        End Try

        Return True

    End Function

#End Region

End Module
