' Copies the configuration held in the Z-Wave controller's replication data into the program's own
' devices, scenes and timed events, and wraps commands for multi-endpoint nodes. The load runs in
' three passes in a fixed order. Device locations are set first. Scenes are then rebuilt and
' saved. Finally, events are created that refer to those scenes by name, so the event pass depends
' on the scene pass having saved them. The command wrappers build an encapsulation frame, send it
' through the queued or direct raw sender, and strip the encapsulation header from the reply.
#Region "Imports"
Imports System
Imports System.IO.Ports
Imports System.Text
Imports System.Timers
Imports System.Math
Imports System.Web
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports Scheduler.Classes
Imports Zensys
Imports Zensys.ZWave
Imports BravoBexAPI
#End Region

Partial Public Class clsZwave
    Inherits MarshalByRefObject


#Region "Cooper Thermostat"


    ''' <summary>
    ''' Reads the controller's replication collections and updates locations, replaces scenes and
    ''' replaces events. Nothing is loaded unless the controller reports the replication data valid.
    ''' Any exception that escapes the inner guards ends the whole load and is written to the
    ''' monitor as a warning, so later scenes or events are then skipped.
    ''' </summary>
    Public Sub Cooper_Remote_LoadReplicationData()

        Dim area As Integer = 1
        Dim devRec() As DeviceClass
        Dim thisDev As DeviceClass = Nothing
        Dim devFound As Boolean
        Dim thisCSDI As ZwaveAPI.CDeviceInfo
        Dim ev As ZWaveEvent ' added to the event engine by Add (ZWave_Events.vb)

        Dim act As EventActionClass
        Dim scene As clsZWScene = Nothing
        Dim sceneData As clsZWSceneData = Nothing
        devRec = Nothing
        devFound = False
        Dim sLocation As String = ""
        Dim ce As ZwaveAPI.CEventInfo
        Dim csd As ZwaveAPI.CSceneInfo

        Try
            ' Bit 64 of gDebug enables all of the Z-Wave trace output in this routine.
            If (gDebug And 64) = 64 Then fDEBUG_ZW("COOPER: Loading Cooper Controller Data")

            If zwave1.CooperReplication_DataValid = True Then

                If (gDebug And 64) = 64 Then fDEBUG_ZW("COOPER: Controller Data is Valid - Starting Load")

                ' **** Start with processing the individual devices ****
                If Not FixedLocations Is Nothing Then
                    ' Device pass: runs only when FixedLocations exists, even on the branch that
                    ' reads locations from the controller's own location table.
                    For Each thisCSDI In zwave1.Cdevices
                        If thisCSDI Is Nothing = False Then ' need this to identify the device in bravobex
                            Dim i As Integer
                            devRec = Nothing
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Looking for device at node " & thisCSDI.Node_ID.ToString)
                            Try
                                ' A lookup failure is treated the same as finding no device, so
                                ' that node is skipped rather than ending the load.
                                devRec = Find_Devices_Using_ZWave_NodeID(thisCSDI.Node_ID)
                            Catch ex As Exception
                                devRec = Nothing
                            End Try

                            ' Jumps to the label just before Next, which moves on to the next
                            ' controller device.
                            If devRec Is Nothing Then GoTo skipCDev
                            If devRec.Length < 1 Then GoTo skipCDev

                            devFound = False
                            thisDev = Nothing
                            ' A single match is used as is; with several records for one node, the
                            ' first with scene button 0 or 1 is taken, and if none qualifies the
                            ' node is left alone.
                            If devRec.Length = 1 Then
                                thisDev = devRec(0)
                                devFound = True
                            Else ' Multi Button Controller - get a device with buttons
                                For i = 0 To devRec.Length - 1
                                    If (devRec(i).zwave_scene_button = 1 Or devRec(i).zwave_scene_button = 0) Then
                                        thisDev = devRec(i)
                                        devFound = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If thisDev Is Nothing = False Then
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Found device " & DeviceName(thisDev) & " for node " & thisCSDI.Node_ID.ToString & " checking location index " & thisCSDI.Location_Index.ToString)
                                ' When this flag is set, locations come from the controller's own
                                ' location names; otherwise they come from FixedLocations.
                                If gZwave.zwave1.CooperReplication_LocTherm = True Then
                                    ' Only indices 1 to 74 are read from the controller location
                                    ' table, and the device changes only when its current location
                                    ' text differs once trimmed.
                                    If ((thisCSDI.Location_Index > 0) And (thisCSDI.Location_Index < 75)) Then
                                        sLocation = CooperLocationMatch(thisDev)
                                        If sLocation.Trim <> gZwave.zwave1.CLocations(thisCSDI.Location_Index).Trim Then
                                            ' check to see if we should use Location 2
                                            If bUseLocation2 Then
                                                ' With the second location in use, bLocationFirst
                                                ' decides which of the two device fields receives
                                                ' the controller's name.
                                                If bLocationFirst Then
                                                    thisDev.location = gZwave.zwave1.CLocations(thisCSDI.Location_Index).Trim
                                                Else
                                                    thisDev.location2 = gZwave.zwave1.CLocations(thisCSDI.Location_Index).Trim
                                                End If
                                            Else
                                                thisDev.location = gZwave.zwave1.CLocations(thisCSDI.Location_Index).Trim
                                            End If
                                        End If
                                    End If
                                Else
                                    If FixedLocations Is Nothing = False Then
                                        ' Only the upper bound of FixedLocations is checked here,
                                        ' and a Nothing location becomes empty so that Trim can be
                                        ' called.
                                        If thisCSDI.Location_Index <= UBound(FixedLocations) Then
                                            If thisDev.location Is Nothing Then thisDev.location = ""
                                            If thisDev.location.Trim <> FixedLocations(thisCSDI.Location_Index).Trim Then
                                                If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Setting device " & DeviceName(thisDev) & " to location " & FixedLocations(thisCSDI.Location_Index))
                                                thisDev.location = FixedLocations(thisCSDI.Location_Index)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

