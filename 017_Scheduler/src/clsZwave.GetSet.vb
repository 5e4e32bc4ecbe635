' Reads a Z-Wave device's state (door lock, binary sensor, meter, screen, switch) and builds the
' raw query frames for sensor alarm, multilevel sensor, alarm and security support. Each Get_Set_
' handler resolves the node ID from the device, or from its Z-Wave parent when the device is a
' child. It uses the caller's report bytes when they are long enough and otherwise queries the
' node through a Get_*_Real routine. It then checks the reply length, and the door lock and screen
' handlers pass the value on through Set_New_Level_Enqueue. The lower routines send through
' Command_Multi when an instance above zero is given, through SendRawBytesLocal when not queued,
' and otherwise through SendRawBytes.
Imports System.Threading 'so we can pause and let the queue catch up.
Imports System.Security
Imports Zensys.ZWave
Imports ZWave_Company
Imports System.Text
Imports Scheduler.Classes
Imports DRARAREL_Protocol_Analyzer
Imports System.Data.SqlClient


Partial Public Class clsZwave
    Inherits MarshalByRefObject


    ''' <summary>
    ''' Gets the result from a door lock report: byte 2 of the caller's Data, or of a reply fetched
    ''' from the node. It returns -1 when dv is Nothing, when a query is needed but the node ID is
    ''' invalid, or when eWait is DoNotWait after a query is sent. It returns -3 when the reply is
    ''' missing or shorter than 7 bytes. Otherwise it returns Data(2).
    ''' </summary>
    Friend Function Get_Set_Door_Lock(ByRef dv As Classes.DeviceClass, _
                        ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing) As Integer
        '-3 = no value (initial read is required) 
        '-1 = error occured
        'NOTE that no_queue is set to true. This would go on ahead
        'and take a reading regardless if we're asking for one or not.
        'The problem = Queuing should be the exception not the rule.

        If dv Is Nothing Then Return -1

        ' Stays Unknown unless the manufacturer ID is Schlage, so every non-Schlage lock takes the
        ' plain door lock query path below.
        Dim my_lock_version As ZWave_Devices.Schlage_Lock_Enum = ZWave_Devices.Schlage_Lock_Enum.Unknown

        ' True means the caller's Data can't be interpreted and the node must be queried. Example:
        ' Data = Nothing or a 6-byte array causes a query, while an array of 7 or more bytes is
        ' used as it is, with no network traffic.
        Dim uselocaldata As Boolean = False

        If Not Data Is Nothing Then
            If Data.Length < 7 Then uselocaldata = True
        Else
            uselocaldata = True
        End If

        ' Keeps Integer's default of 0 when a child's parent can't be found, and InvalidNode then
        ' decides whether that is usable.
        Dim tmp_NodeId As Integer


        ' Bitwise test of the IsChild flag. A child device is addressed through its parent, so the
        ' node ID, and for locks the manufacturer ID, come from the parent.
        If (dv.misc And Enums.MiscFlags.IsChild) Then
            'what's our ZWave Parent
            Dim d_p As Classes.DeviceClass = Nothing
            ' Any exception from the parent lookup is treated the same as finding no parent and is
            ' not passed on.
            Try
                d_p = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d_p = Nothing
            End Try
            If Not d_p Is Nothing Then
                If d_p.zwave_MFG_ID = ZWave_Devices.ePanelMFG_lookup.Schlage Then my_lock_version = ZWave_Devices.Schlage_Lock(d_p)
                tmp_NodeId = d_p.zwave_nodeid
            End If
        Else
            If dv.zwave_MFG_ID = ZWave_Devices.ePanelMFG_lookup.Schlage Then my_lock_version = ZWave_Devices.Schlage_Lock(dv)
            tmp_NodeId = dv.zwave_nodeid
        End If

        ' The node ID only matters when a query has to be sent, so a full report supplied by the
        ' caller is still interpreted for a device without a valid node.
        If uselocaldata And ZW_Constants.InvalidNode(tmp_NodeId) Then
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Door_Lock called for " & Global_Utils.DeviceName(dv) & " but the Node ID could not be found.")
            Return -1
        End If


        If uselocaldata Then
            'we seem to have to use both basic and door lock commands
            ' for the Schlage locks.
            ' The BASIC_GET is queried and then the resulting BASIC_REPROT
            ' needs to be deciphered as a Door lock Report.
            ' Sigh.
            'finally only UNLOCKED is 0 = BAD = LOCKED
            If my_lock_version = ZWave_Devices.Schlage_Lock_Enum.Version1 Then
                ' Version1 locks are read as a BASIC level over a Secure transmission. The level
                ' is then turned into a door lock report, so both paths share the checks that
                ' follow.
                Dim outl As Integer = Get_Basic_Level_Real(tmp_NodeId, eWait, True, ZWSecureTrans.Secure)
                ' With DoNotWait no reply is awaited, so there is nothing to interpret and -1 is
                ' returned at once. The other path at the second DoNotWait check does the same.
                If eWait = eWaitOrNot.DoNotWait Then Return -1
                If outl < 0 Then
                    If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                        fDEBUG_ZW("GetSet_Door_Lock failed with BASIC_GET... Nothing left to do but give up.")
                    ' "ERROR" is 5 bytes, which is below the 7-byte minimum, so this case ends in
                    ' the -3 return rather than -1.
                    Data = System.Text.Encoding.Default.GetBytes("ERROR")
                Else
                    Dim tmp_mode As ZW_Constants.ZW_DOOR_LOCK_MODE
                    ' Only a level of exactly 0 counts as unlocked. Any other level, for example 1
                    ' or 255, is treated as locked.
                    If outl = 0 Then
                        tmp_mode = ZW_Constants.ZW_DOOR_LOCK_MODE.Door_UNLOCKED
                    Else
                        tmp_mode = ZW_Constants.ZW_DOOR_LOCK_MODE.Door_LOCKED
                    End If
                    ' The frame built here goes through the same length check and the same Data(2)
                    ' read as a report received from the lock.
                    Data = Zensys.ZWave.FrameGenerator.Zw_DoorLockOperationReportFrame(tmp_mode, 17, 2, 0, 0)
                End If
            Else
                ' Covers every lock that isn't a Version1 Schlage, including Unknown. It queries
                ' the door lock class directly, passing the device's command class instance and
                ' no_queue.
                Data = gZwave.Get_Door_Lock_Real(tmp_NodeId, eWait, dv.ZWave_CommandClass_Instance, no_queue)
                If eWait = eWaitOrNot.DoNotWait Then Return -1
            End If
        End If
        'Now we have valid DATA. What is it?
        uselocaldata = False

        ' From here uselocaldata means the reply is unusable. A missing reply or one under 7 bytes
        ' is logged and leads to the -3 return before any byte is read.
        If Not Data Is Nothing Then
            If Data.Length < 7 Then
                If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                    fDEBUG_ZW("GetSet_Door_Lock called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was too short.")
                ' A short reply is also logged for Version1 locks. Every lock type returns -3
                ' here.
                If my_lock_version = ZWave_Devices.Schlage_Lock_Enum.Version1 Then
                    If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                        fDEBUG_ZW("GetSet_Door_Lock failed, but this is a Schlage and so now attempting BASIC_GET")
                    uselocaldata = True
                Else
                    uselocaldata = True
                End If
            End If
        Else
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Door_Lock called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was NOTHING.")
            uselocaldata = True
        End If

        'Now that we know whether we have bad data and why, interpret it if we can.
        If uselocaldata Then Return -3

        ' Only Version1 locks push the value into the device through Set_New_Level_Enqueue,
        ' flagged True. For other locks the method only returns the byte.
        If my_lock_version = ZWave_Devices.Schlage_Lock_Enum.Version1 Then
            Set_New_Level_Enqueue(dv, Data(2), ZWave.CommandClasses.Types.CLASS_DOOR_LOCK, Data, True, dv.ZWave_CommandClass_Instance, "", -1, False)
        End If
        ' Data has at least 7 bytes at this point, so index 2 is always in range.
        Return Data(2)
    End Function

    ''' <summary>
    ''' Follows the same steps as the door lock handler with a 3-byte minimum. When Data is missing
    ''' or short, it sends Get_SensorBinary_Real for the resolved node and logs a missing or short
    ''' reply. Data is ByVal and the method returns nothing, so its only effects are the query and
    ''' the logging.
    ''' </summary>
    Friend Sub Get_Set_SensorBinary(ByRef dv As Classes.DeviceClass, _
                        ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)
        'NOTE that no_queue is set to true. This would go on ahead
        'and take a reading regardless if we're asking for one or not.
        'The problem = Queuing should be the exception not the rule.
        If dv Is Nothing Then Exit Sub

        Dim uselocaldata As Boolean = False

        If Not Data Is Nothing Then
            ' Fewer than 3 bytes, including an empty array, counts as no data and triggers a
            ' query.
            If Data.Length < 3 Then uselocaldata = True
        Else
            uselocaldata = True
        End If

        Dim tmp_NodeId As Integer


        ' Child devices use the parent's node ID. No manufacturer check is made here.
        If (dv.misc And Enums.MiscFlags.IsChild) Then
            'what's our ZWave Parent
            Dim d_p As Classes.DeviceClass = Nothing
            Try
                d_p = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d_p = Nothing
            End Try
            If Not d_p Is Nothing Then
                tmp_NodeId = d_p.zwave_nodeid
            End If
        Else
            tmp_NodeId = dv.zwave_nodeid
        End If

        ' Skipped when the caller supplied at least 3 bytes, because no query is needed then.
        If uselocaldata And ZW_Constants.InvalidNode(tmp_NodeId) Then
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_SensorBinary called for " & Global_Utils.DeviceName(dv) & " but the Node ID could not be found.")
            Exit Sub
        End If

        If uselocaldata Then
            ' The device's command class instance and no_queue are passed straight through to the
            ' query.
            Data = Get_SensorBinary_Real(tmp_NodeId, eWait, dv.ZWave_CommandClass_Instance, no_queue)
        End If
        'Now we have valid DATA. What is it?
        uselocaldata = False

        ' Checks the fetched reply against the same 3-byte minimum as the input, and logs a
        ' missing or short reply.
        If Not Data Is Nothing Then
            If Data.Length < 3 Then
                If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                    fDEBUG_ZW("GetSet_SensorBinary called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was Nothing.")
                uselocaldata = True
            End If
        Else
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_SensorBinary called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was incomplete.")
            uselocaldata = True
        End If
    End Sub

    ''' <summary>
    ''' Like the other handlers but with a 5-byte minimum. A top-level device queries every meter
    ''' index that is flagged supported. A child device queries only its own sensor subtype through
    ''' the parent's node.
    ''' </summary>
    Friend Sub Get_Set_Meter(ByRef dv As Classes.DeviceClass, _
                    ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)
        'NOTE that no_queue is set to true. This would go on ahead
        'and take a reading regardless if we're asking for one or not.
        'The problem = Queuing should be the exception not the rule.
        If dv Is Nothing Then Exit Sub

        Dim uselocaldata As Boolean = False
        ' Set only for devices that aren't children, which decides between the loop over supported
        ' indices and the single subtype query.
        Dim get_all_values As Boolean = False

        If Not Data Is Nothing Then
            ' Any array under 5 bytes, or Nothing, makes the handler query the meter.
            If Data.Length < 5 Then uselocaldata = True
        Else
            uselocaldata = True
        End If

        Dim tmp_NodeId As Integer


        If (dv.misc And Enums.MiscFlags.IsChild) Then
            'what's our ZWave Parent
            Dim d_p As Classes.DeviceClass = Nothing
            Try
                d_p = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d_p = Nothing
            End Try
            If Not d_p Is Nothing Then
                tmp_NodeId = d_p.zwave_nodeid
            End If
        Else
            ' Non-child devices read all supported values. Child devices fall through to the
            ' single query for their subtype.
            get_all_values = True
            tmp_NodeId = dv.zwave_nodeid
        End If

        If uselocaldata And ZW_Constants.InvalidNode(tmp_NodeId) Then
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Meter called for " & Global_Utils.DeviceName(dv) & " but the Node ID could not be found.")
            Exit Sub
        End If

        If uselocaldata Then
            'Do I want to try everything?
            'YEP, every value. Always.
            If get_all_values Then
                ' If the supported-index object is Nothing, no query is sent. Data then stays as
                ' the caller passed it and is logged below as unusable.
                If Not dv.ZWave_MeterSuppObj Is Nothing Then
                    ' Indices 0 to 3 are each checked, and every flagged one is queried in turn.
                    ' Data keeps only the last reply. Example: with indices 0 and 2 flagged, two
                    ' queries go out and the length check sees only the reply for index 2.
                    For ctr As Integer = 0 To 3
                        If dv.ZWave_MeterSuppObj(ctr) Then
                            Data = Get_Meter_V2_Real(tmp_NodeId, eWait, no_queue, ctr, dv.ZWave_CommandClass_Instance)
                        End If
                    Next ctr
                End If
            Else
                'Only get one value.
                'Default to ENERGY or the subtype.
                Data = Get_Meter_V2_Real(tmp_NodeId, eWait, no_queue, dv.ZWave_SensorSubType, dv.ZWave_CommandClass_Instance)

            End If
        End If
        'Now we have valid DATA. What is it?
        uselocaldata = False

        ' Checks only the reply that is left in Data against the 5-byte minimum.
        If Not Data Is Nothing Then
            If Data.Length < 5 Then
                If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                    fDEBUG_ZW("GetSet_Meter called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was Nothing.")
                uselocaldata = True
            End If
        Else
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Meter called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was incomplete.")
            uselocaldata = True
        End If
    End Sub

    Friend Sub Get_Set_TEMPLATE(ByRef dv As Classes.DeviceClass, _
                                Optional ByVal no_queue As Boolean = True, _
                                Optional ByVal Data() As Byte = Nothing)
    End Sub

    ''' <summary>
    ''' Uses the same resolve, query and check steps with a 7-byte minimum. Unlike the sensor, meter
    ''' and switch handlers, it always enqueues a result, whether or not the reply was usable.
    ''' </summary>
    Friend Sub Get_Set_ScreenMD(ByRef dv As Classes.DeviceClass, _
                ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)
        'Handles when we're a thermostat (HRT4, HRT4-ZD or HRT4-ZDH)
        'or we're talking to the HRT4-ZDH
        'NOTE that no_queue is set to true. This would go on ahead
        'and take a reading regardless if we're asking for one or not.
        'The problem = Queuing should be the exception not the rule.

        If dv Is Nothing Then Exit Sub
        Dim uselocaldata As Boolean = False

        If Not Data Is Nothing Then
            ' A report under 7 bytes, or Nothing, triggers Get_ScreenMD_Real.
            If Data.Length < 7 Then uselocaldata = True
        Else
            uselocaldata = True
        End If
        Dim tmp_NodeId As Integer


        If (dv.misc And Enums.MiscFlags.IsChild) Then
            'what's our ZWave Parent
            Dim d_p As Classes.DeviceClass = Nothing
            Try
                d_p = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d_p = Nothing
            End Try
            If Not d_p Is Nothing Then
                tmp_NodeId = d_p.zwave_nodeid
            End If
        Else
            tmp_NodeId = dv.zwave_nodeid
        End If

        If uselocaldata And ZW_Constants.InvalidNode(tmp_NodeId) Then
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_ScreenMD called for " & Global_Utils.DeviceName(dv) & " but the Node ID could not be found.")
            Exit Sub
        End If

        ' The query uses the parent's node ID for child devices and the device's own instance.
        If uselocaldata Then
            Data = Get_ScreenMD_Real(tmp_NodeId, eWait, dv.ZWave_CommandClass_Instance, no_queue)
        End If
        'Now we have valid DATA. What is it?
        uselocaldata = False

        ' A reply that is missing or under 7 bytes sets uselocaldata, which here selects the
        ' failure enqueue below.
        If Not Data Is Nothing Then
            If Data.Length < 7 Then
                If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                    fDEBUG_ZW("GetSet_ScreenMD called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was Nothing.")
                uselocaldata = True
            End If
        Else
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_ScreenMD called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was incomplete.")
            uselocaldata = True
        End If

        ' Even a failed read is enqueued, with the level -100 and the flag False, so the rest of
        ' the program still gets an entry for this device.
        If uselocaldata Then
            'this will return 0 in the main loop so we process it as a thermostat value
            Set_New_Level_Enqueue(dv, -100, ZWave.CommandClasses.Types.CLASS_SCREEN_MD, Data, False, dv.ZWave_CommandClass_Instance, "", -1, False)
        Else
            ' Data has at least 7 bytes at this point, so Data(2) is in range. It is enqueued with
            ' the flag True.
            Set_New_Level_Enqueue(dv, Data(2), ZWave.CommandClasses.Types.CLASS_SCREEN_MD, Data, True, dv.ZWave_CommandClass_Instance, "", -1, False)
        End If

    End Sub


    ''' <summary>
    ''' Same pattern with a 3-byte minimum. The device's command class decides the third argument of
    ''' the switch query.
    ''' </summary>
    Friend Sub Get_Set_Switch(ByRef dv As Classes.DeviceClass, _
                        ByVal eWait As eWaitOrNot, Optional ByVal no_queue As Boolean = True, Optional ByVal Data() As Byte = Nothing)
        'NOTE that no_queue is set to true. This would go on ahead
        'and take a reading regardless if we're asking for one or not.
        'The problem = Queuing should be the exception not the rule.

        If dv Is Nothing Then Exit Sub
        Dim uselocaldata As Boolean = False

        If Not Data Is Nothing Then
            If Data.Length < 3 Then uselocaldata = True
        Else
            uselocaldata = True
        End If

        Dim tmp_NodeId As Integer


        If (dv.misc And Enums.MiscFlags.IsChild) Then
            'what's our ZWave Parent
            Dim d_p As Classes.DeviceClass = Nothing
            Try
                d_p = ZWave_Utils.Get_ZWave_Parent(dv)
            Catch ex As Exception
                d_p = Nothing
            End Try
            If Not d_p Is Nothing Then
                tmp_NodeId = d_p.zwave_nodeid
            End If
        Else
            tmp_NodeId = dv.zwave_nodeid
        End If

        If uselocaldata And ZW_Constants.InvalidNode(tmp_NodeId) Then
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Switch called for " & Global_Utils.DeviceName(dv) & " but the Node ID could not be found.")
            Exit Sub
        End If

        If uselocaldata Then
            ' True is passed only for CLASS_SWITCH_BINARY. Every other command class on the device
            ' gets False.
            If dv.ZWave_CommandClass = ZWave.CommandClasses.Types.CLASS_SWITCH_BINARY Then
                Data = Get_Switch_Real(tmp_NodeId, eWait, True, dv.ZWave_CommandClass_Instance, no_queue)
            Else
                Data = Get_Switch_Real(tmp_NodeId, eWait, False, dv.ZWave_CommandClass_Instance, no_queue)
            End If
        End If
        'Now we have valid DATA. What is it?
        uselocaldata = False

        If Not Data Is Nothing Then
            If Data.Length < 3 Then
                If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                    fDEBUG_ZW("GetSet_Switch called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was Nothing.")
                uselocaldata = True
            End If
        Else
            If (gDebug And Enums.DebugLogicTypes.ZWave) = Enums.DebugLogicTypes.ZWave Then _
                fDEBUG_ZW("GetSet_Switch called for " & Global_Utils.DeviceName(dv) & ", the request was made but the return was incomplete.")
            uselocaldata = True
        End If
    End Sub


#Region "Get_*_Real() Earlier Class Versions done as BASIC_GETs"
    'These routines were designed at a time when SENSOR_MULTI was not supported and so
    'Sensor_Level was handled as a BASIC class command.
    Friend Function Get_SensorAlarm_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean, _
                                         ByVal SensorType As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES, _
                                         Optional ByVal Instance As Integer = -1) As Byte()
        Dim tmp_data() As Byte
        Dim retval() As Byte = Nothing
        ' The 5-byte "ERROR" array is returned from the Catch, so a caller can tell an exception
        ' apart from a Nothing reply. Get_SECURITY_SUPPORTED_Real tests for the same marker.
        Dim cANERROR() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")

        ' When Instance is above 0, the request goes through Command_Multi with that instance. The
        ' default of -1, or 0, sends to the node directly.
        Try : tmp_data = Zensys.ZWave.FrameGenerator.Zw_SensorAlarmGetFrame(SensorType)
            If Instance > 0 Then
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {2}, NoQueue)
            Else
                ' Without queuing, retval is handed to SendRawBytesLocal as its first argument and
                ' read back afterwards. The queued path takes SendRawBytes' return value instead.
                If NoQueue Then
                    SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {2}, ZWSecureTrans.Undefined)
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {2}, ZWSecureTrans.Undefined)
                End If
            End If

            ' May return Nothing if no reply arrived in retval. Only an exception produces the
            ' ERROR bytes.
            Return retval
        Catch ex As Exception : Return cANERROR : End Try

    End Function

    ''' <summary>
    ''' Sends the sensor alarm supported-get frame with the byte array {4} alongside
    ''' CLASS_SENSOR_ALARM, and uses the same three-way routing and error handling as the sensor
    ''' alarm get.
    ''' </summary>
    Friend Function Get_SensorAlarm_Supported_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean, _
                                        Optional ByVal Instance As Integer = -1) As Byte()
        Dim tmp_data() As Byte

        Dim retval() As Byte = Nothing
        Dim cANERROR() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            tmp_data = Zensys.ZWave.FrameGenerator.Zw_SensorAlarmSupportedGetFrame()
            If Instance > 0 Then
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {4}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {4}, ZWSecureTrans.Undefined)
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_ALARM, New Byte() {4}, ZWSecureTrans.Undefined)
                End If
            End If
            Return retval
        Catch ex As Exception : Return cANERROR : End Try

    End Function
    Friend Function Get_SensorMultilevel_SupportedSensor_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean, _
                                                            Optional ByVal Instance As Integer = -1) As Byte()
        ' In VB, tmp_data(1) declares two elements, indices 0 and 1, so tmp_data.Length is 2: the
        ' command class byte followed by the command byte.
        Dim tmp_data(1) As Byte
        Dim retval() As Byte = Nothing
        Dim cANERROR() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            tmp_data(0) = CommandClasses.Types.CLASS_SENSOR_MULTILEVEL
            tmp_data(1) = ZW_Constants.ZW_CLASS_SENSOR_MULTILEVEL_COMMANDS_VERSION2.ZensysZWaveCmd_SensorMultiLevelGetSupportedSensor
            If Instance > 0 Then
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {2}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {2}, ZWSecureTrans.Undefined)
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {2}, ZWSecureTrans.Undefined)
                End If
            End If
            Return retval
        Catch ex As Exception : Return cANERROR : End Try

    End Function
    ''' <summary>
    ''' The sensor type appears twice: as the third byte of the frame and as the second byte of the
    ''' array {6, SensorType} passed with the command class.
    ''' </summary>
    Friend Function Get_SensorMultilevel_SupportedScale_Real(ByVal node_id As Integer, ByVal SensorType As Byte, ByVal NoQueue As Boolean, _
                                                            Optional ByVal Instance As Integer = -1) As Byte()
        ' tmp_data(2) gives three bytes, so Length is 3 when it is sent.
        Dim tmp_data(2) As Byte
        Dim retval() As Byte = Nothing
        Dim cANERROR() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            tmp_data(0) = CommandClasses.Types.CLASS_SENSOR_MULTILEVEL
            tmp_data(1) = ZW_Constants.ZW_CLASS_SENSOR_MULTILEVEL_COMMANDS_VERSION2.ZensysZWaveCmd_SensorMultilevelSupportedScaleGet
            tmp_data(2) = SensorType

            If Instance > 0 Then
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {6, SensorType}, NoQueue)
            Else
                If NoQueue Then
                    SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {6, SensorType}, ZWSecureTrans.Undefined)
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SENSOR_MULTILEVEL, New Byte() {6, SensorType}, ZWSecureTrans.Undefined)
                End If
            End If

            Return retval
        Catch ex As Exception : Return cANERROR : End Try

    End Function
    ''' <summary>
    ''' Builds a two-byte ALARM frame by hand and passes {8} alongside CLASS_ALARM. The routing
    ''' matches the other routines in this region.
    ''' </summary>
    Friend Function Get_Alarm_Supported_Real(ByVal node_id As Integer, ByVal No_Queue As Boolean, _
                                    Optional ByVal Instance As Integer = -1) As Byte()
        Dim tmp_data(1) As Byte
        Dim retval() As Byte = Nothing
        Dim cANERROR() As Byte = System.Text.Encoding.Default.GetBytes("ERROR")
        Try
            tmp_data(0) = CommandClasses.Types.CLASS_ALARM
            tmp_data(1) = 7 'ALARM_TYPE_SUPPORTED_GET
            If Instance > 0 Then
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_ALARM, New Byte() {8}, No_Queue)
            Else
                If No_Queue Then
                    SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_ALARM, New Byte() {8}, ZWSecureTrans.Undefined)
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_ALARM, New Byte() {8}, ZWSecureTrans.Undefined)
                End If
            End If
            Return retval
        Catch ex As Exception : Return cANERROR : End Try
    End Function

    ''' <summary>
    ''' Reduces the security supported query to a Boolean. An exception, a failed local send, no
    ''' reply, or the ERROR marker each give False.
    ''' </summary>
    Friend Function Get_SECURITY_SUPPORTED_Real(ByVal node_id As Integer, ByVal NoQueue As Boolean, _
                                        Optional ByVal Instance As Integer = -1) As Boolean
        Dim tmp_data() As Byte
        Dim retval() As Byte = Nothing

        Try
            tmp_data = Zensys.ZWave.FrameGenerator.Zw_SecurityCommandsSupportedGetFrame()

            If Instance > 0 Then
                ' The Command_Multi path gets no ZWSecureTrans argument, while both direct paths
                ' request Secure.
                retval = Command_Multi(node_id, Instance, tmp_data, True, CommandClasses.Types.CLASS_SECURITY, New Byte() {CommandClasses.Enumerations.Cmd_Class_Security.ZW_SECURITY_SUPPORTED_REPORT}, NoQueue)
            Else
                If NoQueue Then
                    ' If SendRawBytesLocal reports failure, the method returns False immediately
                    ' without looking at retval.
                    If Not SendRawBytesLocal(retval, node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SECURITY, New Byte() {CommandClasses.Enumerations.Cmd_Class_Security.ZW_SECURITY_SUPPORTED_REPORT}, ZWSecureTrans.Secure) Then Return False
                Else
                    retval = SendRawBytes(node_id, tmp_data, tmp_data.Length, True, CommandClasses.Types.CLASS_SECURITY, New Byte() {CommandClasses.Enumerations.Cmd_Class_Security.ZW_SECURITY_SUPPORTED_REPORT}, ZWSecureTrans.Secure)
                End If
            End If


            ' Nothing means no reply arrived, so support isn't confirmed.
            If retval Is Nothing Then Return False

            ' VB's And evaluates both sides, which is harmless because retval is not Nothing here.
            ' Only a reply that is exactly the 5-byte text ERROR is rejected.
            If retval.Length = 5 And System.Text.Encoding.Default.GetString(retval) = "ERROR" Then Return False


            ' Any other reply counts as supported. Its contents, including which commands are
            ' listed, are not inspected.
            Return True

        Catch ex As Exception : Return False : End Try

    End Function
#End Region

End Class
