' Decodes the application-data frames a Cooper remote sends while replicating its configuration,
' as part of the ZwaveAPI class. One handler dispatches on byte 9 of each frame. A START frame
' records the expected device, event and scene counts, replaces the collections and sets
' CooperReplication_Started. DEVICE, EVENT, SCENE, SCENE DEVICE, thermostat and location frames
' then add records to those collections. An END frame marks the data valid and saves a setting.
' Frames of the old protocol (&HA5) are never acknowledged; under the new protocol (&HA9) each
' accepted frame is answered through Cooper_Remote_Send_Ack_Threaded, and SYNC and ACK frames bump
' counters on gZwave.zwave1.
#Region "Imports"

Imports System
Imports System.IO.Ports
Imports System.ServiceProcess
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.Management
Imports System.Xml.XPath

#End Region

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject

#Region "Variables"

#End Region

#Region "Cooper Specific Utilities"

    ''' <summary>
    ''' Handles one frame. Byte 9 selects the message kind, and data bytes start at index 10. Every
    ''' data record is stored only when CooperReplication_Version, taken from the most recent START,
    ''' is 6. Records are added to the collections that START created.
    ''' </summary>
    Private Sub ApplicationCommandHandler_Cooper( _
                                       ByRef frame() As Byte)

        Try
            '---- Local Variables 
            Dim privateFrame(frame.Length - 2) As Byte
            Dim Index As Integer
            Dim Zero As Boolean = False

            Array.Copy(frame, privateFrame, frame.Length - 1)

            ' &HA5 and &HA9 carry protocol control frames (start, end, sync, ack); 1 through 8
            ' carry replication records; any other value is only logged.
            Select Case privateFrame(9)

                Case &HA5 'Cooper Remote - End of entire process

                    ' An 11-byte frame ends at byte 10 and carries no payload, which is how the
                    ' old protocol marks END. It is tested before byte 10 is read.
                    If privateFrame.Length = 11 Then

                        If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Received END (Old Protocol) message from Cooper application data.")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Old/NewStartReceived-5: FALSE/FALSE")
                        ' Both start flags are cleared whether or not a replication was running,
                        ' so a stray END also resets them.
                        CooperReplication_OldStartReceived = False
                        CooperReplication_NewStartReceived = False

                        '---- Clear any pending Acks
                        Cooper_Ack_Queue_Clear()

                        ' Only a replication opened by a START is completed; an END with no START
                        ' only clears the flags and the ack queue.
                        If (CooperReplication_Started) Then

                            If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Started FALSE due to Receipt of OLD End Frame")

                            CooperReplication_Started = False
                            ' DataValid stays False from START to END, so readers see the
                            ' collections as usable only once the full set has arrived.
                            CooperReplication_DataValid = True


                            WriteMon("Z-Wave", "Cooper replication completed successfully.", "")
                            ' Remembers that a Cooper remote has completed a replication, so the
                            ' fact outlasts this session.
                            SaveConfigSetting("AutoHome", "Settings", "CooperRemotePresent", "True", False)

                        End If

                    ElseIf privateFrame(10) = &HC7 Then


                        ' Old-protocol START. The protocol version and the awake flag are set
                        ' before the length and version checks, so a short or unsupported START
                        ' still switches the handler to old-protocol mode.
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Old/NewStartReceived-3: ????/FALSE")
                        CooperReplication_NewStartReceived = False
                        CooperReplication_Awake = True
                        CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_2_or_Less

                        ' Bytes 11 to 14 hold the version and the three counts, so at least 15
                        ' bytes are needed.
                        If privateFrame.Length >= 15 Then

                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Received START (Old Protocol) message from Cooper application data.")
                            CooperReplication_Version = privateFrame(11)

                            ' Only version 6 opens a replication. Any other value is still stored
                            ' in CooperReplication_Version, and because the data cases test that
                            ' field, later records are then ignored.
                            If CooperReplication_Version = 6 Then

                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Old/NewStartReceived-4: TRUE/FALSE")
                                CooperReplication_OldStartReceived = True
                                ' Timestamp of the old START, kept alongside the flag.
                                CooperReplication_OldStartReceivedTime = Now()
                                CooperReplication_NewStartReceived = False

                                CNumDevices = privateFrame(12)
                                CNumEvents = privateFrame(13)
                                CNumScenes = privateFrame(14)

                                WriteMon("Z-Wave", "Cooper replication started, data, " & CNumDevices.ToString & " devices, " & CNumEvents.ToString & " events, " & CNumScenes.ToString & " scenes", "")

                                ' New collections drop every record from an earlier replication
                                ' before the new records arrive.
                                Cdevices = New Collection
                                CScenes = New Collection
                                CSceneDevices = New Collection
                                CEvents = New Collection
                                CTherms = New Collection

                                ' Location names stay ignored until a Location-Stat message sets
                                ' this flag again.
                                CooperReplication_LocTherm = False

                                CooperReplication_DataValid = False
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Started TRUE due to Receipt of OLD Start Frame")
                                CooperReplication_Started = True

                            End If

                        End If

                    End If

                ' New protocol (1.1.3 and later). Within it, byte 10 must be &HC5, and byte 11 or
                ' the frame length tells START, END, SYNC and ACK apart.
                Case &HA9  '169 'Cooper Remote 1.1.3 and later - Start/End

                    If privateFrame(10) = &HC5 Then

                        CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More
                        CooperReplication_Awake = True

                        ' A bare 11-byte frame is END, as in the old protocol. Testing it first
                        ' also ensures byte 11 exists before the SYNC and ACK tests read it.
                        If privateFrame.Length = 11 Then

                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Received END (NEW Protocol) message from Cooper application data.")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")

                            '---- Clear any pending Acks
                            Cooper_Ack_Queue_Clear()

                            If (CooperReplication_Started) Then

                                ' Tells the zwave1 instance that application info replication has
                                ' finished.
                                gZwave.zwave1.m_replicationStatus = replication_status_values.REPLICATION_APP_INFO_COMPLETE

                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Old/NewStartReceived-7: FALSE/FALSE")
                                CooperReplication_NewStartReceived = False
                                CooperReplication_OldStartReceived = False

                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Started FALSE due to Receipt of NEW End Frame")

                                CooperReplication_Started = False
                                CooperReplication_DataValid = True

                                WriteMon("Z-Wave", "Cooper replication completed successfully.", "")
                                SaveConfigSetting("AutoHome", "Settings", "CooperRemotePresent", "True", False)

                            End If

                        ElseIf privateFrame(11) = &H1 Then

                            ' SYNC frame: byte 11 is 1. It only increments a counter on
                            ' gZwave.zwave1 and changes no replication state.
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication: === SYNC === received.")
                            gZwave.zwave1.CooperReplication_Sync_Count = gZwave.zwave1.CooperReplication_Sync_Count + 1

                        ElseIf privateFrame(11) = &H2 Then


                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication: === ACK === received.")
                            ' ACK frame: byte 11 is 2. It is counted the same way, on a separate
                            ' counter.
                            gZwave.zwave1.CooperReplication_Ack_Count = gZwave.zwave1.CooperReplication_Ack_Count + 1

                        ElseIf privateFrame.Length >= 15 Then


                            ' Reached only when byte 11 is neither 1 nor 2, so byte 11 is read as
                            ' the data version, and only version 6 is accepted.
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Received START (NEW Protocol) message from Cooper application data.")
                            CooperReplication_Version = privateFrame(11)

                            If CooperReplication_Version = 6 Then

                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Old/NewStartReceived-6: FALSE/TRUE")
                                CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More

                                CooperReplication_NewStartReceived = True
                                CooperReplication_OldStartReceived = False

                                CNumDevices = privateFrame(12)
                                CNumEvents = privateFrame(13)
                                CNumScenes = privateFrame(14)

                                WriteMon("Z-Wave", "Cooper replication started, data, " & CNumDevices.ToString & " devices, " & CNumEvents.ToString & " events, " & CNumScenes.ToString & " scenes", "")

                                Cdevices = New Collection
                                CScenes = New Collection
                                CSceneDevices = New Collection
                                CEvents = New Collection
                                CTherms = New Collection

                                ' Clears all 75 location slots; the Location Name case writes only
                                ' indexes below 75. An old-protocol START leaves these names in
                                ' place.
                                For Index = 0 To 74
                                    CLocations(Index) = ""
                                Next

                                CooperReplication_LocTherm = False

                                CooperReplication_DataValid = False
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CooperReplication_Started TRUE due to Receipt of NEW Start Frame")
                                CooperReplication_Started = True


                                If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then
                                    ' Under the new protocol each accepted frame, the START
                                    ' included, is answered with an ack; the old-protocol branches
                                    ' never call this.
                                    Cooper_Remote_Send_Ack_Threaded()
                                End If

                            End If

                        End If

                    End If

                ' DEVICE record: byte 10 is the UI index, byte 11 the node ID, bytes 12 to 27 a
                ' 16-byte name, and bytes 28 to 38 type, flag, away-time and location bytes.
                Case 1 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received DEVICE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    ' This length test comes before the version gate, unlike the other record
                    ' cases, so a short frame is logged even when no version-6 START was seen. 39
                    ' bytes cover index 38.
                    If privateFrame.Length < 39 Then
                        WriteMon("Error", "Cooper DEVICE message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                        Exit Sub
                    End If

                    If CooperReplication_Version = 6 Then
                        CooperReplication_Awake = True

                        Dim CDeviceInfo As New CDeviceInfo
                        Dim DeviceUIIndex As Integer
                        Dim DeviceName As String

                        CDeviceInfo.Device_UI_Index = privateFrame(10)
                        CDeviceInfo.Node_ID = privateFrame(11)

                        Zero = False

                        ' Copies the 16 name bytes. A byte below &H20 becomes a space, and once a
                        ' 0 is seen every later position becomes a space without being read.
                        For DeviceUIIndex = 0 To 15

                            '---- If there was a 0 already, then just set the string to spaces
                            If Zero = True Then

                                CDeviceInfo.Name(DeviceUIIndex) = &H20

                                '---- Read the device name and check for 0
                            ElseIf privateFrame(12 + DeviceUIIndex) = 0 Then

                                Zero = True

                                '---- If the value read was an unprintable char, replace it with a space
                            ElseIf privateFrame(12 + DeviceUIIndex) < &H20 Then

                                CDeviceInfo.Name(DeviceUIIndex) = &H20

                                '---- If the value is printable, save it to memory
                            Else

                                CDeviceInfo.Name(DeviceUIIndex) = privateFrame(12 + DeviceUIIndex)

                            End If

                        Next

                        ' Trim removes the space padding, so "Porch" followed by 0 and filler
                        ' bytes is logged as "Porch".
                        DeviceName = System.Text.Encoding.ASCII.GetString(CDeviceInfo.Name).Trim

                        WriteMon("Z-Wave", "Cooper replication, found device: " & DeviceName, "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Cooper replication, found device: " & DeviceName)

                        ' Each field is a single raw byte at a fixed offset. The paired MSB/LSB
                        ' bytes are stored separately, not combined.
                        CDeviceInfo.Basic_Type = privateFrame(28)
                        CDeviceInfo.Generic_Type = privateFrame(29)
                        CDeviceInfo.Specific_Type = privateFrame(30)
                        CDeviceInfo.Control_Command_Class = privateFrame(31)
                        CDeviceInfo.Flags_MSB = privateFrame(32)
                        CDeviceInfo.Flags_LSB = privateFrame(33)
                        CDeviceInfo.Away_Time_On_Interval_1 = privateFrame(34)
                        CDeviceInfo.Away_Time_On_Interval_2 = privateFrame(35)
                        CDeviceInfo.Away_Time_On_Interval_3 = privateFrame(36)
                        CDeviceInfo.Away_Time_On_Interval_4 = privateFrame(37)
                        CDeviceInfo.Location_Index = privateFrame(38)

                        Cdevices.Add(CDeviceInfo)

                        ' The ack is sent only after the record is added, so any exception while
                        ' decoding means no ack is sent for the frame.
                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack_Threaded()
                        End If

                    End If

                ' EVENT record: bytes 10 to 16 hold the event and scene indexes, the time as two
                ' bytes, the day, type and active flag, and bytes 17 to 32 hold the name.
                Case 2 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received EVENT message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        ' 33 bytes are needed to reach the last name byte at index 32.
                        If privateFrame.Length < 33 Then
                            WriteMon("Error", "Cooper EVENT message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                            Exit Sub
                        End If

                        CooperReplication_Awake = True

                        Dim CEventInfo As New CEventInfo
                        Dim IndexName As Integer

                        CEventInfo.Event_UI_Index = privateFrame(10)
                        CEventInfo.Scene_UI_Index = privateFrame(11)
                        CEventInfo.Event_Time_MSB = privateFrame(12)
                        CEventInfo.Event_Time_LSB = privateFrame(13)
                        CEventInfo.Day = privateFrame(14)
                        CEventInfo.Type = privateFrame(15)
                        CEventInfo.Active = privateFrame(16)
                        Zero = False

                        ' The 0 terminator and every byte after it become spaces. Other control
                        ' characters are kept, and the name is not trimmed. For example, "Wake"
                        ' then 0 is stored as "Wake" plus 12 spaces.
                        For IndexName = 0 To 15

                            CEventInfo.Name(IndexName) = privateFrame(17 + IndexName)

                            If CEventInfo.Name(IndexName) = 0 Then
                                Zero = True
                            End If

                            If Zero = True Then
                                CEventInfo.Name(IndexName) = &H20
                            End If

                        Next

                        CEvents.Add(CEventInfo)

                        ' Acked only under the new protocol, like every other record.
                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack_Threaded()
                        End If

                    End If

                ' SCENE record: byte 10 is the UI index, byte 11 the scene ID, byte 12 the flags,
                ' and the name follows.
                Case 3 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received SCENE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        ' 26 bytes guarantee the header and most of the name; the loop below pads
                        ' any name bytes that fall past the end.
                        If privateFrame.Length < 26 Then
                            WriteMon("Error", "Cooper SCENE message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                            Exit Sub
                        End If

                        CooperReplication_Awake = True

                        Dim CSceneInfo As New CSceneInfo
                        Dim CSceneName As String

                        Dim IndexName As Integer

                        CSceneInfo.Scene_UI_Index = privateFrame(10)
                        CSceneInfo.Scene_ID = privateFrame(11)
                        CSceneInfo.Scene_Flags = privateFrame(12)
                        Zero = False

                        ' The name is bytes 13 to 28. Control characters, bytes past the frame end
                        ' and everything from the first 0 onward become spaces, so Trim below
                        ' strips the padding.
                        For IndexName = 0 To 15

                            If Zero = True OrElse 13 + IndexName >= privateFrame.Length Then
                                CSceneInfo.Name(IndexName) = &H20
                            ElseIf privateFrame(13 + IndexName) < &H20 Then
                                If privateFrame(13 + IndexName) = 0 Then
                                    Zero = True
                                End If
                                CSceneInfo.Name(IndexName) = &H20
                            Else
                                CSceneInfo.Name(IndexName) = privateFrame(13 + IndexName)
                            End If

                        Next

                        CSceneName = System.Text.Encoding.ASCII.GetString(CSceneInfo.Name).Trim

                        WriteMon("Z-Wave", "Cooper replication, found scene: " & CSceneName, "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Cooper replication, found scene: " & CSceneName)

                        CScenes.Add(CSceneInfo)

                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack_Threaded()
                        End If

                    End If

                ' SCENE DEVICE record: bytes 10 and 11 are the scene and device UI indexes. Bytes
                ' 12 to 15 form one big-endian value whose bits also hold thermostat mode, fan
                ' mode, size, scale, precision and setpoint.
                Case 4 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received SCENE DEVICE message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        ' 16 bytes are needed to reach index 15, the low byte of the value.
                        If privateFrame.Length < 16 Then
                            WriteMon("Error", "Cooper SCENE DEVICE message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                            Exit Sub
                        End If

                        CooperReplication_Awake = True

                        Dim CSceneDeviceInfo As New CSceneDevice

                        CSceneDeviceInfo.Scene_UI_Index = privateFrame(10)
                        CSceneDeviceInfo.Device_UI_Index = privateFrame(11)

                        ' Extract the Setpoint and Mode information
                        Dim ModeBytes As Integer
                        Dim Value As Integer

                        ' Builds the low 16 bits first, byte 14 as high and byte 15 as low, so the
                        ' setpoint can be taken before the upper bytes are added.
                        Value = privateFrame(15)
                        ModeBytes = privateFrame(14)
                        Value = Value + (ModeBytes << 8)

                        Try

                            ' Setpoint is the low 16 bits. With bytes 14 and 15 = &H00,&H48 it is
                            ' &H48 = 72. A failed conversion is only logged, and the record is
                            ' still added.
                            CSceneDeviceInfo.Therm_Setpoint = Value

                        Catch ex As Exception

                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat setpoint value of scene device message (v/t=" & Hex(Value) & "/" & Hex(ModeBytes) & "H: " & ex.Message)

                        End Try

                        ' Adds byte 13 as bits 16-23 and byte 12 as bits 24-31. Bytes
                        ' &H21,&H2A,&H00,&H48 give Device_Value &H212A0048. A byte 12 of &H80 or
                        ' more yields a negative Integer.
                        ModeBytes = privateFrame(13)
                        Value = Value + (ModeBytes << 16)

                        ModeBytes = privateFrame(12)
                        Value = Value + (ModeBytes << 24)

                        CSceneDeviceInfo.Device_Value = Value

                        ModeBytes = privateFrame(12)
                        Try
                            ' Low nibble of byte 12 is the thermostat mode: &H21 gives mode 1.
                            CSceneDeviceInfo.Therm_Mode = CByte(ModeBytes And &HF)
                        Catch ex As Exception
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat mode value of scene device message (t=" & Hex(ModeBytes) & "H (shift 0): " & ex.Message)
                        End Try

                        ' High nibble of byte 12, shifted down 4, is the fan mode: &H21 gives 2.
                        Value = ModeBytes And &HF0
                        Try
                            CSceneDeviceInfo.Therm_Fan_Mode = CByte(Value >> 4)
                        Catch ex As Exception
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat fan mode value of scene device message (v=" & Hex(Value) & "H (shift 4): " & ex.Message)
                        End Try

                        ' Byte 13 is split into bits 7-5 for size, bits 4-3 for scale and bits 2-0
                        ' for precision. &H2A (0010 1010) gives size 1, scale 1 and precision 2.
                        ModeBytes = privateFrame(13)
                        Value = ModeBytes And &HE0
                        Try
                            CSceneDeviceInfo.Therm_Size = CByte(Value >> 5)
                        Catch ex As Exception
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat size value of scene device message (v=" & Hex(Value) & "H (shift 5): " & ex.Message)
                        End Try

                        Value = ModeBytes And &H18
                        Try
                            ' The two scale bits are cast to ZW_Therm_Scale; as with the other
                            ' fields, a failure is only logged.
                            CSceneDeviceInfo.Therm_Scale = CType(Value >> 3, ZW_Therm_Scale)
                        Catch ex As Exception
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat scale value of scene device message (v=" & Hex(Value) & "H (shift 3): " & ex.Message)
                        End Try

                        Value = ModeBytes And 7
                        Try
                            CSceneDeviceInfo.Therm_Precision = CByte(Value)
                        Catch ex As Exception
                            If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception converting thermostat precision value of scene device message (v=" & Hex(Value) & "H (shift 0): " & ex.Message)
                        End Try

                        ' Added even if one of the conversions above failed, in which case that
                        ' field keeps whatever the new CSceneDevice held.
                        CSceneDevices.Add(CSceneDeviceInfo)

                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then
                            Cooper_Remote_Send_Ack_Threaded()
                        End If

                    End If

                ' Location-Stat carries no stored data. Under the new protocol it sets
                ' CooperReplication_LocTherm, which lets the later Location Name frames be stored.
                ' The old protocol neither sets the flag nor acks.
                Case 5 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received Location-Stat message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        CooperReplication_Awake = True

                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then

                            CooperReplication_LocTherm = True
                            Cooper_Remote_Send_Ack_Threaded()

                        End If

                    End If

                ' Receiver Reset changes no replication data; under the new protocol it is only
                ' marked awake and acked.
                Case 6 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received Receiver Reset message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        CooperReplication_Awake = True

                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then

                            Cooper_Remote_Send_Ack_Threaded()

                        End If

                    End If

                ' Location Name record: byte 10 is the location index, and bytes 11 to 26 are a
                ' 0-terminated name.
                Case 7 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received Location Name message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        CooperReplication_Awake = True

                        ' Names are stored only after a Location-Stat frame set LocTherm in the
                        ' current replication, and only under the new protocol.
                        If CooperReplication_LocTherm And CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then

                            ' 27 bytes are needed to reach index 26, the last name byte.
                            If privateFrame.Length < 27 Then
                                WriteMon("Error", "Cooper LOCATION NAME message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                                Exit Sub
                            End If

                            Dim LocationName As String 'Holds the location string.
                            Dim LocationIndex As Integer
                            Dim NamePos As Integer
                            Dim NameEnd As Integer

                            LocationName = ""

                            ' Index 75 or more is dropped without a log entry, which keeps writes
                            ' inside the 75 slots cleared at START.
                            If privateFrame(10) < 75 Then

                                LocationIndex = privateFrame(10)

                                NameEnd = 27

                                ' The name occupies bytes 11 to 26 and ends at the first 0. If no
                                ' 0 is found, NameEnd stays 27 and all 16 bytes are used.
                                ' Example: index 3 followed by "Kitchen",0 stores "Kitchen" in
                                ' CLocations(3).
                                For NamePos = 11 To 26

                                    If privateFrame(NamePos) = 0 Then

                                        NameEnd = NamePos
                                        Exit For

                                    End If

                                Next

                                ' Decodes the bytes from index 11 up to, but not including,
                                ' NameEnd. A 0 at index 11 gives a zero-length string.
                                LocationName = System.Text.Encoding.ASCII.GetString(privateFrame, 11, NameEnd - 11)

                                ' An empty name is not stored, so the slot keeps the value it had.
                                If String.IsNullOrEmpty(LocationName) = False Then

                                    CLocations(LocationIndex) = LocationName
                                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Cooper Replication - Received Location Name: " & LocationName)

                                End If

                            End If

                        End If

                        ' The ack is sent even when the name was dropped by the LocTherm or index
                        ' checks, so the remote is answered for every version-6 frame.
                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then

                            Cooper_Remote_Send_Ack_Threaded()

                        End If

                    End If

                ' THERMOSTAT record, new protocol only: byte 10 is the table index, byte 11 the
                ' device index and byte 12 the flags. Bytes 13 to 18 hold three 16-bit support
                ' masks.
                Case 8 '---- CONTROLLER REQUEST DATA

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received Thermostat message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString)

                    If CooperReplication_Version = 6 Then

                        CooperReplication_Awake = True

                        If CooperReplication_ProtocolVer = CooperReplication_VersionEnum.z_1_1_3_or_More Then

                            ' 19 bytes are needed to reach index 18, the low byte of the fan mask.
                            If privateFrame.Length < 19 Then
                                WriteMon("Error", "Cooper THERMOSTAT message was too short: " & privateFrame.Length.ToString & ", " & ApplicationCommandHandler_Cooper_String(privateFrame), "")
                                Exit Sub
                            End If

                            Dim CThermInfo As New CThermInfo
                            Dim privateTemp As Integer

                            CThermInfo.TableIndex = privateFrame(10)
                            CThermInfo.DeviceIndex = privateFrame(11)
                            CThermInfo.Flags = privateFrame(12)

                            ' Each mask is big-endian: the low byte is stored first, then the high
                            ' byte shifted left 8 is added. Bytes 13 and 14 = &H01,&H06 give
                            ' ThermModeSupport &H0106 = 262.
                            CThermInfo.ThermModeSupport = privateFrame(14)
                            privateTemp = CInt(privateFrame(13)) << 8
                            CThermInfo.ThermModeSupport += privateTemp

                            CThermInfo.SetpointModeSupport = privateFrame(16)
                            privateTemp = CInt(privateFrame(15)) << 8
                            CThermInfo.SetpointModeSupport += privateTemp

                            CThermInfo.FanModeSupport = privateFrame(18)
                            privateTemp = CInt(privateFrame(17)) << 8
                            CThermInfo.FanModeSupport += privateTemp

                            CTherms.Add(CThermInfo)

                            ' This frame type is only handled under the new protocol, so no
                            ' separate protocol check is needed before the ack.
                            Cooper_Remote_Send_Ack_Threaded()

                        End If

                    End If

                ' Unknown kinds change no state and are never acked; when debug bit 64 is set they
                ' are logged as a byte dump.
                Case Else

                    If (gDebug And 64) = 64 Then fDEBUG_ZW("^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^^")
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Received UNKNOWN message from Cooper application data, protocol is " & CooperReplication_ProtocolVer.ToString & ", Message=" & ApplicationCommandHandler_Cooper_String(privateFrame))


            End Select

        Catch ex As Exception

            ' Every error in decoding, including a read past the end of a short frame, ends here.
            ' It is logged to the monitor and not rethrown, so the frame is dropped without an
            ' ack.
            WriteMon("ERROR", "Z-Wave Application Command Handler Cooper Specific(" & Erl().ToString & "): " & ex.Message, "")

        End Try

    End Sub

#End Region

End Class