skipCDev:
                    Next
                Else
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: ERROR Fixed Locations Array is NOTHING - cannot continue with devices.")
                End If

                ' Scene pass: each controller scene becomes a new scene object, which replaces any
                ' stored scene of the same name.
                For Each csd In zwave1.CScenes
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Processing a Scene")
                    scene = New clsZWScene
                    scene.AspireScene = csd.Scene_ID
                    scene.HomeScene = 0
                    scene.InController = True
                    ' Scene devices are linked to their scene by Scene_UI_Index, and to a
                    ' controller device by Device_UI_Index.
                    For Each csdev As ZwaveAPI.CSceneDevice In zwave1.CSceneDevices
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("COOPER: Processing Scene Device at Device UI Index: " & csdev.Device_UI_Index.ToString)
                        If csdev.Scene_UI_Index = csd.Scene_UI_Index Then
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Found a scene device with the same scene index of " & csd.Scene_UI_Index.ToString)
                            ' Once the controller device with the matching UI index is found, the
                            ' Exit For below stops the search after it.
                            For Each thisCSDI In zwave1.Cdevices
                                If thisCSDI.Device_UI_Index = csdev.Device_UI_Index Then
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW("COOPER: Found a device belonging to the scene with node ID of " & thisCSDI.Node_ID.ToString & ", looking for HS device.")

                                    devRec = Nothing
                                    Try
                                        devRec = Find_Devices_Using_ZWave_NodeID(thisCSDI.Node_ID)
                                    Catch ex As Exception
                                        devRec = Nothing
                                    End Try

                                    If devRec Is Nothing Then GoTo skipISD
                                    If devRec.Length < 1 Then GoTo skipISD

                                    devFound = False
                                    ' Same selection as the device pass: the first record with
                                    ' scene button 0 or 1 supplies the reference and node ID.
                                    For i As Integer = 0 To devRec.Length - 1
                                        If (devRec(i).zwave_scene_button = 1 Or devRec(i).zwave_scene_button = 0) Then
                                            thisDev = devRec(i)
                                            devFound = True
                                            Exit For
                                        End If
                                    Next
                                    If devFound = True Then
                                        If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Found HS device (" & DeviceName(thisDev) & ") for scene " & csdev.Scene_UI_Index.ToString)
                                        sceneData = New clsZWSceneData
                                        sceneData.dvRef = thisDev.ref
                                        sceneData.Level = csdev.Device_Value
                                        sceneData.NodeID = thisDev.zwave_nodeid


                                        ' Thermostats, identified by generic class or command
                                        ' class 64 and excluding the devices matched by
                                        ' IsDanfossANYTHING, also get the mode, fan mode, scale
                                        ' and setpoint stored with the scene.
                                        If ((thisDev.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Or thisDev.ZWave_CommandClass = 64) And Not gZwave.IsDanfossANYTHING(thisDev)) Then
                                            sceneData.ThermScene = New Cooper_Therm_Scene

                                            sceneData.ThermScene.DeviceUIIndex = csdev.Device_UI_Index
                                            sceneData.ThermScene.dvRef = thisDev.ref
                                            sceneData.ThermScene.SceneID = csd.Scene_ID
                                            sceneData.ThermScene.SceneUIIndex = csd.Scene_UI_Index
                                            sceneData.ThermScene.ZWNodeID = thisDev.zwave_nodeid
                                            sceneData.ThermScene.ThermFanMode = csdev.Therm_Fan_Mode
                                            sceneData.ThermScene.ThermMode = csdev.Therm_Mode

                                            ' ThermScale is True for Celsius and False for
                                            ' Fahrenheit; any other scale value leaves it at its
                                            ' default.
                                            Select Case csdev.Therm_Scale
                                                Case ZwaveAPI.ZW_Therm_Scale.C
                                                    sceneData.ThermScene.ThermScale = True
                                                Case ZwaveAPI.ZW_Therm_Scale.F
                                                    sceneData.ThermScene.ThermScale = False
                                            End Select

                                            ' The raw setpoint is a scaled integer: for example,
                                            ' 725 with precision 1 gives 725 / 10^1 = 72.5. Any
                                            ' failure in the division is ignored and leaves the
                                            ' setpoint unset.
                                            If csdev.Therm_Precision > 0 Then
                                                Try
                                                    sceneData.ThermScene.ThermSetpoint = csdev.Therm_Setpoint / (10 ^ csdev.Therm_Precision)
                                                Catch ex As Exception
                                                End Try
                                            Else
                                                sceneData.ThermScene.ThermSetpoint = csdev.Therm_Setpoint
                                            End If
                                        End If


                                        ' When AddDevice refuses the data, the scene is still
                                        ' saved without that device; the refusal is only logged.
                                        If Not scene.AddDevice(sceneData) Then
                                            WriteMon("Warning", "Could not add Aspire controller scene data to new scene for Scene index: " & csd.Scene_ID.ToString & ", Device index: " & csdev.Device_UI_Index.ToString & ", Node ID: " & thisCSDI.Node_ID.ToString, "")
                                            If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: ERROR Could not add Aspire controller scene data to new scene for Scene index: " & csd.Scene_ID.ToString & ", Device index: " & csdev.Device_UI_Index.ToString & ", Node ID: " & thisCSDI.Node_ID.ToString)
                                        End If
                                    Else
                                        WriteMon("Warning", "Could not find a matching Z-Wave device in BravoBex for Aspire Remote Device at Node " & thisCSDI.Node_ID.ToString, "")
                                        If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Could not find a matching Z-Wave device in BravoBex for Aspire Remote Device at Node " & thisCSDI.Node_ID.ToString)
                                    End If
                                    ' Only the first controller device with this UI index is used,
                                    ' whether or not a matching local device was found.
                                    Exit For
                                End If
