' Routes sensor readings into child devices, updates scene-controller button states from a node's
' indicator bitmask, resets poll timers, and passes raw Z-Wave frames through. SendRaw and
' SendProtocolRaw fill a zwque_entry and enqueue it on zwCmdQ. They then poll its completed flag
' every 10 ms, calling ZWave_DoEvents, for up to two minutes, and return whatever response the
' entry holds at that point. SendRawLocal is the direct path: it raises gWaitingForResponse for
' the whole exchange, sends through the interface for the node and can collect a report.
' Set_Association_Add_SingleNode_Real checks both nodes, deletes the source's return routes, sends
' an Association Set frame either directly or through the queue, and then assigns routes.
Option Strict Off
Option Explicit On

Partial Public Class clsZwave
    Inherits System.MarshalByRefObject




    ''' <summary>
    ''' Writes Value into the status array of dvParent's child device and sets the ByRef do_commit
    ''' to True only when the value changed. Which child is chosen depends on the manufacturer ID:
    ''' &amp;H1E uses IsHSM100 (Multilevel_Sensor matched by instance and sensor type) or IsHSM101
    ''' (Binary_Sensor with any instance), and &amp;H86 uses Binary_Sensor matched by instance and
    ''' type. Any other ID finds no child, so the method returns early. Exceptions are written to
    ''' the monitor log and are not rethrown.
    ''' </summary>
    Private Sub Set_New_Level_Real_HSM100(ByRef dvParent As Scheduler.Classes.DeviceClass, ByVal NodeID As Integer, _
                                          ByVal Instance As Integer, ByVal SensorType As ZW_Constants.ZW_Multilevel_Sensor_Type, _
                                          ByVal Value As Integer, ByRef do_commit As Boolean, ByVal ScaleText As String)

        If dvParent Is Nothing Then Return

        Try

            ' Turning a Nothing scale into "" keeps the log text and the device string below from
            ' carrying a null.
            If String.IsNullOrEmpty(ScaleText) Then ScaleText = ""

            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SNLRFB with Parent=" & DeviceName(dvParent) _
                                           & ", Node=" & NodeID.ToString & ", Inst=" & Instance.ToString _
                                           & ", SType=" & SensorType.ToString _
                                           & ", Value=" & Value.ToString _
                                           & ", Scale=" & ScaleText _
                                           & ", Commit=" & do_commit.ToString)


            Dim dvChild As Classes.DeviceClass = Nothing

            Try
                ' Both checks run in turn, so if IsHSM100 and IsHSM101 were both true, the
                ' Binary_Sensor lookup would replace the first result.
                If dvParent.zwave_MFG_ID = &H1E Then
                    'Find the child device by instance and sensor type
                    If IsHSM100(dvParent) Then dvChild = Find_Associated_Device_by_ccType(NodeID, Zensys.ZWave.CommandClasses.Types.Multilevel_Sensor, Instance, SensorType, -1)
                    If IsHSM101(dvParent) Then dvChild = Find_Associated_Device_by_ccType(NodeID, Zensys.ZWave.CommandClasses.Types.Binary_Sensor, -1, -1, -1)
                Else
                    'Find the child device by instance and sensor type. As the HSM-200 does not report its device type
                    'we need to check whether the dvChildccDevice is an instance of or part of the HSM-200 
                    If dvParent.zwave_MFG_ID = &H86 Then
                        dvChild = Find_Associated_Device_by_ccType(NodeID, Zensys.ZWave.CommandClasses.Types.Binary_Sensor, Instance, SensorType, -1)
                    End If
                End If
            Catch ex As Exception
                ' A failing lookup is handled the same way as a lookup that finds nothing.
                dvChild = Nothing
            End Try

            ' With no child there is nothing to update, and do_commit keeps the value the caller
            ' passed in.
            If dvChild Is Nothing Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("ERROR: Could not find the child device in SNLRFB for node " & NodeID.ToString & ", Device=" & DeviceName(dvParent))
                Exit Sub
            End If

            'Special support for Everspring Z-Wave Nightlights
            If dvParent.zwave_MFG_ID = &H1E Then
                ' For manufacturer &H1E, product type 2 and product ID 1 or 2, any positive
                ' general-purpose reading becomes SWITCHED_ON. For example, Value 37 becomes
                ' SWITCHED_ON while 0 stays 0, so the child only ever sees off or on.
                If SensorType = ZW_Constants.ZW_Multilevel_Sensor_Type.General_Purpose Then
                    If ((dvParent.zwave_MFG_Prod_Type = 2) And ((dvParent.zwave_MFG_Prod_ID = 1 Or dvParent.zwave_MFG_Prod_ID = 2))) Then
                        'Everspring PM301Z, PM301 Plug-in Motion Sensor
                        'Everspring AN180, Z-Wave Night Light for Safety (PIR motion)
                        If Value > 0 Then Value = SWITCHED_ON
                    End If
                End If
            End If

            ' Normalising a Nothing list to "" lets the Trim call below run without a null
            ' reference.
            If dvChild.values Is Nothing Then dvChild.values = ""
            If String.IsNullOrEmpty(dvChild.values.Trim) Then
                'This device does not contain " v{vgPair}" synatax. Thus it can't be processed.
                If dvParent.zwave_MFG_ID = &H1E Then
                    'If dvParent is HSM-100/200, treat PIR as a Z-Wave Sensor Binary instead of a Z-Wave Sensor Multilevel
                    If SensorType = ZW_Constants.ZW_Multilevel_Sensor_Type.General_Purpose Then
                        If ((dvParent.zwave_MFG_Prod_Type = 2) And ((dvParent.zwave_MFG_Prod_ID = 1 Or dvParent.zwave_MFG_Prod_ID = 2))) Then
                            ' Builds a two-entry value list, with entries split by v1s and label
                            ' and value split by v2s: "No Motion" for 0 and "Motion" for
                            ' SWITCHED_ON. Because values is now non-empty, the commit step below
                            ' writes an empty device string and does not write numeric text.
                            dvChild.values = "No Motion" & v2s & "0" & v1s & "Motion" & v2s & SWITCHED_ON.ToString
                            SetDevString(dvChild.hc, dvChild.dc, "", False)
                        End If
                    End If
                End If
            End If

            ' The old value is read before any status update, so the comparison below sees the
            ' previously stored value. That comparison controls both the log entry and do_commit.
            Dim oldvalue As Integer = GetDeviceValue(dvChild.hc, dvChild.dc)

            If oldvalue <> Value Then
                If OKToLog(dvChild) Then WriteMon("Device Update", "Device: " & DeviceName(dvChild) & " value set to " & Value.ToString & " (" & ScaleText & ")", "")
            End If

            'Push changes to BravoBex Device - Update Status array, and put ourselves in value hold mode
            If Value = 0 Then
                ' Only exactly zero maps to HSSTATUS_OFF. Any other value, including a negative
                ' one, takes the Else branch with HSSTATUS_ON.
                UpdateValueStatusArray(dvChild.hc, dvChild.dc, HSSTATUS_OFF, Value, 0, True, False)
            Else
                UpdateValueStatusArray(dvChild.hc, dvChild.dc, HSSTATUS_ON, Value, 0, True, False)
            End If

            'set the HoldTil value in the status array
            UpdateValueStatusArray(dvChild.hc, dvChild.dc, 19, Value, 0, True, True)

            'push changes to BravoBex Device // commit
            If Not (oldvalue = Value) Then
                ' A child with no value list gets the number, a space and ScaleText as its string.
                ' A child with a list gets an empty string. The changed and unchanged branches
                ' differ only in the final SetDevString flag (True on change) and in do_commit.
                do_commit = True
                If String.IsNullOrEmpty(dvChild.values) Then
                    SetDevString(dvChild.hc, dvChild.dc, Format$(Value, "##########.#####") & " " & ScaleText, True)
                Else
                    SetDevString(dvChild.hc, dvChild.dc, "", False)
                End If
            Else
                If String.IsNullOrEmpty(dvChild.values) Then
                    SetDevString(dvChild.hc, dvChild.dc, Format$(Value, "##########.#####") & " " & ScaleText, False)
                Else
                    SetDevString(dvChild.hc, dvChild.dc, "", False)
                End If
                do_commit = False
            End If

        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception in SNLRFB: " & ex.Message, "")
        End Try

    End Sub

    ''' <summary>
    ''' Asks the parent node for its indicator value with Get_Indicator_Real_Local and waits for the
    ''' reply. It then brings each scene-controller button in CIQ.Kids into line with that button's
    ''' bit. A missing CIQ, parent or Kids, or a reply of -1, leaves every device untouched. Only
    ''' buttons whose current status differs are updated, and each such change is committed at once
    ''' with CommitDeviceStatusNow.
    ''' </summary>
    Private Sub Recheck_Cooper_Indicators(ByRef CIQ As clsZwave.clsZWCI_Data)

        If CIQ Is Nothing Then Return

        If CIQ.dvParent Is Nothing Then Return
        If CIQ.Kids Is Nothing Then Return

        Dim Value As Integer

        'Send a Get Indicator command to node
        'Call this to refresh our indicators light status array
        Value = Get_Indicator_Real_Local(CIQ.dvParent.zwave_nodeid, clsZwave.eWaitOrNot.Wait)
        If Value = -1 Then Return

        Dim dv As Scheduler.Classes.DeviceClass = Nothing
        Dim LoopValue As Integer

        If Not CIQ.Kids Is Nothing Then
            If CIQ.Kids.Length > 0 Then
                For Each dv In CIQ.Kids
                    If dv Is Nothing Then Continue For
                    If IsSceneControllerButton(dv) Then
                        ' Buttons numbered zero or below have no bit and are skipped.
                        If dv.zwave_scene_button > 0 Then
                            ' Button n maps to bit n-1, so button 1 gives 1, button 3 gives 4 and
                            ' button 5 gives 16. For example, an indicator Value of 5 (binary 101)
                            ' turns buttons 1 and 3 on and turns buttons 2, 4 and 5 off. The ^
                            ' operator yields a Double, which Option Strict Off lets convert to
                            ' the Integer.
                            LoopValue = 2 ^ (dv.zwave_scene_button - 1)    'Act as a binary mask and from lowest led=Value Value to a max of 1,2,4,8,16 which covers all 5 leds
                            ' A non-zero result from the bitwise And counts as True.
                            If (Value And LoopValue) Then
                                'If indicator is set then toggle the primary button device to on
                                If GetDeviceStatus(dv.hc, dv.dc) <> HSSTATUS_ON Then
                                    UpdateValueStatusArray(dv.hc, dv.dc, HSSTATUS_ON, 100, 0, True, True)
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  E >>>>>>>>>>>>>>>")
                                    CommitDeviceStatusNow()
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH E >>>>>>>>>>>>>>>")
                                End If
                            Else
                                'else toggle the primary button device to off
                                If GetDeviceStatus(dv.hc, dv.dc) <> HSSTATUS_OFF Then
                                    UpdateValueStatusArray(dv.hc, dv.dc, HSSTATUS_OFF, 0, 0, True, True)
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  F >>>>>>>>>>>>>>>")
                                    CommitDeviceStatusNow()
                                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH F >>>>>>>>>>>>>>>")
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the device's generic node type is SWITCH_MULTILEVEL.
    ''' </summary>
    Public Function IsLight(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean

        On Error Resume Next

        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_MULTILEVEL Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sets each Z-Wave device's poll timer to its poll rate. The enumerator is requested before
    ''' the count check. An empty DeviceListSL exits without iterating, and an exception during
    ''' enumeration ends the loop and is logged.
    ''' </summary>
    Public Sub SyncPolling()

        Dim dv As Classes.DeviceClass = Nothing

        Dim DeviceEnum As clsDeviceEnumeration
        DeviceEnum = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")

        'Iterate through our entire devices array
        If Global_Lists.DeviceListSL.Count = 0 Then
            Exit Sub
        End If

        Try

            Do While Not DeviceEnum.Finished

                DV = DeviceEnum.GetNext

                If Not (DV Is Nothing) Then
                    'we are dealing with Z-Wave device

                    'Check Polling only when device state is enabled
                    If ((DV.misc And dvMISC.ZWAVE) <> 0) Then
                        DV.zwave_polltimer = DV.zwave_pollrate
                    End If

                End If

            Loop

        Catch ex As Exception
            WriteMon("Error", "SyncPolling error, " & ex.Message & ", " & ex.Source, "")
        End Try

        Exit Sub

    End Sub


    'Z-Wave passthrough to Lua Scripts

    Public Function SendRaw(ByVal nodeid As Integer, ByVal data As String, ByVal Length As Integer, ByVal wait_here As Boolean) As String

        Dim ozq As New zwque_entry
        Dim Timer As New Stopwatch
        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW_RAW("SEND RAW, nodeid: " & nodeid.ToString & ", Data: " & data)

        ozq.command_type = command_type_values.SEND_RAW_STRING
        ozq.nodeid = nodeid
        ozq.data_string = data
        ozq.data_length = Length
        ozq.wait = wait_here
        ozq.dv = Nothing
        ozq.response_string = ""

        Try
            ' The debug message has its own empty Try, so a failure while building the log text
            ' cannot stop the enqueue below.
            If ((gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT) Then
                fDEBUG_ZW_THREAD("Thread zwQ: " & Threading.Thread.CurrentThread.Name & _
                                " (" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & ozq.command_type.ToString & _
                                " command from SendRaw for node " & ozq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            End If
        Catch ex As Exception

        End Try

        zwCmdQ.Enqueue(ozq)
        Timer.Start()
        Do
            If ozq.completed Then Exit Do
            ' The 10 ms sleep plus ZWave_DoEvents keeps the loop from spinning while it waits for
            ' another party to set completed on the same entry object.
            System.Threading.Thread.Sleep(10)
            ZWave_DoEvents()
        Loop Until (Timer.ElapsedMilliseconds() >= (2 * 60000))
        Timer.Stop()
        Return ozq.response_string

    End Function

    ''' <summary>
    ''' Works like SendRaw but carries a byte payload and Func_ID, and returns response_bytes. That
    ''' field is not preset here, so after a timeout the caller gets whatever the entry holds.
    ''' </summary>
    Public Function SendProtocolRaw(ByVal nodeid As Integer, ByVal data() As Byte, ByVal Length As Integer, ByVal wait_here As Boolean, ByVal Func_ID As Integer) As Byte()

        Dim ozq As New zwque_entry
        Dim Timer As New Stopwatch

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SEND PROTOCOL RAW, nodeid: " & nodeid.ToString)

        ozq.command_type = command_type_values.SEND_PROTOCOL_RAW
        ozq.nodeid = nodeid
        ozq.data_bytes = data
        ozq.data_length = Length
        ozq.wait = wait_here
        ozq.Func_ID = Func_ID
        ozq.dv = Nothing

        Try
            If ((gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT) Then
                fDEBUG_ZW_THREAD("Thread zwQ: " & Threading.Thread.CurrentThread.Name & _
                                " (" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is adding the " & ozq.command_type.ToString & _
                                " command from SendProtocolRaw for node " & ozq.nodeid.ToString & " to the zwCmdQ, which now has " & zwCmdQ.Count.ToString & " entries.")
            End If
        Catch ex As Exception

        End Try

        zwCmdQ.Enqueue(ozq)
        Timer.Start()
        Do
            If ozq.completed Then Exit Do
            System.Threading.Thread.Sleep(10)
            ZWave_DoEvents()
        Loop Until (Timer.ElapsedMilliseconds() >= (2 * 60000))
        Timer.Stop()
        Return ozq.response_bytes

    End Function

    Private Function SendRawLocal(ByVal nodeid As Integer, ByVal data As String, ByVal Length As Integer, ByVal wait_response As Boolean, ByVal Func_Expected As Integer, ByVal MoreMatch() As Byte) As String

        Dim ReportBuf As Byte() = Nothing
        Dim sendbuf As Byte()
        Dim dataout As String = ""

        If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SendRawLocal, nodeid: " & nodeid.ToString)
        If Not gZwaveInitialized Then Return ("zWave is Disabled")

        Dim objZWAPI As ZwaveAPI = Nothing

        sendbuf = Nothing

        gWaitingForResponse = True

        Try

            sendbuf = System.Text.ASCIIEncoding.Default.GetBytes(data)

            Try
                objZWAPI = GetInterfaceZWAPI(nodeid)
            Catch ex As Exception
                objZWAPI = Nothing
            End Try

            If (objZWAPI Is Nothing) Then
                If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SEND RAW DATA) because the requested Z-Wave interface is not operational.")
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SEND RAW DATA) because the requested Z-Wave interface is not operational.", "")
                gWaitingForResponse = False
                Return "ERROR"
            End If

            ' A negative result from API_SendRaw counts as failure, and the method returns before
            ' any wait for a response.
            If (objZWAPI.API_SendRaw(nodeid, sendbuf, Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True) < 0) Then
                gWaitingForResponse = False
                Return "ERROR"
            End If

            'wait for response
            If wait_response Then

                Try
                    If ((gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT) Then
                        fDEBUG_ZW_THREAD("Thread GetBuf: " & Threading.Thread.CurrentThread.Name & " (" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & ") is calling GetReportBuf from SendRawLocal.")
                    End If
                Catch ex As Exception
                End Try

                ' GetReportBuf is called on the ZwaveAPI type, not on objZWAPI, and takes nodeid,
                ' Func_Expected and MoreMatch as its inputs.
                ReportBuf = ZwaveAPI.GetReportBuf(nodeid, Func_Expected, MoreMatch, False)

                If (ReportBuf Is Nothing) Then
                    dataout = "ERROR"
                Else
                    dataout = System.Text.ASCIIEncoding.Default.GetString(ReportBuf)
                End If

            End If

        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            WriteMon("Error", "Sending data to Z-Wave device: " & ex.Message, "")
        End Try

        gWaitingForResponse = False
        Return dataout

    End Function

    ''' <summary>
    ''' Returns a text status. Both node IDs are checked first. If a device exists for the source,
    ''' it must support the Association class, but a source with no device record is let through.
    ''' Return routes are then deleted, an Association Set frame for group and the single
    ''' destination is sent, and routes are assigned. no_queue selects direct local calls instead of
    ''' the queued helpers at every step.
    ''' </summary>
    Public Function Set_Association_Add_SingleNode_Real(ByVal source_id As Integer, ByVal dest_id As Integer, ByVal group As Integer, Optional ByVal no_queue As Boolean = False) As String

        Dim ret As String = ""
        Dim status As String = ""
        Dim ReturnValue As String = ""

        Dim buf() As Byte
        Dim Dest(0) As Byte

        Dim ReportBuf() As Byte = Nothing
        Dim objZWAPI As ZwaveAPI = Nothing

        ' This conversion happens before the Try, so a dest_id outside 0 to 255 raises
        ' OverflowException to the caller and never reaches the InvalidNode message.
        Dest(0) = CType(dest_id, Byte)

        Try

            If ZW_Constants.InvalidNode(source_id) Then
                status = "ERROR - Invalid source node id " & source_id.ToString
                Exit Try
            End If

            If ZW_Constants.InvalidNode(dest_id) Then
                status = "ERROR - Invalid destination node id " & dest_id.ToString
                Exit Try
            End If

            Dim dvSrc As Classes.DeviceClass = Nothing

            Try
                dvSrc = Find_First_Device_Using_ZWave_NodeID(source_id)
            Catch ex As Exception
                dvSrc = Nothing
            End Try

            If Not dvSrc Is Nothing Then
                If Not dvSrc.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.Association) Then
                    status = "ERROR - node " & source_id.ToString & " (" & DeviceName(dvSrc) & ") does not support Associations."
                    Exit Try
                End If
            End If

            If no_queue Then

                Dim success As Boolean = False

                'on your mark...
                objZWAPI = Nothing

                Try
                    objZWAPI = GetInterfaceZWAPI(source_id)
                Catch ex As Exception
                    objZWAPI = Nothing
                End Try

                If (objZWAPI Is Nothing) Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational.")
                    WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational.", "")

                    status = "BravoBex cannot handle a Z-Wave command (SET ASSOCIATION) because the requested Z-Wave interface is not operational."
                    Exit Try

                End If

                ' On the direct path, a failed route deletion is only logged and the association
                ' still goes ahead.
                success = objZWAPI.FUNC_ID_ZW_DELETE_RETURN_ROUTE(source_id)

                If Not success Then
                    If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("Delete Return Route for " & source_id.ToString & " FAILED.")
                End If

            Else
                DeleteReturnRoutes_Queued(source_id)
            End If

            buf = Zensys.ZWave.FrameGenerator.Zw_AssociationSetFrame(CType(group, Byte), Dest)

            If no_queue Then

                ' On the direct path, a False result ends the method with a failure message. On
                ' the queued path, success is judged from ReportBuf below.
                If Not SendRawBytesLocal(ReportBuf, source_id, buf, buf.Length, False, 0, Nothing, ZWSecureTrans.Undefined) Then
                    status = "Association failed. Device may not support associations or could not be contacted."
                    Exit Try
                End If

            Else
                ReportBuf = SendRawBytes(source_id, buf, buf.Length, False, 0, Nothing, ZWSecureTrans.Undefined)
            End If

            If (gDebug And DEBUG_ZWAVE_BIT) = DEBUG_ZWAVE_BIT Then fDEBUG_ZW("SET ASSOCIATION FROM " & source_id.ToString & " TO " & dest_id.ToString & " FOR GROUP " & group.ToString)

            Try
                If ReportBuf Is Nothing Then
                    ret = ""
                Else
                    ret = System.Text.ASCIIEncoding.Default.GetString(ReportBuf)
                End If

                If ret Is Nothing Then ret = ""

                ' An "ERROR" reply returns at once and skips route assignment. Exceptions in this
                ' check are swallowed, and the method then goes on as if the send succeeded.
                If (ret = "ERROR") Then
                    status = "Association failed. Device may not support associations or could not be contacted."
                    Return status
                End If
            Catch ex As Exception

            End Try

            If Not dvSrc Is Nothing Then
                'Some of the sleeping battery operated devices require the HS Z-Wave Series 3 USB dongle to hold
                'messages on its big pending queue for a short time, to deliver them AFTER the device wakes up from sleep.
                '(example: Levitron Table Lamp, master ID=5, slave ID=8)
                'otherwise, you will get failed ACKs back later when the pending queue is purged after a set timeout (21sec), I believe
                If dvSrc.zwave_MFG_ID = &H40 Then
                    wait(3)
                End If
            End If

            ' Route assignment runs after the association frame on both paths and uses the same
            ' no_queue choice.
            AssignRoutesForAllDestNodes(source_id, no_queue, -1)

            status = "Association set successfully"


        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            ReturnValue = "Association failed. " & ex.Message
        End Try

        ' status is set on every validation failure and on success. ReturnValue is only filled by
        ' a general exception, which leaves status empty, so the caller then gets "Association
        ' failed. " followed by the exception message.
        If Not String.IsNullOrEmpty(status) Then
            Return status
        End If

        Return ReturnValue

    End Function

End Class