skipISD:
                            Next


                        End If

                    Next
                    Dim name As String = ""
                    ' The name is read up to its first null byte. Empty names become "UnNamed
                    ' <scene id>", and both kinds of quote are removed from the name.
                    name = ByteArrayToStringUpToNull(csd.Name).Trim
                    If name.Trim = "" Then name = "UnNamed " & csd.Scene_ID.ToString
                    name = Replace(name, "'", "")
                    name = Replace(name, """", "")
                    scene.SceneName = name

                    ' If a scene already exists under this name, the first list entry whose name
                    ' matches case-insensitively is removed, and its database row is deleted
                    ' before the new scene is added.
                    Dim oldScene As clsZWScene = Nothing
                    Try
                        oldScene = GetZWaveScene(scene.SceneName)
                    Catch ex As Exception
                        oldScene = Nothing
                    End Try
                    If oldScene Is Nothing = False Then
                        For i As Integer = 0 To Global_Lists.ZWaveScenesSL.Count - 1
                            oldScene = Global_Lists.ZWaveScenesSL.GetByIndex(i)
                            If oldScene Is Nothing = False Then
                                If oldScene.SceneName.Trim.ToUpper = scene.SceneName.Trim.ToUpper Then
                                    Global_Lists.ZWaveScenesSL.RemoveAt(i)
                                    Exit For
                                End If
                            End If
                        Next

                        Try
                            HSDB.DeleteZWScene(scene.SceneName)
                        Catch ex As Exception

                        End Try
                    End If

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Finished with Scene - adding and saving scene: " & scene.SceneName)
                    Try
                        ' Add can throw if the key is already in the list; that error is
                        ' swallowed, so the scene may stay unlisted.
                        Global_Lists.ZWaveScenesSL.Add(scene.SceneName, scene)
                    Catch ex As Exception
                    End Try
                    Try
                        ' The whole scene set is saved to the configuration database once per
                        ' controller scene.
                        SaveConfigDB(gConfigFilename, DBSaveWhat.ZWScenes)
                    Catch ex As Exception
                    End Try
                    WriteMon("Z-Wave", "Saved Aspire scene " & scene.SceneName, "")
                Next


                ' Event pass: each controller event is matched with the scene that has the same
                ' Scene_UI_Index. Only the first match is used, and an event with no matching
                ' scene is dropped.
                For Each ce In zwave1.CEvents

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Processing an Event")

                    For Each csd In zwave1.CScenes
                        If csd.Scene_UI_Index = ce.Scene_UI_Index Then
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Processing an Event - Found Matching Scene at index " & ce.Scene_UI_Index.ToString)
                            ' Each event gets a freshly generated reference, and its actions are
                            ' stored in a new collection.
                            ev = New ZWaveEvent
                            ev.evref = Global_Utils.GenEvRef
                            ev.actions = New Collection

                            ' The day mask starts at 127 (every day) and is replaced by the Day
                            ' switch below whenever Day is between 0 and 9.
                            ev.ev_abs_time = trigger_type_values.TYPE_TIME
                            ev.ev_days = 127 ' every day as a starting point
                            ev.misc = 0
                            ' Bit 32 of misc is set when the controller event is not active, and
                            ' bit 16 is added when its type is 0.
                            If ce.Active = 0 Then ev.misc = 32
                            If ce.Type = 0 Then ev.misc = ev.misc Or 16

                            ' now the time
                            Dim evt As Integer = ce.Event_Time_MSB
                            ' The two time bytes form the count of minutes after midnight: MSB 2
                            ' and LSB 28 give 2×256 + 28 = 540 minutes, which is 9:00 AM.
                            evt = evt << 8
                            evt = evt + ce.Event_Time_LSB
                            ev.ev_time = DateAdd(DateInterval.Minute, evt, CDate("12:00 AM"))

                            ' now the day
                            Select Case ce.Day
                                ' Days form a bitmask with Sunday = 1 up to Saturday = 64, so each
                                ' single day 0 to 6 maps to one bit.
                                Case 0 ' Sunday
                                    ev.ev_days = 1
                                Case 1 ' Monday
                                    ev.ev_days = 2
                                Case 2
                                    ev.ev_days = 4
                                Case 3
                                    ev.ev_days = 8
                                Case 4
                                    ev.ev_days = 16
                                Case 5
                                    ev.ev_days = 32
                                Case 6
                                    ev.ev_days = 64
                                Case 7
                                    ev.ev_days = 127 ' everyday
                                ' Code 8 gives 31, the bits for Sunday through Thursday.
                                Case 8
                                    ev.ev_days = 31
                                ' Code 9 gives 96, the bits for Friday and Saturday.
                                Case 9
                                    ev.ev_days = 96
                            End Select

                            Dim actOrder As Integer = 0
                            Dim sceneName As String
                            ' The scene name is built the same way as in the scene pass, so the
                            ' stored scene can be found by name here.
                            sceneName = ByteArrayToStringUpToNull(csd.Name).Trim
                            If sceneName = "" Then sceneName = "UnNamed " & csd.Scene_ID.ToString
                            ev.Name = ByteArrayToStringUpToNull(ce.Name).Trim
                            If ev.Name = "" Then ev.Name = "UnNamed " & csd.Scene_ID.ToString

                            ' The single action runs the saved scene: subtype 3 carries the scene
                            ' name and the controller scene ID.
                            Dim oldScene As clsZWScene = Nothing
                            Try
                                oldScene = GetZWaveScene(sceneName)
                            Catch ex As Exception
                                oldScene = Nothing
                            End Try
                            If oldScene Is Nothing = False Then
                                act = New EventActionClass
                                act.action_type = action_type_value.ACTION_ZWAVE
                                act.zwave_action_subtype = 3
                                act.zwave_action_string = oldScene.SceneName
                                act.zwave_action_int = oldScene.AspireScene
                                act.evref = ev.evref
                                actOrder += 1
                                act.action_order = actOrder
                                ev.actions.Add(act)
                            End If
                            ' The event is stored only when the scene pass saved a matching scene;
                            ' otherwise it is only traced.
                            If oldScene Is Nothing = False Then

                                ev.group = "Aspire Events"
                                ev.ev_conditions = New ArrayListSync

                                'Delete the old Event (if exists)
                                Dim tmpEv As EventClass = Nothing
                                ' Any stored events with this name are deleted from both the
                                ' configuration and the event list, but the group of the first one
                                ' found is kept for the new event. An empty group falls back to
                                ' "Aspire Events".
                                Try
                                    tmpEv = EV_Request(EventList_Request.Get_Event_By_Name, ev.Name)
                                    If tmpEv Is Nothing = False Then
                                        ev.group = New ZWaveEvent(tmpEv).group
                                        If ev.group Is Nothing Then ev.group = ""
                                        If String.IsNullOrEmpty(ev.group) Then ev.group = "Aspire Events"
                                        ' The lookup repeats until it returns Nothing, so every
                                        ' duplicate with this name is removed, not just the first.
                                        Do While tmpEv Is Nothing = False
                                            Dim tEvRef As Integer = tmpEv.evref
                                            SaveConfigItem(DBSaveWhat.DeleteEvent, Nothing, False, tEvRef)
                                            Global_Utils.EV_Request(Global_Enums.EventList_Request.Delete_Event_ByRef, tEvRef) 'remove the old one
                                            tmpEv = EV_Request(EventList_Request.Get_Event_By_Name, ev.Name)
                                        Loop
                                        UpdateEventList()
                                    End If
                                Catch ex As Exception
                                End Try
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("COOPER: Done Processing Event - Adding and Saving")
                                ' The new event is added to the event engine before it is written
                                ' to the configuration.
                                ev.Add()
                                SaveConfigItem(DBSaveWhat.Events, ev, False, 0)
                                WriteMon("Z-Wave", "Saved Aspire event " & ev.Name, "")
                            Else
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("LOAD COOPER DATA: Could not find a saved Aspire scene to go with event " & ev.Name & ", so it was not saved.")
                            End If
                            Exit For
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            WriteMon("Warning", "Error reading information from Cooper remote control: " & ex.Message, "")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Chooses the multi-channel or multi-instance encapsulation according to IsMultiChannel for
    ''' the node. All arguments are passed through unchanged, and the result is whatever the chosen
    ''' routine returns.
    ''' </summary>
    Friend Function Command_Multi(ByVal NodeID As Integer, ByVal Instance As Integer, ByVal cmdEncapsulated() As Byte, ByVal WaitForResponse As Boolean, ByVal Func_ID As Byte, ByVal MoreMatch() As Byte, ByVal NoQueue As Boolean) As Byte()
        If IsMultiChannel(NodeID) Then
            Return Command_MultiChannel_Real(NodeID, Instance, cmdEncapsulated, WaitForResponse, Func_ID, MoreMatch, NoQueue)
        Else
            Return Command_MultiInstance_Real(NodeID, Instance, cmdEncapsulated, WaitForResponse, Func_ID, MoreMatch, NoQueue)
        End If
    End Function

    ''' <summary>
    ''' Wraps a command in a multi-channel encapsulation frame, sends it to the node, and returns
    ''' the reply with its four-byte encapsulation header removed.
    ''' </summary>
    Friend Function Command_MultiChannel_Real(ByVal NodeID As Integer, ByVal Endpoint As Integer, ByVal cmdEncapsulated() As Byte, ByVal WaitForResponse As Boolean, ByVal Func_ID As Byte, ByVal MoreMatch() As Byte, ByVal NoQueue As Boolean) As Byte()

        ' The bytes of "ERROR" are the failure result for bad arguments, a failed direct send, or
        ' an exception.
        Dim RetBytes() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Dim idatFull() As Byte
        Dim bSuccess As Boolean
        Dim cmdTypes As Zensys.ZWave.CommandClasses.Types
        Dim ret() As Byte

        Dim i As Integer
        Dim MatchBytes() As Byte
        ' Endpoint 0 and negative endpoints are rejected, as are invalid node numbers and payloads
        ' shorter than two bytes.
        If Endpoint < 1 Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Multi Channel Command called with an invalid endpoint for node " & NodeID.ToString)
            Return RetBytes
        End If

        If ZW_Constants.InvalidNode(NodeID) Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Multi Channel Command called with an invalid node number " & NodeID.ToString)
            Return RetBytes
        End If

        If cmdEncapsulated Is Nothing = True Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Multi Channel Command called with an invalid payload for node " & NodeID.ToString)
            Return RetBytes
        End If

        If (cmdEncapsulated.Length < 2) Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Multi Channel Command called with an invalid length payload for node " & NodeID.ToString)
            Return RetBytes
        End If


        Try
            ' The frame is four bytes longer than the payload: command class 0x60, command 0x0D,
            ' 0x01, then the endpoint.
            ReDim idatFull(cmdEncapsulated.Length + 3)
            ret = Nothing

            bSuccess = False

            idatFull(0) = &H60  'CC
            idatFull(1) = &HD  'Multi Channel Cmd
            idatFull(2) = &H1
            ' The endpoint is sent in the low seven bits, the same value the match bytes below
            ' carry.
            idatFull(3) = CByte(Endpoint And &H7F)

            ' The caller's command, starting with its command class byte, follows the four header
            ' bytes.
            Array.Copy(cmdEncapsulated, 0, idatFull, 4, cmdEncapsulated.Length)

            cmdTypes = cmdEncapsulated(0)

            ' The match pattern is four bytes, 0x0D, the endpoint, 0 and Func_ID, followed by any
            ' MoreMatch bytes. For example, two extra bytes make a six-byte pattern.
            If MoreMatch Is Nothing = True Then
                ReDim MatchBytes(3)
            ElseIf MoreMatch.Length < 1 Then
                ReDim MatchBytes(3)
            Else
                ReDim MatchBytes(3 + MoreMatch.Length)
            End If

            MatchBytes(0) = &HD  'command
            MatchBytes(1) = Endpoint
            MatchBytes(2) = &H0
            MatchBytes(3) = Func_ID
            If MoreMatch Is Nothing = False Then
                If MoreMatch.Length > 0 Then
                    For i = 0 To MoreMatch.Length - 1
                        MatchBytes(4 + i) = MoreMatch(i)
                    Next
                End If
            End If

            ' NoQueue sends straight through the local sender and returns the error bytes when it
            ' reports failure. Otherwise the queued sender is used, and its returned bytes are
            ' used as they come.
            If NoQueue Then
                bSuccess = SendRawBytesLocal(ret, NodeID, idatFull, idatFull.Length, WaitForResponse, &H60, MatchBytes, clsZwave.ZWSecureTrans.Undefined)
                If Not bSuccess Then
                    Return RetBytes
                End If
            Else
                ret = SendRawBytes(NodeID, idatFull, idatFull.Length, WaitForResponse, &H60, MatchBytes, clsZwave.ZWSecureTrans.Undefined)
            End If

            ' A reply longer than four bytes loses its encapsulation header: a 7-byte reply gives
            ' a 3-byte result copied from offset 4.
            If ret Is Nothing = False Then
                If ret.Length > 4 Then
                    ReDim idatFull(ret.Length - 5)
                    Array.Copy(ret, 4, idatFull, 0, idatFull.Length)
                    Return idatFull
                End If
            End If
            ' A missing reply or one of four bytes or fewer is returned as is, which may be
            ' Nothing.
            Return ret



        Catch ex As Exception

        End Try

        ' Reached only when an exception was caught while building or sending the frame.
        Return RetBytes

    End Function

End Class
