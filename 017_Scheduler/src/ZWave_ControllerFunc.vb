' Drives Z-Wave controller replication from the web interface and, once another controller has
' joined, the proprietary application data exchange with that handheld remote controller.
' ReplicationSend_Launch starts a send. Replicate_Finish checks the replication status and vets
' the new node, then either pushes data through Cooper_Remote_SendApplicationData or waits for
' incoming data in Cooper_Remote_ReceiveApplicationData, and finally reloads controller info and
' resynchronises nodes. The send side runs fixed stages whose later messages refer to position
' indexes assigned by earlier ones. Replies are detected by comparing the sync and ACK counters on
' gZwave.zwave1 with "prior" snapshots taken just before each send. Failures set
' REPLICATION_APP_INFO_ERROR and call Reset_Replication_Flags, which clears the shared counters
' and starts a cleanup thread.
Imports System
Imports System.Threading
Imports System.Text
Imports System.Windows.Forms
Imports System.Web

Module ZWave_ControllerFunc
    Friend ZWave_Replication_Abort_Flag As Boolean = False

    ''' <summary>
    ''' Every value is assigned explicitly, so the integer for each operation does not depend on
    ''' declaration order. zzz_Undefined_zzz (15) comes after the last real operation.
    ''' </summary>
    Public Enum ZWave_Controller_Page_Function As Integer
        Import_Sync = 0
        Sync = 1
        Sync_Full = 2
        Add_Node = 3
        Remove_Node = 4
        Reset_Soft = 5
        Reset_Hard_Erase = 6
        Send = 7
        Send_ShiftPrimary = 8
        Learn_Receive = 9
        Sync_Installer_Interfaces = 10
        Sync_One_Installer_Interface = 11
        Optimize_Network = 12
        Optimize_Network_Full = 13
        Optimize_Network_Light = 14
        zzz_Undefined_zzz = 15
    End Enum

    Private ZWave_Controller_OnlyOne As Boolean = False
    ''' <summary>
    ''' Holds the second of the minute at which CheckMessage last returned True. This lets
    ''' CheckMessage fire only once during each second that falls on a 10-second boundary.
    ''' </summary>
    Private ZWave_Controller_LastSecond As Integer

    ''' <summary>
    ''' Builds the HTML and script that a progress page embeds: a hidden iframe named abortframe,
    ''' two hidden forms that post into it, and scroll helpers. Because the forms target the iframe,
    ''' submitting them does not navigate the visible page. SubmitAbort posts
    ''' Abort=Cancel&amp;ZWErase=Abort to /zaf1 and SubmitApprove posts ZWErase=Reset; both forms
    ''' also carry ref_page=zaf1 as a hidden field.
    ''' </summary>
    Private Function GetIFrameCode() As String
        Dim sb As New StringBuilder

        sb.Append("<iframe style=""visibility:hidden"" height=""0"" width=""0"" border=""0"" src=""/zaf1"" name=""abortframe"" id=""zabframe""></iframe>")
        sb.Append("<form method=""post"" name=""abortform"" target=""abortframe"" action=""/zaf1?Abort=Cancel&ZWErase=Abort"">" & vbCrLf)
        sb.Append("<input type=""hidden"" name=""ref_page"" value=""zaf1"">" & vbCrLf)
        sb.Append("</form>" & vbCrLf)

        sb.Append("<form method=""post"" name=""approveform"" target=""abortframe"" action=""/zaf1?ZWErase=Reset"">" & vbCrLf)
        sb.Append("<input type=""hidden"" name=""ref_page"" value=""zaf1"">" & vbCrLf)
        sb.Append("</form>" & vbCrLf)

        sb.Append("<script>" & vbCrLf)
        sb.Append("function SubmitAbort() {" & vbCrLf)
        sb.Append("document.abortform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)
        sb.Append("function SubmitApprove() {" & vbCrLf)
        sb.Append("document.approveform.submit();" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' pageScrollAuto scrolls 200 pixels and re-arms itself every 2000 ms, so a long log page
        ' keeps moving down as output arrives. The timer handle lives in the page-global
        ' scrolldelay, so pageScroll and stopScroll can cancel the same timer.
        sb.Append("function pageScrollAuto() {" & vbCrLf)
        sb.Append("    " & vbTab & "window.scrollBy(0,200);" & vbCrLf)
        sb.Append("    " & vbTab & "scrolldelay = setTimeout('pageScrollAuto()',2000);" & vbCrLf)
        sb.Append("}" & vbCrLf)

        ' pageScroll scrolls by a distance far larger than any page height, which lands at the
        ' bottom, and then stops the auto-scroll timer.
        sb.Append("function pageScroll() {" & vbCrLf)
        sb.Append("    " & vbTab & "window.scrollBy(0, 1000000);" & vbCrLf)
        sb.Append("    " & vbTab & "clearTimeout(scrolldelay);" & vbCrLf)
        sb.Append("}" & vbCrLf)

        sb.Append("function stopScroll() {" & vbCrLf)
        sb.Append("    " & vbTab & "clearTimeout(scrolldelay);" & vbCrLf)
        sb.Append("}" & vbCrLf)

        sb.Append("</script>" & vbCrLf)

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns True at most once per 10-second mark. At 12:00:20 the first call sees 20 Mod 10 = 0
    ''' and a different LastSecond, so it records 20 and returns True. Further calls in that same
    ''' second, and all calls at seconds 21 to 29, return False. If no call lands on another
    ''' 10-second mark before second 20 comes round again, LastSecond still equals 20 and that later
    ''' call also returns False.
    ''' </summary>
    Private Function CheckMessage() As Boolean
        Dim CurSecond As Integer = Now.Second
        If CurSecond Mod 10 = 0 Then
            If Not ZWave_Controller_LastSecond = CurSecond Then
                ZWave_Controller_LastSecond = CurSecond
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Appends Text, wrapped in a font tag when Color is given, plus CrLfs HTML line breaks to bup.
    ''' It then sends everything bup holds to the browser socket and empties bup, so text left there
    ''' by earlier calls such as WriteTermError goes out too. Nothing is appended or sent when Text
    ''' is empty or the socket is missing or closed, and bup keeps its content for a later call.
    ''' Example: CrLfs = 2 appends two &lt;br&gt; lines and one extra CRLF; CrLfs = 0 appends none.
    ''' </summary>
    Friend Sub WriteTerm(ByRef Text As String, ByRef state As StateObject, ByRef bup As StringBuilder, Optional ByVal CrLfs As Integer = 1, Optional ByVal Color As String = "")
        Dim LineIndex As Integer

        If String.IsNullOrEmpty(Text) Then Exit Sub
        If state Is Nothing Then Exit Sub
        If state.workSocket Is Nothing Then Exit Sub
        If Not state.workSocket.Connected Then Exit Sub

        ' A Nothing buffer is replaced through ByRef, so the caller's variable receives the new
        ' builder and can reuse it.
        If bup Is Nothing Then bup = New StringBuilder
        ' Turning Nothing into an empty string lets the Trim calls below run without a separate
        ' null check.
        If String.IsNullOrEmpty(Color) Then Color = ""

        If Not String.IsNullOrEmpty(Color.Trim) Then
            bup.Append(HTML_StartFont(Color) & vbCrLf)
        End If
        bup.Append(Text & vbCrLf)
        If Not String.IsNullOrEmpty(Color.Trim) Then
            bup.Append("</font>" & vbCrLf)
        End If

        If CrLfs > 0 Then
            For LineIndex = 0 To CrLfs - 1
                bup.Append("<br>" & vbCrLf)
            Next
            bup.Append(vbCrLf)
        End If

        gWebServer.tcp_start_send(state, bup.ToString, False)
        ' Setting Length to zero keeps the builder's capacity for reuse. It also ensures the text
        ' just sent is not sent again on the next call.
        bup.Length = 0
    End Sub

    ''' <summary>
    ''' Only appends a red block, framed by blank lines, to bup; it does not send anything. The text
    ''' reaches the browser on the next WriteTerm call that uses the same buffer. Empty or
    ''' whitespace-only text adds nothing.
    ''' </summary>
    Friend Sub WriteTermError(ByVal Text As String, ByRef bup As StringBuilder)
        If String.IsNullOrEmpty(Text) Then Text = ""
        If Not String.IsNullOrEmpty(Text.Trim) Then
            bup.Append("<br>" & vbCrLf & vbCrLf)
            bup.Append("<br>" & vbCrLf & vbCrLf)
            bup.Append(HTML_StartFont("#FF0000") & vbCrLf)
            bup.Append(Text & vbCrLf)
            bup.Append("</font>" & vbCrLf)
            bup.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Starts this controller sending its network to another controller. The status is set to
    ''' REPLICATION_STARTED and LastTransfer to a send before the controller command is issued.
    ''' Replicate_Finish later reads LastTransfer to choose the send side of the application data
    ''' exchange, and Reset_Replication_Flags sets it back to uninitialised.
    ''' </summary>
    Public Sub ReplicationSend_Launch(ByVal MakePrimary As Boolean)

        'A new replication is not started while a prior replication or a controller reset
        'is still being processed; the user is told about it instead.
        If Not ReplicateFinishThread Is Nothing Then
            ' RestartingZWI is consulted only when a ReplicateFinishThread object exists. When no
            ' thread has been created yet, the launch goes ahead whatever the restart state is.
            If ReplicateFinishThread.IsAlive Or gZwave.RestartingZWI Then
                WriteMon("Z-Wave Warning", "Replication not started - processing on a previous replication or controller reset is still taking place.", "")
                Exit Sub
            End If
        End If

        Call fDEBUG_ZW("")
        Call fDEBUG_ZW("ReplicationSend_Launch is setting the replication status to REPLICATION_STARTED")
        Call fDEBUG_ZW("")
        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_STARTED

        gZwave.LastTransfer = clsZwave.transfer_modes.LAST_TRANSFER_SEND

        ' Serial API version 2 uses the new-controller function, while every other version uses
        ' add-node with the controller flag. The add-node path is the only one that carries
        ' MakePrimary.
        If gZwave.zwave1.SerialAPIVersion = 2 Then
            'Serial API v2
            Call gZwave.zwave1.FUNC_ID_ZW_NEW_CONTROLLER(ZW_Constants.new_controller_values.NEW_CTRL_STATE_SEND)
        Else
            'Serial API v1 & v3
            gZwave.zwave1.FUNC_ID_ZW_ADD_NODE_TO_NETWORK__Replication(ZW_Constants.new_node_values.ADD_NODE_CONTROLLER, MakePrimary)
        End If
    End Sub

#Region "Cooper Remote SendApplicationData Procedure"


#Region "Cooper Send/Receive Comm Mode"
    ''' <summary>
    ''' Entry point of the send side once replication has added the remote. It works out the
    ''' remote's protocol generation from the sync messages the remote sends, stores it in
    ''' CooperReplication_ProtocolVer, and hands over to Cooper_Remote_SendApplicationData_Continue.
    ''' When the exchange is disabled it marks the app info stage complete and clears
    ''' Skip_Next_Cooper_Exchange without sending anything.
    ''' </summary>
    Friend Sub Cooper_Remote_SendApplicationData(ByRef state As StateObject)
        ' ******************************************************************
        ' The Cooper remote starts the replication; this code waits for the
        ' sync messages from the remote before the application data is sent.
        ' ******************************************************************

        Call fDEBUG_ZW("PROCEDURE: SendApplicationData - START")

        Dim sbHTML As New StringBuilder

        ' With the exchange switched off, the status still moves to REPLICATION_APP_INFO_COMPLETE,
        ' so it reads as finished rather than staying at an earlier stage.
        If Not Cooper_Controller_Exchange Then
            Call fDEBUG_ZW("Cooper Application Data Exchange is not enabled - exiting(1).")
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
            Skip_Next_Cooper_Exchange = False
            Exit Sub
        End If

        ' Progress text goes only to a live browser connection. state may be Nothing when no page
        ' is watching, and the exchange proceeds the same way in that case.
        If state IsNot Nothing AndAlso state.workSocket.Connected Then
            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
            sbHTML.Append("Waiting for the Cooper remote to acknowledge communication...")
            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
            sbHTML.Length = 0
        End If

        ' Determine whether the remote is a version 1.1.3 or newer device
        ' from the sync messages it sends.
        gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z0_Unknown
        Dim CooperStatus As Boolean = False

        ' Polls every 100 ms. Each new sync makes Cooper_Sync_Received True, and matching the
        ' prior count then consumes it. Starting from the zero counts that Reset_Replication_Flags
        ' leaves, the first sync raises the count to 1 and the loop keeps waiting. The second sync
        ' raises it to 2, and the remote is then taken as the newer protocol.
        Dim Watch As New System.Diagnostics.Stopwatch
        Watch.Start()
        Do
            If Cooper_Sync_Received() Then
                gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_3_or_More
                Cooper_Sync_Count_Match()
                If gZwave.zwave1.CooperReplication_Sync_Count > 1 Then
                    CooperStatus = True
                    Exit Do
                End If
            End If
            ' Older versions do not send more than one sync message within
            ' the 15 second wait period.
            If Watch.Elapsed.TotalSeconds > 15 Then
                gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less
                CooperStatus = True
                Exit Do
            End If
            Call ZWave_DoEvents()
            Thread.Sleep(100)
        Loop

        Watch.Stop()

        ' The version text is shown to the user only. The protocol choice itself is already stored
        ' in CooperReplication_ProtocolVer, which later stages read to pick signature bytes and
        ' pacing.
        If CooperStatus Then
            Call fDEBUG_ZW("OK to send application data to the Cooper remote.  Protocol=" & gZwave.zwave1.CooperReplication_ProtocolVer.ToString)

            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                Dim VerString As String = ""
                Select Case gZwave.zwave1.CooperReplication_ProtocolVer
                    Case ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less
                        VerString = "Version 1.1.2 or Older"
                    Case ZwaveAPI.CooperReplication_VersionEnum.z_1_1_3_or_More
                        VerString = "Version 1.1.3 or Newer"
                    Case Else
                        VerString = HTML_StartFont("#FF0000") & "Version UNKNOWN</font>"
                End Select
                sbHTML.Append("The Cooper remote acknowledged communications - " & VerString)
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            Call Cooper_Remote_SendApplicationData_Continue(state)
        Else
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                sbHTML.Append("The Cooper remote FAILED to acknowledge communications or there was an unexpected result - data NOT sent.")
                sbHTML.Append("</font>" & vbCrLf)
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            Call WriteMon("Z-Wave Warning", "Application Data was not sent to the Cooper Handheld Controller", "")
            Call fDEBUG_ZW("Application Data was not sent to the Cooper Handheld Controller, Prior114=" & gZwave.zwave1.CooperReplication_ProtocolVer.ToString & ", Time=" & Watch.Elapsed.TotalSeconds.ToString & "s, Sync Count=" & gZwave.zwave1.CooperReplication_Sync_Count.ToString)
            ' On failure the status becomes REPLICATION_APP_INFO_ERROR before
            ' Reset_Replication_Flags clears the counters and starts its cleanup thread;
            ' Reset_Replication_Flags leaves that status untouched.
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
            Call fDEBUG_ZW("Reset Replication Flags Call 5")
            Call Reset_Replication_Flags()
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole send sequence: counting plus the start message, then devices, scenes, scene
    ''' devices, events, locations, thermostats and the end message. The order matters. Scene device
    ''' and thermostat messages carry device positions recorded in Device_Refs by the device stage,
    ''' event messages carry positions in Send_Scenes, and location messages use the LocationsUsed
    ''' list the device stage fills. A stage that fails a send has already set the error status and
    ''' reset the flags, so this method only informs the browser and stops.
    ''' </summary>
    Public Sub Cooper_Remote_SendApplicationData_Continue(ByRef state As StateObject)

        Dim sbHTML As New StringBuilder

        If Not Cooper_Controller_Exchange Then
            Call fDEBUG_ZW("Cooper Application Data Exchange is not enabled - exiting(2).")
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
            Skip_Next_Cooper_Exchange = False
            Exit Sub
        End If

        ' The remote is addressed as the last node the controller added. When there is no such
        ' node (0), the method returns without changing the status.
        Dim RemoteNodeID As Integer = gZwave.zwave1.LastNodeIDAdded
        If RemoteNodeID = 0 Then Exit Sub

        Dim MostSignificantByte As Byte
        Dim MostSignificantByte2 As Byte

        ' The two signature bytes are written into both the start message and the end message, and
        ' they depend only on the protocol generation. With the generation still unknown, nothing
        ' is sent and the exchange is failed.
        If gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less Then
            MostSignificantByte = 165
            MostSignificantByte2 = 199
        ElseIf gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_3_or_More Then
            MostSignificantByte = 169
            MostSignificantByte2 = 197
        Else
            Call fDEBUG_ZW("SendApplicationData was called, but the protocol version has not been established.")
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
            Call fDEBUG_ZW("Reset Replication Flags Call 20")
            Call Reset_Replication_Flags()
            Exit Sub
        End If

        Dim nEventsUsed As Integer
        Dim nScenesUsed As Integer
        Dim nDevicesUsed As Integer

        ' Send_Scenes and Send_Events are SortedLists, so their send order, and therefore the
        ' positions the remote receives, follow the keys built in CRSADC_Count_Everything. Devices
        ' are re-ordered later by the device stage.
        Dim Send_Devices As New System.Collections.SortedList
        Dim Send_Scenes As New System.Collections.SortedList
        Dim Send_Events As New System.Collections.SortedList
        Dim Send_Therms As New System.Collections.Generic.List(Of Classes.DeviceClass)
        ' CRSADC_Send_Devices allocates this array. Element i holds the ref of the device sent at
        ' device position i, and later stages search it to turn a ref into a position.
        Dim Device_Refs() As Integer = Nothing
        ' Filled by the device stage only when the remote supports locations and thermostats. The
        ' key order of this SortedList gives each location its position.
        Dim LocationsUsed As New System.Collections.SortedList
        Dim ExitFlag As Boolean = False

        Try
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Counting items to be transmitted...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' The counts come back ByRef, already capped at 231 devices, 32 events and 64 scenes.
            ' Those are the limits the later send loops also stop at.
            Call CRSADC_Count_Everything(ExitFlag, RemoteNodeID, Send_Devices, Send_Therms, Send_Scenes, _
                                         Send_Events, nDevicesUsed, nScenesUsed, nEventsUsed, MostSignificantByte, _
                                         MostSignificantByte2)
            ' ExitFlag is set only after a failed send or a missing ACK, once the stage has
            ' recorded the error. An exception inside a stage is logged by that stage without
            ' setting ExitFlag, so the sequence moves on to the next stage.
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            ' ******************************************************************
            ' Send the devices in the order expected by the controller.
            ' ******************************************************************
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Node Information...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Besides sending devices, this call allocates Device_Refs and fills LocationsUsed,
            ' both of which later stages depend on.
            Call CRSADC_Send_Devices(ExitFlag, RemoteNodeID, Send_Devices, nDevicesUsed, Device_Refs, LocationsUsed)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            ' ******************************************************************
            ' Send the scenes in the order expected by the controller.
            ' ******************************************************************
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Scene Information...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Scenes go out before scene devices and events because both of those refer to a scene
            ' by its position in Send_Scenes.
            Call CRSADC_Send_Scenes(ExitFlag, Send_Scenes, nScenesUsed, RemoteNodeID)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            ' ******************************************************************
            ' Send the scene device information next.
            ' ******************************************************************
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Scene Device Information...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Uses the Device_Refs filled by the device stage. A scene member whose ref is not
            ' found there is not sent.
            Call CRSADC_Send_Scene_Devices(ExitFlag, Send_Scenes, nScenesUsed, RemoteNodeID, Device_Refs)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            ' ******************************************************************
            ' Send the events to the controller.
            ' ******************************************************************
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Event Information...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Only events that run a scene present in Send_Scenes are sent, each pointing at that
            ' scene's position in the list.
            Call CRSADC_Send_Events(ExitFlag, Send_Scenes, nEventsUsed, RemoteNodeID, Send_Events)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            ' ******************************************************************
            ' Send the location names.
            ' ******************************************************************
            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Location Names...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Sends nothing unless the remote answered the location/thermostat query and exactly
            ' 75 location names were assembled.
            Call CRSADC_Send_Locations(ExitFlag, RemoteNodeID, LocationsUsed)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - Transmitting Thermostat Information (If Present)...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' Thermostat messages identify each thermostat by its device position, so this stage
            ' needs Device_Refs from the device stage.
            Call CRSADC_Send_Thermostats(ExitFlag, RemoteNodeID, Device_Refs, Send_Therms)
            If ExitFlag Then
                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
                Exit Sub
            End If

            Thread.Sleep(300)

            ' The array has six elements, but API_SendRaw is given length 5. Only header bytes 0
            ' to 2 and the two signature bytes, the same pair used in the start message, are
            ' transmitted.
            Dim sendData5(5) As Byte

            sendData5(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
            sendData5(1) = 0 '0x00
            sendData5(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
            sendData5(3) = MostSignificantByte
            sendData5(4) = MostSignificantByte2

            Call fDEBUG_ZW("COOPER SEND: Sending FINAL (END) message.")

            If state IsNot Nothing AndAlso state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Send - COMPLETE!")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If

            ' The end message is sent with wait-for-response, but no ACK is awaited afterwards.
            ' Only a non-zero return code fails the exchange at this point.
            Cooper_Ack_Count_Match()
            Dim RetCode3 As Integer = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                                sendData5, 5, _
                                                                ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                                True) 'flagWaitForResponse

            If RetCode3 <> 0 Then
                Call WriteMon("Error", "Sending final message to remote", "")
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                Call fDEBUG_ZW("Reset Replication Flags Call 14")
                Call Reset_Replication_Flags()

                If state IsNot Nothing AndAlso state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                    sbHTML.Append("Cooper Application Data Exchange: Send ABORTED Prematurely on Transmission of END signal - Check the log for details.")
                    sbHTML.Append("</font>" & vbCrLf)
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If

                Exit Sub
            End If

            ' Success path. The status is set to complete before Reset_Replication_Flags runs;
            ' that method clears counters and LastTransfer but leaves m_replicationStatus as set
            ' here.
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE

            Call fDEBUG_ZW("Reset Replication Flags Call 13 (Final Finish)")
            Call Reset_Replication_Flags()

        Catch ex As Exception
            ' An exception caught here is only logged. Status and flags are left as they were,
            ' unlike the ExitFlag failure paths.
            Call WriteMon("Warning", "Error sending application data to remote control(" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sends one capability message for each thermostat whose ref also appears in device_refs. Byte
    ''' 4 numbers the sent thermostats 0, 1, 2 and so on, and byte 5 holds the thermostat's device
    ''' position. Bytes 6 to 12 come from the mode, fan mode and setpoint arrays that
    ''' gZwave.Cooper_Remote_GetThermObjects_Capabilities fills. Nothing is sent unless
    ''' CooperReplication_LocTherm was set by the remote's answer to the query in
    ''' CRSADC_Count_Everything.
    ''' </summary>
    Private Sub CRSADC_Send_Thermostats(ByRef ExitFlag As Boolean, _
                                        ByRef RemoteNodeID As Integer, _
                                        ByRef device_refs() As Integer, _
                                        ByRef Send_Therms As System.Collections.Generic.List(Of Classes.DeviceClass))
        ' ******************************************************************
        ' Transmit the thermostats capabilities to the controller.
        ' ******************************************************************
        Dim Thermostat As Classes.DeviceClass = Nothing
        Dim Found_Dev_UI As Boolean = False
        ' The buffer holds 13 bytes (0 to 12). Bytes 0 to 3 are written once and reused for every
        ' thermostat, and bytes 4 to 12 are overwritten for each one.
        Dim ByteBuffer(12) As Byte
        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 8
        Dim Loc_Index As Byte
        If gZwave.zwave1.CooperReplication_LocTherm And Send_Therms.Count > 0 Then
            Loc_Index = 0
            Try
                Dim RetCode12 As Integer
                For Each Thermostat In Send_Therms
                    If Thermostat Is Nothing Then Continue For
                    Found_Dev_UI = False
                    ' Linear search for the thermostat's ref. The matching position is the index
                    ' the device stage used when it sent that device.
                    For Therm_DevUI_Index As Integer = 0 To device_refs.Length - 1
                        If device_refs(Therm_DevUI_Index) = Thermostat.ref Then
                            ByteBuffer(5) = CByte(Therm_DevUI_Index)
                            Found_Dev_UI = True
                            Exit For
                        End If
                    Next
                    ' A thermostat without a device position gets no message and does not use up a
                    ' number in byte 4.
                    If Not Found_Dev_UI Then
                        fDEBUG_ZW("Thermostat " & DeviceName(Thermostat) & " did not have a corresponding device UI index.")
                    Else
                        Dim byteArrayModes() As Byte = Nothing
                        Dim byteArrayFanModes() As Byte = Nothing
                        Dim byteArraySetpointsSupported() As Byte = Nothing

                        'these structures are filled by executing the subroutine, they are empty before this
                        Call gZwave.Cooper_Remote_GetThermObjects_Capabilities(Thermostat.zwave_nodeid, _
                                                                byteArrayModes, _
                                                                byteArrayFanModes, _
                                                                byteArraySetpointsSupported)

                        ' The three arrays pass through gZwave.Flip before the last two elements
                        ' of each are taken. Which raw bytes end up in the message therefore
                        ' depends on that helper.
                        byteArrayModes = gZwave.Flip(byteArrayModes)
                        byteArrayFanModes = gZwave.Flip(byteArrayFanModes)
                        byteArraySetpointsSupported = gZwave.Flip(byteArraySetpointsSupported)

                        Dim strFromPlugin As String = "Modes="
                        Dim modesIndex As Integer
                        If byteArrayModes IsNot Nothing Then
                            For modesIndex = 0 To byteArrayModes.Length - 1
                                strFromPlugin &= Hex(byteArrayModes(modesIndex)) & "-"
                            Next
                        End If

                        Dim fanModesIndex As Integer
                        strFromPlugin &= " Fan Modes="
                        If byteArrayFanModes IsNot Nothing Then
                            For fanModesIndex = 0 To byteArrayFanModes.Length - 1
                                strFromPlugin &= Hex(byteArrayFanModes(fanModesIndex)) & "-"
                            Next
                        End If

                        Dim setPointIndex As Integer
                        strFromPlugin &= " SetPoints="
                        If byteArraySetpointsSupported IsNot Nothing Then
                            For setPointIndex = 0 To byteArraySetpointsSupported.Length - 1
                                strFromPlugin &= Hex(byteArraySetpointsSupported(setPointIndex)) & "-"
                            Next
                        End If

                        fDEBUG_ZW("Thermostat " & DeviceName(Thermostat) & " supported capabilities from thermostat plug-in: " & strFromPlugin)

                        If (byteArrayModes Is Nothing And byteArrayFanModes Is Nothing And byteArraySetpointsSupported Is Nothing) Then
                            fDEBUG_ZW("******* Thermostat mode configuration data is missing for a thermostat - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                        End If

                        ' A missing array is replaced by two zero bytes, so the indexing below
                        ' always has two elements to read. The warnings record that the remote
                        ' will receive zeros for that thermostat.
                        If byteArrayModes Is Nothing Then
                            WriteMon("Warning", DeviceName(Thermostat) & " is missing thermostat Mode information - zeros will be used, it will not operate properly on the Cooper Aspire remote.", "")
                            fDEBUG_ZW("---ERROR--- " & DeviceName(Thermostat) & " is missing thermostat Mode information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                            ReDim byteArrayModes(1)
                            byteArrayModes(0) = 0
                            byteArrayModes(1) = 0
                        End If

                        If byteArrayFanModes Is Nothing Then
                            WriteMon("Warning", DeviceName(Thermostat) & " is missing thermostat Fan Mode information - zeros will be used, it will not operate properly on the Cooper Aspire remote.", "")
                            fDEBUG_ZW("---ERROR--- " & DeviceName(Thermostat) & " is missing thermostat Fan Mode information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                            ReDim byteArrayFanModes(1)
                            byteArrayFanModes(0) = 0
                            byteArrayFanModes(1) = 0
                        End If

                        If byteArraySetpointsSupported Is Nothing Then
                            WriteMon("Warning", DeviceName(Thermostat) & " is missing thermostat Setpoint information - zeros will be used, it will not operate properly on the Cooper Aspire remote.", "")
                            fDEBUG_ZW("---ERROR--- " & DeviceName(Thermostat) & " is missing thermostat Setpoint information - zeros will be used, it may not operate properly on the Cooper Aspire remote.")
                            ReDim byteArraySetpointsSupported(1)
                            byteArraySetpointsSupported(0) = 0
                            byteArraySetpointsSupported(1) = 0
                        End If

                        ' Byte 6 is a flag: 1 when any fan mode byte is non-zero, otherwise 0. Fan
                        ' modes {0, 3} sum to 3, giving byte 6 = 1; the substituted {0, 0} gives
                        ' 0.
                        Dim fanModeIndex2 As Integer
                        Dim fanModeDetectCooper As Integer = 0
                        For fanModeIndex2 = 0 To byteArrayFanModes.Length - 1
                            fanModeDetectCooper += byteArrayFanModes(fanModeIndex2)
                        Next

                        If fanModeDetectCooper > 0 Then
                            ByteBuffer(6) = 1
                        Else
                            ByteBuffer(6) = 0
                        End If

                        ' Bytes 7 and 8 take the last two mode bytes in order, and a one-element
                        ' array gives that byte followed by zero. Example: modes {&H1F, &H02} give
                        ' byte 7 = &H1F and byte 8 = &H02; {&H05} gives &H05 and 0.
                        If byteArrayModes.Length > 1 Then
                            ByteBuffer(7) = byteArrayModes(byteArrayModes.Length - 2)
                            ByteBuffer(8) = byteArrayModes(byteArrayModes.Length - 1)
                        Else
                            ByteBuffer(7) = byteArrayModes(byteArrayModes.Length - 1)
                            ByteBuffer(8) = 0
                        End If

                        ' Setpoints fill bytes 9 and 10, and fan modes below fill bytes 11 and 12,
                        ' by the same last-two-bytes rule.
                        If byteArraySetpointsSupported.Length > 1 Then
                            ByteBuffer(9) = byteArraySetpointsSupported(byteArraySetpointsSupported.Length - 2)
                            ByteBuffer(10) = byteArraySetpointsSupported(byteArraySetpointsSupported.Length - 1)
                        Else
                            ByteBuffer(9) = byteArraySetpointsSupported(byteArraySetpointsSupported.Length - 1)
                            ByteBuffer(10) = 0
                        End If

                        If byteArrayFanModes.Length > 1 Then
                            ByteBuffer(11) = byteArrayFanModes(byteArrayFanModes.Length - 2)
                            ByteBuffer(12) = byteArrayFanModes(byteArrayFanModes.Length - 1)
                        Else
                            ByteBuffer(11) = byteArrayFanModes(byteArrayFanModes.Length - 1)
                            ByteBuffer(12) = 0
                        End If

                        ' Byte 4 counts only thermostats that are actually transmitted. The list
                        ' is capped at 15 entries when it is built, so CByte cannot overflow.
                        ByteBuffer(4) = Loc_Index
                        Loc_Index = CByte(Loc_Index + 1)

                        Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                        Call fDEBUG_ZW("COOPER SEND: Sending THERM INFO message for: " & DeviceName(Thermostat) & ", Index " & _
                                       ByteBuffer(5).ToString)

                        WriteMon("TRANSFER", "Thermostat: " & DeviceName(Thermostat) & ", NodeID: " & Thermostat.zwave_nodeid.ToString & ", DeviceUI index=" & ByteBuffer(5).ToString, "")

                        ' Snapshots the ACK counter before sending, so Cooper_Ack_or_Sleep counts
                        ' only an ACK that arrives after this message.
                        Cooper_Ack_Count_Match()
                        RetCode12 = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                              ByteBuffer, ByteBuffer.Length, _
                                                              ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                              True) 'flagWaitForResponse

                        ' A failed send or a missing ACK fails the whole exchange: the error
                        ' status is set, the flags are reset, and ExitFlag makes the caller stop
                        ' before the end message.
                        If RetCode12 <> 0 Then
                            Call WriteMon("Error", "Sending replication data (therm info message) to remote", "")
                            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                            Call fDEBUG_ZW("Reset Replication Flags Call 21C")
                            Call Reset_Replication_Flags()
                            ExitFlag = True
                            Exit Sub
                        End If

                        If Not Cooper_Ack_or_Sleep() Then
                            Call WriteMon("Error (ACK)", "Sending replication data (therm info message) to remote", "")
                            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                            Call fDEBUG_ZW("Reset Replication Flags Call 21D")
                            Call Reset_Replication_Flags()
                            ExitFlag = True
                            Exit Sub
                        End If
                    End If
                Next
            Catch ex As Exception
                Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Thermostats=" & Erl.ToString & "): " & ex.Message, "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends the 75 location names, one message each. Byte 4 is the name's position in
    ''' LocationsUsed (key order), and bytes 5 to 20 hold up to 16 ASCII bytes of the name,
    ''' zero-padded. The stage runs only when the location/thermostat capability was confirmed and
    ''' exactly 75 names were assembled; the device stage reaches 75 only when enough fixed
    ''' locations are available to fill the gap.
    ''' </summary>
    Private Sub CRSADC_Send_Locations(ByRef ExitFlag As Boolean, _
                                      ByRef RemoteNodeID As Integer, _
                                      ByRef LocationsUsed As SortedList)
        ' ******************************************************************
        ' Send the location names to the controller.
        ' ******************************************************************
        Dim LocationName As String = ""
        If gZwave.zwave1.CooperReplication_LocTherm And LocationsUsed.Count = 75 Then
            Try
                ' The buffer is 21 bytes: four header bytes, the index in byte 4, and 16 name
                ' bytes in 5 to 20.
                Dim ByteBuffer(20) As Byte
                Dim RetCode13 As Integer
                Dim ByteIndex As Integer
                Dim StringLen As Integer
                Dim StringBuffer As Byte()

                ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
                ByteBuffer(1) = 0 '0x00
                ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
                ByteBuffer(3) = 7

                For LocationNum As Integer = 0 To LocationsUsed.Count - 1
                    LocationName = CStr(LocationsUsed.GetByIndex(LocationNum))
                    ByteBuffer(4) = CByte(LocationNum)
                    ' ASCII encoding turns each character outside 7-bit ASCII into '?', so the
                    ' byte count equals the character count. A 20-character name is cut to its
                    ' first 16 bytes. A 5-character name fills bytes 5 to 9 and leaves 10 to 20 at
                    ' zero.
                    StringBuffer = System.Text.Encoding.ASCII.GetBytes(LocationName)
                    StringLen = StringBuffer.Length
                    If StringLen > 16 Then
                        StringLen = 16
                    End If

                    ' All 16 name bytes are cleared first because the buffer is reused, so a
                    ' longer earlier name cannot show through a shorter one.
                    For ByteIndex = 0 To 15
                        ByteBuffer(5 + ByteIndex) = 0
                    Next

                    For ByteIndex = 0 To StringLen - 1
                        ByteBuffer(5 + ByteIndex) = StringBuffer(ByteIndex)
                    Next

                    Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                    Call fDEBUG_ZW("COOPER SEND: Sending LOCATION message: " & LocationName & ", Index " & _
                                   LocationNum.ToString)

                    Cooper_Ack_Count_Match()
                    RetCode13 = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                         ByteBuffer, ByteBuffer.Length, _
                                                         ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                         True) 'flagWaitForResponse

                    If RetCode13 <> 0 Then
                        Call WriteMon("Error", "Sending replication data (location message) to remote", "")
                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                        Call fDEBUG_ZW("Reset Replication Flags Call 21")
                        Call Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If

                    If Not Cooper_Ack_or_Sleep() Then
                        Call WriteMon("Error (ACK)", "Sending replication data (location message) to remote", "")
                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                        Call fDEBUG_ZW("Reset Replication Flags Call 21B")
                        Call Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If
                Next
            Catch ex As Exception
                Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Locations=" & Erl.ToString & "): " & ex.Message, "")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends one 27-byte message for each queued event that runs a scene in Send_Scenes with an
    ''' AspireScene ID from 1 to 255. Byte 4 numbers the sent events from 0, byte 5 is the scene's
    ''' position in Send_Scenes, and bytes 6 and 7 hold the time of day in minutes. Byte 8 is a day
    ''' code, bytes 9 and 10 are flags, and bytes 11 to 26 hold the event name. num_events counts
    ''' what was sent, and the method returns at 32.
    ''' </summary>
    Private Sub CRSADC_Send_Events(ByRef ExitFlag As Boolean, _
                                   ByRef Send_Scenes As SortedList, _
                                   ByRef num_events As Integer, _
                                   ByRef RemoteNodeID As Integer, _
                                   ByRef Send_Events As SortedList)
        ' ******************************************************************
        ' Send the timed events which run a scene known to the controller.
        ' ******************************************************************

        Dim ThisEvent As ZWaveEvent = Nothing ' the Z-Wave view of an engine event (ZWave_Events.vb)
        Dim ThisEventAction As Scheduler.Classes.EventActionClass = Nothing
        Dim MustSend As Boolean = False
        Dim CandidateScene As clsZWScene = Nothing
        Dim WorkScene As clsZWScene = Nothing
        Dim ThisScene As clsZWScene

        Try
            Dim ByteBuffer(26) As Byte
            Dim EventUIIndex As Integer = 0

            ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
            ByteBuffer(1) = 0    '0x00
            ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
            ByteBuffer(3) = 2
            'Byte 4 is the INDEX of this event in the table
            'Byte 5 is the index of the scene used by this event in the Send_Scenes SortedList

            num_events = 0

            For CoopEventIndex As Integer = 0 To Send_Events.Count - 1

                ThisEvent = CType(Send_Events.GetByIndex(CoopEventIndex), ZWaveEvent)

                If ThisEvent Is Nothing Then
                    Continue For
                End If

                MustSend = False
                ' Scans the actions for a Z-Wave action with subtype 3 whose trimmed text equals a
                ' queued scene's trimmed name. The first such action whose scene is InController
                ' with an ID from 1 to 255 ends the scan with MustSend True and WorkScene set.
                ' Actions whose scene does not qualify leave MustSend False, and the scan
                ' continues.
                For Each ThisEventAction In ThisEvent.actions
                    If ThisEventAction.action_type = Scheduler.Classes.action_type_value.ACTION_ZWAVE And ThisEventAction.zwave_action_subtype = 3 Then
                        'This is a SCENE event
                        If ThisEventAction.zwave_action_string Is Nothing Then ThisEventAction.zwave_action_string = ""
                        If ThisEventAction.zwave_action_string.Trim <> "" Then

                            'Look up the scene by the name in the action
                            MustSend = False
                            WorkScene = Nothing

                            If Send_Scenes.Count > 0 Then
                                For SceneCounter2 As Integer = 0 To Send_Scenes.Count - 1
                                    CandidateScene = CType(Send_Scenes.GetByIndex(SceneCounter2), clsZWScene)
                                    If CandidateScene IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(CandidateScene.SceneName) Then
                                            If ThisEventAction.zwave_action_string.Trim = CandidateScene.SceneName.Trim Then
                                                MustSend = True
                                                WorkScene = CandidateScene
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            If MustSend And WorkScene IsNot Nothing Then
                                If WorkScene.InController And (WorkScene.AspireScene > 0 And WorkScene.AspireScene < 256) Then
                                    MustSend = True
                                    Exit For
                                End If
                                MustSend = False
                            End If
                        End If
                    End If
                Next

                ' Finds WorkScene's position in Send_Scenes using WorkScene.Equals.
                ' CRSADC_Send_Scenes uses the same list index as the scene's byte 4, so the event
                ' points at the scene message the remote already has.
                If MustSend Then
                    If WorkScene IsNot Nothing Then
                        ThisScene = Nothing
                        For EVSceneIndex As Integer = 0 To Send_Scenes.Count - 1
                            CandidateScene = CType(Send_Scenes.GetByIndex(EVSceneIndex), clsZWScene)

                            If CandidateScene Is Nothing Then
                                Continue For
                            End If

                            ThisScene = CandidateScene
                            If ThisScene Is Nothing Then
                                Continue For
                            End If

                            If WorkScene.Equals(ThisScene) Then
                                ByteBuffer(4) = CByte(EventUIIndex)
                                EventUIIndex += 1
                                ByteBuffer(5) = CByte(EVSceneIndex)
                                ' Minutes since midnight are split into a high and a low byte.
                                ' Example: an event at 6:30 PM is 1110 minutes, so byte 6 = 4 and
                                ' byte 7 = 86 (4 × 256 + 86 = 1110).
                                Dim eventTimeAsMinutes As Integer = DateDiff(DateInterval.Minute, CDate("12:00 AM"), CDate(ThisEvent.ev_time))
                                ByteBuffer(6) = CByte(eventTimeAsMinutes >> 8)
                                ByteBuffer(7) = CByte(eventTimeAsMinutes And 255)

                                ' Day code order: the all-days mask is tested first, then
                                ' weekdays, then weekends, then single days Monday (0) to Sunday
                                ' (6). An event set for Monday and Wednesday only passes the
                                ' Monday test and is sent as 0, because the first matching single
                                ' day wins.
                                If (ThisEvent.ev_days And Global_Enums.HSDAY.All_Days) = Global_Enums.HSDAY.All_Days Then
                                    ByteBuffer(8) = &H7
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Weekdays) = Global_Enums.HSDAY.Weekdays Then
                                    ByteBuffer(8) = &H8
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Weekends) = Global_Enums.HSDAY.Weekends Then
                                    ByteBuffer(8) = &H9
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Monday) = Global_Enums.HSDAY.Monday Then
                                    ByteBuffer(8) = &H0
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Tuesday) = Global_Enums.HSDAY.Tuesday Then
                                    ByteBuffer(8) = &H1
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Wednesday) = Global_Enums.HSDAY.Wednesday Then
                                    ByteBuffer(8) = &H2
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Thursday) = Global_Enums.HSDAY.Thursday Then
                                    ByteBuffer(8) = &H3
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Friday) = Global_Enums.HSDAY.Friday Then
                                    ByteBuffer(8) = &H4
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Saturday) = Global_Enums.HSDAY.Saturday Then
                                    ByteBuffer(8) = &H5
                                ElseIf (ThisEvent.ev_days And Global_Enums.HSDAY.Sunday) = Global_Enums.HSDAY.Sunday Then
                                    ByteBuffer(8) = &H6
                                Else
                                    WriteMon("Warning", "Cannot transfer the proper day to Cooper remote, day format not supported in event " & ThisEvent.Name & ", Data=" & Hex(ThisEvent.ev_days) & "H", "")
                                End If

                                ' Byte 9 is always 1. Byte 10 is 0 when bit 5 (value 32) of the
                                ' event's misc field is set, and 1 otherwise.
                                ByteBuffer(9) = 1
                                If (ThisEvent.misc And 32) <> 0 Then ByteBuffer(10) = 0 Else ByteBuffer(10) = 1

                                ' An unnamed event is renamed on the ZWaveEvent object held in
                                ' Send_Events, not only in the message, so the log lines below
                                ' show the same name.
                                If String.IsNullOrEmpty(ThisEvent.Name) Then
                                    ThisEvent.Name = "(No Name)"
                                End If
                                Dim LabelText As String = ThisEvent.Name
                                Dim LabelLen As Integer = LabelText.Length
                                Dim LabelIndex As Integer
                                If LabelLen > 16 Then
                                    LabelLen = 16
                                End If

                                For LabelIndex = 0 To 15
                                    ByteBuffer(11 + LabelIndex) = 0
                                Next
                                For LabelIndex = 0 To LabelLen - 1
                                    ' Asc gives each character's code, which CByte stores in the
                                    ' label. Names are cut to 16 characters, and the rest of bytes
                                    ' 11 to 26 stays zero from the clearing loop above.
                                    ByteBuffer(11 + LabelIndex) = CByte(Asc(LabelText.Substring(LabelIndex, 1)))
                                Next
                                Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                                Call fDEBUG_ZW("COOPER SEND: Sending EVENT message for " & ThisEvent.Name & " which references SceneUI Index of " & EVSceneIndex.ToString)

                                WriteMon("TRANSFER", "Event: " & ThisEvent.Name & ", Using Scene: " & WorkScene.SceneName & _
                                         ", EventUI index=" & ByteBuffer(4).ToString & _
                                         ", SceneUI index=" & ByteBuffer(5).ToString, "")

                                Cooper_Ack_Count_Match()
                                ' Length 27 covers bytes 0 to 26, the whole buffer.
                                Dim RetCode As Integer = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                                                   ByteBuffer, 27, _
                                                                                   ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                                                   True) 'flagWaitForResponse

                                If RetCode <> 0 Then
                                    Call WriteMon("Error", "Sending replication data (event message) to remote", "")
                                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                                    Call fDEBUG_ZW("Reset Replication Flags Call 15")
                                    Call Reset_Replication_Flags()
                                    ExitFlag = True
                                    Exit Sub
                                End If

                                If Not Cooper_Ack_or_Sleep() Then
                                    Call WriteMon("Error (ACK)", "Sending replication data (event message) to remote", "")
                                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                                    Call fDEBUG_ZW("Reset Replication Flags Call 15B")
                                    Call Reset_Replication_Flags()
                                    ExitFlag = True
                                    Exit Sub
                                End If

                                ' At 32 sent events the method returns. This matches the cap that
                                ' CRSADC_Count_Everything applies to the event count in the start
                                ' message.
                                num_events += 1
                                If num_events >= 32 Then
                                    Exit Sub
                                End If

                                ' Leaves the position search after the first match, so each event
                                ' is sent once.
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Events=" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' For every queued scene, sends one 10-byte message per scene member whose ref appears in
    ''' Device_Refs. Byte 4 is the scene's position, byte 5 the device position, and bytes 6 to 9
    ''' either thermostat settings or a 16-bit level. At most the first 32 entries of each scene's
    ''' data array are examined.
    ''' </summary>
    Private Sub CRSADC_Send_Scene_Devices(ByRef ExitFlag As Boolean, _
                                          ByRef Send_Scenes As SortedList, _
                                          ByRef num_scenes As Integer, _
                                          ByRef RemoteNodeID As Integer, _
                                          ByRef Device_Refs() As Integer)
        ' ******************************************************************
        ' Send the scene device information next.
        ' ******************************************************************
        Dim WorkScene As clsZWScene = Nothing
        Dim ThisScene As clsZWScene = Nothing
        Dim SceneData As clsZWSceneData = Nothing
        Dim workDevice As Classes.DeviceClass = Nothing
        Dim NameString As String = ""
        Dim ModeMask As Byte
        Dim FanNibble As Byte
        Dim SceneLevel As Integer

        ' The buffer is 10 bytes (0 to 9). Bytes 4 to 9 are rewritten for every message, so no
        ' value carries over from the previous member.
        Dim ByteBuffer(9) As Byte
        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 4

        Try
            If Send_Scenes.Count > 0 Then
                For CoopSceneIndex As Integer = 0 To Send_Scenes.Count - 1
                    WorkScene = CType(Send_Scenes.GetByIndex(CoopSceneIndex), clsZWScene)

                    If WorkScene Is Nothing Then
                        Continue For
                    End If

                    ThisScene = WorkScene
                    If ThisScene Is Nothing Then
                        Continue For
                    End If

                    If ThisScene.AllSceneData_Array Is Nothing Then Continue For
                    If ThisScene.AllSceneData_Array.Length < 1 Then Continue For

                    ' SceneDevCount is the last index visited, so the cap of 31 limits a scene to
                    ' entries 0 to 31. A member whose device was not sent is skipped quietly.
                    Dim SceneDevCount As Integer = ThisScene.AllSceneData_Array.Length - 1
                    If SceneDevCount > 31 Then SceneDevCount = 31

                    For CoopSceneDeviceIndex As Integer = 0 To SceneDevCount
                        SceneData = ThisScene.AllSceneData_Array(CoopSceneDeviceIndex)
                        If SceneData IsNot Nothing Then
                            'Match the dev ref here and get the device index number.
                            For WriteDevIndex As Integer = 0 To UBound(Device_Refs)
                                If Device_Refs(WriteDevIndex) = SceneData.dvRef Then
                                    ByteBuffer(4) = CByte(CoopSceneIndex)
                                    ByteBuffer(5) = CByte(WriteDevIndex)

                                    ' Thermostat members pack fan mode into the high nibble and
                                    ' mode into the low nibble of byte 6. Example: fan mode 1 and
                                    ' mode 3 give &H10, then &H1F after the OR with 15, then &H13
                                    ' after the AND with (3 Or &HF0 = &HF3). An undefined fan mode
                                    ' gives &H80 before the OR, and an undefined mode leaves the
                                    ' low nibble at &HF.
                                    If SceneData.ThermScene IsNot Nothing Then
                                        'Fan mode in the high nibble, operating mode in the low nibble
                                        If [Enum].IsDefined(GetType(ZwaveAPI.ZW_Therm_Fan_Modes), SceneData.ThermScene.ThermFanMode) Then
                                            FanNibble = CByte(SceneData.ThermScene.ThermFanMode And 15)
                                            ByteBuffer(6) = FanNibble << 4
                                        Else
                                            ByteBuffer(6) = 128
                                        End If
                                        ByteBuffer(6) = CByte(ByteBuffer(6) Or 15)
                                        If [Enum].IsDefined(GetType(ZwaveAPI.ZW_Therm_Modes), SceneData.ThermScene.ThermMode) Then
                                            ModeMask = CByte(SceneData.ThermScene.ThermMode Or 240)
                                            ByteBuffer(6) = ByteBuffer(6) And ModeMask
                                        Else
                                            ByteBuffer(6) = CByte(ByteBuffer(6) Or 15)
                                        End If
                                        If SceneData.ThermScene.ThermScale Then
                                            ByteBuffer(7) = 40
                                        Else
                                            ByteBuffer(7) = 32
                                        End If
                                        ' Bytes 8 and 9 hold the setpoint after CLng rounding,
                                        ' high byte first; a setpoint of 72 gives 0 and 72.
                                        ByteBuffer(8) = CByte(CLng(SceneData.ThermScene.ThermSetpoint) >> 8)
                                        ByteBuffer(9) = CByte(CLng(SceneData.ThermScene.ThermSetpoint) And 255)
                                    Else
                                        ' Other members send their level high byte first in bytes
                                        ' 8 and 9, with bytes 6 and 7 at zero. Level 99 gives 0
                                        ' and 99; level 255 gives 0 and 255.
                                        SceneLevel = SceneData.Level
                                        ByteBuffer(6) = 0
                                        ByteBuffer(7) = 0
                                        ByteBuffer(8) = CByte(SceneLevel >> 8) 'high byte
                                        ByteBuffer(9) = CByte(SceneLevel And 255) 'low byte
                                    End If

                                    ' The device lookup only supplies a readable name for the log.
                                    ' When it fails, the ref is shown instead and sending
                                    ' continues.
                                    workDevice = Nothing
                                    Try
                                        ' DeviceListSL is keyed by "K" followed by the ref; ref
                                        ' 123 is looked up as "K123".
                                        workDevice = CType(DeviceListSL("K" & SceneData.dvRef.ToString), Classes.DeviceClass)
                                    Catch ex As Exception
                                        workDevice = Nothing
                                    End Try

                                    If workDevice IsNot Nothing Then
                                        NameString = DeviceName(workDevice)
                                    Else
                                        NameString = "Ref=" & SceneData.dvRef.ToString
                                    End If

                                    WriteMon("TRANSFER", "Scene Device for Scene: " & _
                                             ThisScene.SceneName & _
                                             ", Device: " & NameString & _
                                             ", DeviceUI index=" & ByteBuffer(5).ToString & _
                                             ", SceneUI index=" & ByteBuffer(4).ToString, "")

                                    Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                                    Call fDEBUG_ZW("COOPER SEND: Sending SCENE DEVICE message for " & ThisScene.SceneName.Trim & _
                                                                   " node " & SceneData.NodeID.ToString & _
                                                                   " (DVRef=" & SceneData.dvRef.ToString & ")" & _
                                                                   " Device Index=" & WriteDevIndex.ToString & _
                                                                   ", SceneUI Index=" & CoopSceneIndex.ToString)

                                    Cooper_Ack_Count_Match()
                                    Dim RetCode14 As Integer = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                                                         ByteBuffer, 10, _
                                                                                         ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                                                         True) 'flagWaitForResponse
                                    If RetCode14 <> 0 Then
                                        Call WriteMon("Error", "Sending replication data (scene device message) to remote", "")
                                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                                        Call fDEBUG_ZW("Reset Replication Flags Call 16")
                                        Call Reset_Replication_Flags()
                                        ExitFlag = True
                                        Exit Sub
                                    End If

                                    If Not Cooper_Ack_or_Sleep() Then
                                        Call WriteMon("Error (ACK)", "Sending replication data (scene device message) to remote", "")
                                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                                        Call fDEBUG_ZW("Reset Replication Flags Call 16B")
                                        Call Reset_Replication_Flags()
                                        ExitFlag = True
                                        Exit Sub
                                    End If

                                    ' Stops at the first matching device position, so each member
                                    ' is sent once per scene.
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Scene_Devices=" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub


    ''' <summary>
    ''' Sends each queued scene, up to 64, as a 23-byte message. Byte 4 is the scene's position in
    ''' Send_Scenes, byte 5 its AspireScene ID, byte 6 zero, and bytes 7 to 22 its trimmed name.
    ''' Scene device and event messages refer to these positions, which come straight from the list
    ''' index.
    ''' </summary>
    Private Sub CRSADC_Send_Scenes(ByRef ExitFlag As Boolean, _
                                   ByRef Send_Scenes As SortedList, _
                                   ByRef num_scenes As Integer, _
                                   ByRef RemoteNodeID As Integer)
        ' ******************************************************************
        ' Send the scenes in the order expected by the controller.
        ' ******************************************************************
        Dim workScene As clsZWScene = Nothing
        Dim ThisScene As clsZWScene = Nothing
        Dim returnsceneindexhash As New System.Collections.SortedList

        ' The buffer is 23 bytes (0 to 22), matching the length passed to API_SendRaw below.
        Dim ByteBuffer(22) As Byte
        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 3

        Try
            Dim RetCode15 As Integer
            Dim LabelIndex As Integer
            Dim TextLen As Integer
            Dim labeltext As String

            num_scenes = 0
            If Send_Scenes.Count > 0 Then
                For CoopSceneIndex As Integer = 0 To Send_Scenes.Count - 1
                    workScene = CType(Send_Scenes.GetByIndex(CoopSceneIndex), clsZWScene)

                    If workScene Is Nothing Then
                        Try
                            Send_Scenes.RemoveAt(CoopSceneIndex)
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If

                    ThisScene = workScene
                    If ThisScene Is Nothing Then
                        Try
                            Send_Scenes.RemoveAt(CoopSceneIndex)
                        Catch ex As Exception

                        End Try
                        Continue For
                    End If

                    ByteBuffer(4) = CByte(CoopSceneIndex)
                    ' CByte needs AspireScene to be in 0 to 255. CRSADC_Count_Everything queues
                    ' only scenes with IDs 1 to 255, so the conversion does not overflow for them.
                    ByteBuffer(5) = CByte(ThisScene.AspireScene)
                    ByteBuffer(6) = 0

                    ' A missing name is replaced on the scene object itself. The event stage,
                    ' which matches actions against SceneName, therefore sees "(Unknown)" too.
                    If ThisScene.SceneName Is Nothing Then
                        ThisScene.SceneName = "(Unknown)"
                    End If

                    If String.IsNullOrEmpty(ThisScene.SceneName) Then
                        ThisScene.SceneName = "(Unknown)"
                    End If

                    ' Trimmed names are cut to 16 characters. Example: "  Evening Lights  "
                    ' becomes "Evening Lights" (14 characters), which fills bytes 7 to 20 and
                    ' leaves 21 and 22 at zero.
                    labeltext = ThisScene.SceneName.Trim
                    TextLen = labeltext.Length
                    If TextLen > 16 Then
                        TextLen = 16
                    End If

                    For LabelIndex = 0 To 15
                        ByteBuffer(7 + LabelIndex) = 0
                    Next

                    For LabelIndex = 0 To TextLen - 1
                        ByteBuffer(7 + LabelIndex) = CByte(Asc(labeltext.Substring(LabelIndex, 1)))
                    Next

                    Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                    Call fDEBUG_ZW("COOPER SEND: Sending SCENE message " & ThisScene.SceneName.Trim & _
                                   " at SceneUI index=" & CoopSceneIndex.ToString)

                    WriteMon("TRANSFER", "Sending Scene: " & ThisScene.SceneName & ", SceneUI index=" & CoopSceneIndex.ToString, "")

                    Cooper_Ack_Count_Match()
                    RetCode15 = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                          ByteBuffer, 23, _
                                                          ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                          True)  'flagWaitForResponse

                    If RetCode15 <> 0 Then
                        Call WriteMon("Error", "Sending replication data (scene message) to remote", "")
                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                        Call fDEBUG_ZW("Reset Replication Flags Call 17")
                        Call Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If

                    If Not Cooper_Ack_or_Sleep() Then
                        Call WriteMon("Error (ACK)", "Sending replication data (scene message) to remote", "")
                        gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                        Call fDEBUG_ZW("Reset Replication Flags Call 17B")
                        Call Reset_Replication_Flags()
                        ExitFlag = True
                        Exit Sub
                    End If

                    Try
                        returnsceneindexhash.Add("K" & CoopSceneIndex.ToString, ThisScene)
                    Catch
                    End Try
                    ' After the 64th scene the loop ends, matching the cap on num_scenes in the
                    ' start message.
                    num_scenes += 1
                    If num_scenes > 63 Then
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Scenes=" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub


    ''' <summary>
    ''' Works in two phases. The first builds DeviceListSort from Send_Devices and sorts it with the
    ''' web user's saved device sort. When the remote supports locations, it also assembles
    ''' LocationsUsed: unique device locations, "Whole House", then fixed locations up to 75 names.
    ''' The second phase sends one 33-byte message per device in sorted order, records each ref in
    ''' device_refs at its position, and stops after 231 devices.
    ''' </summary>
    Private Sub CRSADC_Send_Devices(ByRef ExitFlag As Boolean, _
                                    ByRef RemoteNodeID As Integer, _
                                    ByRef Send_Devices As SortedList, _
                                    ByRef num_devices As Integer, _
                                    ByRef device_refs() As Integer, _
                                    ByRef LocationsUsed As SortedList)
        Dim ThisDevice As Scheduler.Classes.DeviceClass = Nothing
        Dim DeviceCounter As Integer
        Dim LocationName As String = ""
        ' The buffer is 33 bytes (0 to 32), matching the length passed to API_SendRaw.
        Dim ByteBuffer(32) As Byte
        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 1
        Try
            Dim SortField As Global_Enums.pair

            num_devices = 0
            ' DeviceListSort is module-level state shared with other code. Clearing it first means
            ' it holds only the devices of this transfer.
            DeviceListSort.Clear()

            For myCounter As Integer = 0 To Send_Devices.Count - 1
                ThisDevice = CType(Send_Devices.GetByIndex(myCounter), Scheduler.Classes.DeviceClass)
                If ThisDevice IsNot Nothing Then
                    ' SortTime is a "yyyyMMddHHmmssff" string, so text order equals time order.
                    ' Devices whose last change is "unknown" get DateTime.MinValue and sort first
                    ' in an ascending last-change sort.
                    If TimeLastChange(ThisDevice.hc, ThisDevice.dc).Trim.ToLower = "unknown" Then
                        ThisDevice.SortTime = Format(System.DateTime.MinValue, "yyyyMMddHHmmssff")
                    Else
                        ThisDevice.SortTime = Format(CDate(TimeLastChange(ThisDevice.hc, ThisDevice.dc)), "yyyyMMddHHmmssff")
                    End If
                    Try
                        DeviceListSort.Add(ThisDevice)
                    Catch
                    End Try
                End If
            Next

            ' The sort field and order are read from the Display settings saved for
            ' gLastLoggedInUser, and every case below passes True. An empty or unrecognised field
            ' leaves the list in Send_Devices key order, which is node ID order.
            SortField.Name = GetSettingWithFile("", "Display", "DevSortField_" & gLastLoggedInUser, "", "").Trim
            SortField.Value = GetSettingWithFile("", "Display", "DevSortOrder_" & gLastLoggedInUser, "asc", "").Trim
            If SortField.Name <> "" Then
                Select Case LCase(SortField.Name)
                    Case "status"
                        SortCollection(DeviceListSort, "SortString", True, "")
                    ' Location sorting runs two passes, by Name and then by location.
                    Case "location"
                        SortCollection(DeviceListSort, "Name", True, "")
                        SortCollection(DeviceListSort, "location", True, "")
                    Case "location2"
                        ' location2 sorting happens only when bUseLocation2 is set. Otherwise the
                        ' list stays in node order.
                        If bUseLocation2 Then
                            SortCollection(DeviceListSort, "Name", True, "")
                            SortCollection(DeviceListSort, "location2", True, "")
                        End If
                    Case "name"
                        SortCollection(DeviceListSort, "Name", True, "")
                    Case "code"
                        SortCollection(DeviceListSort, "SortCode", True, "")
                    Case "type"
                        SortCollection(DeviceListSort, "dev_type_string", True, "")
                    Case "lastchange"
                        SortCollection(DeviceListSort, "SortTime", True, "")
                    Case Else
                End Select
            End If

            If gZwave.zwave1.CooperReplication_LocTherm Then
                For LocCounter As Integer = 0 To 74
                    gZwave.zwave1.CLocations(LocCounter) = ""
                Next

                ' Device locations are collected in sorted device order and keyed by name, so a
                ' duplicate makes Add throw, is ignored, and is counted once. "whole house" in any
                ' letter case is left out because it is added separately below.
                For Each ThisDevice In DeviceListSort
                    If ThisDevice IsNot Nothing Then
                        LocationName = gZwave.CooperLocationMatch(ThisDevice)
                        If Not String.IsNullOrEmpty(LocationName) Then
                            Try
                                If LocationName.Trim.ToLower <> "whole house" Then
                                    LocationsUsed.Add(LocationName, LocationName)
                                End If
                            Catch
                            End Try
                            ' The check runs after each Add, so collection stops at 74 distinct
                            ' names and leaves one slot for the whole-house entry.
                            If LocationsUsed.Count > 73 Then
                                'The controller holds 75 locations; the last one is reserved for the whole house.
                                WriteMon("Warning", "The number of unique device locations in the system is more than what the Cooper controller will receive - only the first 74 will be used.", "")
                                Exit For
                            End If
                        End If
                    End If
                Next
                Try
                    LocationName = "Whole House"
                    ' Whole House is stored under a key that differs from its text. Lookups by
                    ' location name (ContainsKey, IndexOfKey) do not find it, and a device whose
                    ' matched location is not a key keeps byte 32 = 0.
                    LocationsUsed.Add("0________", LocationName)
                Catch
                End Try
                ' Fills the remaining slots from FixedLocations, starting at index 1 (index 0 is
                ' not added), until 75 names are held. If the fixed list runs out first, the count
                ' stays below 75, no location messages are sent, and devices fall back to
                ' FixedLocations positions.
                If LocationsUsed.Count < 75 Then
                    'Fill the remaining locations from the standard location list.
                    If Not FixedLocations Is Nothing Then
                        If FixedLocations.Length > 0 Then
                            For LocCounter As Integer = 1 To UBound(FixedLocations)
                                If Not LocationsUsed.ContainsKey(FixedLocations(LocCounter)) Then
                                    Try
                                        LocationsUsed.Add(FixedLocations(LocCounter), FixedLocations(LocCounter))
                                    Catch
                                    End Try
                                    If LocationsUsed.Count > 74 Then Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Devices=" & Erl.ToString & "): " & ex.Message, "")
        End Try

        Try
            num_devices = 0

            Dim RetCode16 As Integer
            Dim NameBuf As String
            Dim LabelIndex2 As Integer
            Dim CoopDeviceCapabilitiesAndInfoCodes As Integer

            DeviceCounter = 0

            ' device_refs is sized to every device in the list, even beyond the 231 that can be
            ' sent; positions that are never sent keep 0.
            ReDim device_refs(DeviceListSort.Count - 1)

            For Each ThisDevice In DeviceListSort
                If ThisDevice Is Nothing Then
                    Continue For
                End If

                WriteMon("TRANSFER", "Device: " & DeviceName(ThisDevice) & ", NodeID: " & ThisDevice.zwave_nodeid.ToString & ", DeviceUI index=" & DeviceCounter.ToString, "")

                ' Position and ref are recorded together before sending, so device_refs(i) is the
                ' device sent with byte 4 = i.
                ByteBuffer(4) = CByte(DeviceCounter)
                device_refs(DeviceCounter) = ThisDevice.ref
                DeviceCounter += 1

                ByteBuffer(5) = CByte(ThisDevice.zwave_nodeid)
                ' Names are cut to 16 characters. Bytes 6 to 21 are zeroed first because the
                ' buffer is reused between devices.
                NameBuf = Mid(ThisDevice.Name, 1, 16)
                Dim max_length2 As Integer = NameBuf.Length
                If max_length2 > 16 Then max_length2 = 16
                For LabelIndex2 = 0 To 15
                    ByteBuffer(6 + LabelIndex2) = 0
                Next
                For LabelIndex2 = 0 To max_length2 - 1
                    ByteBuffer(6 + LabelIndex2) = CByte(Asc(NameBuf.Substring(LabelIndex2, 1)))
                Next

                ' Bytes 22 to 24 copy the node's basic, generic and specific types from the
                ' controller's node table. Byte 25 is chosen from the generic type: 37 for a
                ' binary switch, 38 for a multilevel switch, 64 for a thermostat, and 32 for
                ' anything else.
                ByteBuffer(22) = CByte(gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).BasicType)
                ByteBuffer(23) = CByte(gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).GenericType)
                ByteBuffer(24) = CByte(gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).SpecificType)

                If gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_BINARY Then
                    ByteBuffer(25) = 37
                ElseIf gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_SWITCH_MULTILEVEL Then
                    ByteBuffer(25) = 38
                ElseIf gZwave.zwave1.ZWNodes(ThisDevice.zwave_nodeid).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                    ByteBuffer(25) = 64
                Else
                    ByteBuffer(25) = 32
                End If

                ' Capability word values: protection 1, version 2, manufacturer specific 4, switch
                ' all 8, association 16, manufacturer ID 26 adds 64, scene activation 256, node
                ' naming 4096, hidden 8192, non-listening 16384. Example: a listening node with
                ' version, association and node naming gives 2 + 16 + 4096 = 4114, sent as byte 26
                ' = 16 and byte 27 = 18.
                CoopDeviceCapabilitiesAndInfoCodes = 0
                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_PROTECTION) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 1
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_VERSION) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 2
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_MANUFACTURER_SPECIFIC) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 4
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SWITCH_ALL) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 8
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_ASSOCIATION) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 16
                End If

                ' Device made by Cooper
                If ThisDevice.zwave_MFG_ID = 26 Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 64
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_SCENE_ACTIVATION) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 256
                End If

                If gZwave.NodeSupportsClass(ThisDevice, Zensys.ZWave.CommandClasses.Types.COMMAND_CLASS_NODE_NAMING) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 4096
                End If

                If (ThisDevice.misc And dvMISC.HIDDEN) <> 0 Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 8192
                End If

                ' The AND with 49151 (&HBFFF) clears the 16384 bit for listeners. Nothing earlier
                ' sets that bit, so for a listener the word is unchanged.
                If gZwave.IsListener(ThisDevice) Then
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes And 49151
                Else
                    CoopDeviceCapabilitiesAndInfoCodes = CoopDeviceCapabilitiesAndInfoCodes Or 16384
                End If

                ByteBuffer(26) = CByte(CoopDeviceCapabilitiesAndInfoCodes >> 8)
                ByteBuffer(27) = CByte(CoopDeviceCapabilitiesAndInfoCodes And 255)

                ' Bytes 28 to 32 start at zero. Byte 32 then receives the location position when
                ' one is found.
                ByteBuffer(28) = 0
                ByteBuffer(29) = 0
                ByteBuffer(30) = 0
                ByteBuffer(31) = 0
                ByteBuffer(32) = 0
                Call fDEBUG_ZW("Cooper Remote SendData Checking LocTherm flag (" & gZwave.zwave1.CooperReplication_LocTherm.ToString & _
                               ") and Locations Used count(" & LocationsUsed.Count.ToString & ").")
                ' The location position comes from LocationsUsed only when all 75 names will be
                ' sent, so the index matches a location message. Otherwise it is the position in
                ' FixedLocations of the first entry equal to the device's matched location,
                ' compared trimmed and ignoring case.
                If gZwave.zwave1.CooperReplication_LocTherm And LocationsUsed.Count = 75 Then
                    Call fDEBUG_ZW("Cooper Remote SendData using LocationsUsed")
                    LocationName = gZwave.CooperLocationMatch(ThisDevice)
                    If Not String.IsNullOrEmpty(LocationName) Then
                        If LocationsUsed.ContainsKey(LocationName) Then
                            'The location matches one that the controller will accept.
                            ByteBuffer(32) = CByte(LocationsUsed.IndexOfKey(LocationName))
                            Call fDEBUG_ZW("Device " & DeviceName(ThisDevice) & " uses location " & LocationName & " which is index " & ByteBuffer(32).ToString)
                        End If
                    End If
                Else
                    Call fDEBUG_ZW("Cooper Remote SendData using FixedLocations")
                    If Not FixedLocations Is Nothing Then
                        For LocCounter2 As Integer = 0 To UBound(FixedLocations)
                            If String.IsNullOrEmpty(ThisDevice.location) Then ThisDevice.location = ""
                            If String.IsNullOrEmpty(ThisDevice.location2) Then ThisDevice.location2 = ""
                            If FixedLocations(LocCounter2).Trim.ToLower = gZwave.CooperLocationMatch(ThisDevice).Trim.ToLower Then
                                ByteBuffer(32) = CByte(LocCounter2)
                                Exit For
                            End If
                        Next
                    End If
                End If

                Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                Call fDEBUG_ZW("COOPER SEND: Sending DEVICE message for " & DeviceName(ThisDevice) & " at DeviceUI index=" & ByteBuffer(4).ToString)

                Cooper_Ack_Count_Match()
                RetCode16 = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                                      ByteBuffer, 33, _
                                                      ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                                      True)  'flagWaitForResponse

                If RetCode16 <> 0 Then
                    Call WriteMon("Error", "Sending replication data (device message) to remote", "")
                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                    Call fDEBUG_ZW("Reset Replication Flags Call 18")
                    Call Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                If Not Cooper_Ack_or_Sleep() Then
                    Call WriteMon("Error (ACK)", "Sending replication data (device message) to remote", "")
                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                    Call fDEBUG_ZW("Reset Replication Flags Call 18B")
                    Call Reset_Replication_Flags()
                    ExitFlag = True
                    Exit Sub
                End If

                num_devices += 1
                ' After 231 devices the loop stops, the same cap CRSADC_Count_Everything announced
                ' in the start message.
                If num_devices >= 231 Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Send_Devices=" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the three send queues and the thermostat list, caps the counts to what the remote
    ''' accepts, and sends the start message. For the newer protocol it then asks whether the remote
    ''' accepts locations and thermostats. Devices are keyed by node ID, scenes by name plus a GTS()
    ''' suffix, and events by name plus event ref; these keys fix each SortedList's order. Sig1 and
    ''' Sig2 go into bytes 3 and 4 of the start message.
    ''' </summary>
    Private Sub CRSADC_Count_Everything(ByRef ExitFlag As Boolean, _
                           ByRef RemoteNodeID As Integer, _
                           ByRef Send_Devices As SortedList, _
                           ByRef Send_Therms As System.Collections.Generic.List(Of Classes.DeviceClass), _
                           ByRef Send_Scenes As SortedList, _
                           ByRef Send_Events As SortedList, _
                           ByRef num_devices As Integer, _
                           ByRef num_scenes As Integer, _
                           ByRef num_events As Integer, _
                           ByRef Sig1 As Byte, ByRef Sig2 As Byte)

        ' ******************************************************************
        ' Collect the devices, scenes and events to be sent, then send the
        ' initial (start) message with their counts.
        ' ******************************************************************
        Dim ByteBuffer(29) As Byte
        Dim thisDevice As Scheduler.Classes.DeviceClass = Nothing
        Dim NameString As String = ""
        Dim MustSend As Boolean
        Dim CurrentSecond As Integer
        Dim NewSecond As Integer

        Try
            Dim RetCode3 As Integer

            Dim workHasTable2 As clsDeviceEnumeration

            workHasTable2 = CType(DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, ""), clsDeviceEnumeration)

            ' Queues only Z-Wave devices that are neither controllers nor child devices.
            Do Until workHasTable2.Finished
                thisDevice = workHasTable2.GetNext
                If thisDevice Is Nothing Then Continue Do
                If (thisDevice.misc And dvMISC.ZWAVE) = 0 Then Continue Do
                If thisDevice.zwave_nodetype <> ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
                    If (thisDevice.misc And dvMISC.ZWAVE_CHILD) = 0 Then
                        ' The key is "A" plus the node ID padded to three digits, so keys sort
                        ' numerically: node 5 becomes A005 and node 12 becomes A012. A second
                        ' device with the same node ID makes Add throw, which is ignored, so only
                        ' the first device per node is queued. SortCode keeps the key for the
                        ' "code" sort in the device stage.
                        NameString = thisDevice.zwave_nodeid.ToString
                        NameString = NameString.PadLeft(3, "0"c)
                        NameString = "A" & NameString
                        Call fDEBUG_ZW("COOPER SEND: Adding DEVICE " & DeviceName(thisDevice) & " to the queue to be sent, count will be " & (Send_Devices.Count + 1).ToString)
                        thisDevice.SortCode = NameString
                        Try
                            Send_Devices.Add(NameString, thisDevice)
                        Catch
                        End Try

                        If thisDevice.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                            If Not gZwave.IsDanfossRadiator(thisDevice) Then
                                ' Keeps up to 15 thermostats and skips those that gZwave's
                                ' radiator check reports.
                                If Send_Therms.Count < 15 Then
                                    Send_Therms.Add(thisDevice)
                                End If
                            End If
                        End If

                    End If
                End If
            Loop

            ' ******************************************************************
            ' Scenes known to the controller
            ' ******************************************************************
            Dim AspireIDUsed(255) As Boolean
            Dim workScene As clsZWScene = Nothing
            Dim SceneData As clsZWSceneData = Nothing
            Dim ThisScene As clsZWScene = Nothing
            Dim ValidDataCount As Integer

            For IDIndex As Integer = 0 To 255
                AspireIDUsed(IDIndex) = False
            Next

            num_scenes = 0
            ' A scene is queued only if it has a name, InController is set, its ID is 1 to 255,
            ' and at least one data entry is not Nothing. Example: if two scenes both use ID 12,
            ' the first in ZWaveScenesSL order is queued and the second is logged as not
            ' transferred.
            If ZWaveScenesSL.Count <> 0 Then
                For SceneIndex As Integer = 0 To ZWaveScenesSL.Count - 1
                    workScene = CType(ZWaveScenesSL.GetByIndex(SceneIndex), clsZWScene)
                    If workScene IsNot Nothing Then
                        If String.IsNullOrEmpty(workScene.SceneName) Then
                            Call fDEBUG_ZW("COOPER SEND: Scene with ID " & workScene.AspireScene.ToString & "/" & workScene.HomeScene.ToString & " will not be sent: There is no scene name.")
                        ElseIf workScene.InController And (workScene.AspireScene > 0 And workScene.AspireScene < 256) Then
                            If workScene.AllSceneData_Array Is Nothing Then
                                Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " will not be sent: There is no scene data (1).")
                            ElseIf workScene.AllSceneData_Array.Length < 1 Then
                                Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " will not be sent: There is no scene data (2).")
                            Else
                                ValidDataCount = 0
                                For DataIndex As Integer = 0 To workScene.AllSceneData_Array.Length - 1
                                    SceneData = workScene.AllSceneData_Array(DataIndex)
                                    If SceneData IsNot Nothing Then
                                        ValidDataCount += 1
                                    Else
                                        Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " has empty scene data at element " & DataIndex.ToString)
                                    End If
                                Next
                                If ValidDataCount = 0 Then
                                    Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " will not be sent: There is no valid scene data (3).")
                                ElseIf AspireIDUsed(workScene.AspireScene) Then
                                    Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " will not be sent: There is already a scene using ID " & workScene.AspireScene.ToString & " in the queue to be transferred.")
                                    Call WriteMon("Error", "Two Cooper Aspire scenes are using the same scene ID of " & workScene.AspireScene.ToString & " - Scene """ & workScene.SceneName & """ was NOT transferred to the controller.", "")
                                Else
                                    AspireIDUsed(workScene.AspireScene) = True
                                    ThisScene = workScene
                                    ' The key is the name followed by "_" and GTS(). If Add still
                                    ' throws, the scene is logged and not counted.
                                    NameString = ThisScene.SceneName & "_" & GTS()
                                    Call fDEBUG_ZW("COOPER SEND: Adding SCENE " & workScene.SceneName & " to the queue to be sent, count will be " & (num_scenes + 1).ToString)
                                    Try
                                        Send_Scenes.Add(NameString, ThisScene)
                                        num_scenes += 1
                                    Catch addEx As Exception
                                        Call fDEBUG_ZW("COOPER SEND: Scene " & workScene.SceneName & " will not be sent: Exception adding it to the queue for transfer: " & addEx.Message)
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' ******************************************************************
            ' Timed events which run one of these scenes
            ' ******************************************************************
            num_events = 0

            Dim TempEvent As ZWaveEvent = Nothing ' the Z-Wave view of an engine event (ZWave_Events.vb)
            Dim ThisEventAction As Scheduler.Classes.EventActionClass = Nothing
            Dim SceneFound As Boolean = False
            MustSend = False

            Dim myHashTable As clsEventEnumeration = Nothing

            ' Only time-triggered events are considered, and only when one of their actions is a
            ' Z-Wave scene action (subtype 3) naming a scene already in Send_Scenes. That is why
            ' scenes are gathered before events.
            myHashTable = CType(EV_Request(Global_Enums.EventList_Request.Get_Enumerator, Nothing), clsEventEnumeration)

            If myHashTable IsNot Nothing Then
                Do Until myHashTable.Finished
                    ' Each engine event is wrapped in a new ZWaveEvent. The wrapper is what
                    ' Send_Events stores and CRSADC_Send_Events reads.
                    TempEvent = New ZWaveEvent(myHashTable.GetNext)

                    If Not TempEvent Is Nothing Then
                        If TempEvent.ev_abs_time = Scheduler.Classes.trigger_type_values.TYPE_TIME Then
                            If Not TempEvent.actions Is Nothing Then

                                MustSend = False
                                For Each ThisEventAction In TempEvent.actions
                                    If ThisEventAction.action_type = Scheduler.Classes.action_type_value.ACTION_ZWAVE Then
                                        If ThisEventAction.zwave_action_subtype = 3 Then
                                            'This is a SCENE event
                                            If ThisEventAction.zwave_action_string Is Nothing Then ThisEventAction.zwave_action_string = ""
                                            If ThisEventAction.zwave_action_string.Trim <> "" Then
                                                'Look up the scene by the name in the action
                                                SceneFound = False
                                                workScene = Nothing

                                                If Send_Scenes.Count > 0 Then
                                                    For SceneCounter2 As Integer = 0 To Send_Scenes.Count - 1
                                                        ThisScene = CType(Send_Scenes.GetByIndex(SceneCounter2), clsZWScene)
                                                        If ThisScene Is Nothing Then
                                                            Continue For
                                                        End If

                                                        If Not String.IsNullOrEmpty(ThisScene.SceneName) Then
                                                            If ThisEventAction.zwave_action_string.Trim = ThisScene.SceneName.Trim Then
                                                                SceneFound = True
                                                                workScene = ThisScene
                                                                Exit For
                                                            End If
                                                        End If
                                                    Next
                                                End If

                                                If SceneFound And workScene IsNot Nothing Then
                                                    If workScene.InController And (workScene.AspireScene > 0 And workScene.AspireScene < 256) Then
                                                        MustSend = True
                                                    End If
                                                End If

                                            End If
                                        End If
                                    End If
                                Next

                                If MustSend Then
                                    ' The key is the event name, "_" and the event ref, so events
                                    ' sort by name. A duplicate key makes Add throw, which is
                                    ' ignored.
                                    NameString = TempEvent.Name & "_" & TempEvent.evref.ToString
                                    Call fDEBUG_ZW("COOPER SEND: Adding EVENT " & TempEvent.group & " " & TempEvent.Name & " to the queue to be sent, count will be " & (Send_Events.Count + 1).ToString)
                                    Try
                                        Send_Events.Add(NameString, TempEvent)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    End If

                Loop
            End If

            ' The caps here (231 devices, 32 events, 64 scenes) are the same numbers the send
            ' loops stop at. The totals in the start message therefore match what is sent when no
            ' item is skipped.
            If Send_Devices.Count > 231 Then
                num_devices = 231
            Else
                num_devices = Send_Devices.Count
            End If
            WriteMon("Cooper", "Preparing to send " & num_devices.ToString & " devices to the Cooper controller.", "")

            If Send_Events.Count > 32 Then
                num_events = 32
                WriteMon("Warning", "Too many events configured for remote, only 32 are supported, only copying the first 32.", "")
            Else
                num_events = Send_Events.Count
            End If
            WriteMon("Cooper", "Preparing to send " & num_events.ToString & " events to the Cooper controller.", "")

            If Send_Scenes.Count > 64 Then
                num_scenes = 64
                WriteMon("Warning", "Too many scenes configured for remote, only 64 are supported, only copying the first 64.", "")
            Else
                num_scenes = Send_Scenes.Count
            End If
            WriteMon("Cooper", "Preparing to send " & num_scenes.ToString & " scenes to the Cooper controller.", "")

            ' Thermostat properties are fetched through gZwave into Replication_Thermostats. When
            ' none come back, Send_Therms is emptied, so no thermostat capability messages are
            ' sent later.
            If Send_Therms.Count > 0 Then
                Call fDEBUG_ZW("COOPER SEND: There are " & Send_Therms.Count.ToString & " thermostat devices in the system.")
                Call gZwave.Cooper_Remote_GetThermObjects_For_Sending()
                Dim ReturnErr2 As Boolean = False
                If Replication_Thermostats Is Nothing Then
                    Call fDEBUG_ZW("COOPER SEND: Error, Cannot send thermostats - unable to get thermostat properties from the Z-Wave Thermostat Plug-in (1).")
                    ReturnErr2 = True
                Else
                    If Replication_Thermostats.Count < 1 Then
                        Call fDEBUG_ZW("COOPER SEND: Error, Cannot send thermostats - unable to get thermostat properties from the Z-Wave Thermostat Plug-in (2).")
                        ReturnErr2 = True
                    End If
                End If

                If ReturnErr2 Then
                    WriteMon("WARNING", "Cooper Replication: There are Z-Wave thermostat devices in the system, but properties could not be retrieved due to no Z-Wave thermostat plug-in in the system or plug-in version earlier than 1.3.0.11.  Thermostat capabilities messages will NOT be transmitted.", "")
                    Send_Therms.Clear()
                End If
            End If

            If Send_Therms.Count > 0 Then
                Call fDEBUG_ZW("COOPER SEND: Send count is " & num_devices.ToString & " devices (including " & Send_Therms.Count.ToString & " thermostats), " & num_scenes.ToString & " scenes, and " & _
                    num_events.ToString & " events.")
                WriteMon("Cooper", "Preparing to send " & Send_Therms.Count.ToString & " thermostats to the Cooper controller.", "")
            Else
                Call fDEBUG_ZW("COOPER SEND: Send count is " & num_devices.ToString & " devices, " & num_scenes.ToString & " scenes, and " & _
                    num_events.ToString & " events.")
            End If

            ' ******************************************************************
            ' Initial (start) message with the counts of devices, events and scenes.
            ' ******************************************************************
            ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
            ByteBuffer(1) = 0 '0x00
            ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
            ByteBuffer(3) = Sig1
            ByteBuffer(4) = Sig2
            ByteBuffer(5) = 6
            ByteBuffer(6) = CByte(num_devices)
            ByteBuffer(7) = CByte(num_events)
            ByteBuffer(8) = CByte(num_scenes)
            ByteBuffer(9) = 0

            ' Step 4 from 0 to 15 gives LoopCount 0, 4, 8 and 12, so the groups land at bytes
            ' 10-13, 14-17, 18-21 and 22-25.
            For LoopCount As Integer = 0 To 15 Step 4
                ByteBuffer(10 + LoopCount) = 3
                ByteBuffer(11 + LoopCount) = 252
                ByteBuffer(12 + LoopCount) = 0
                ByteBuffer(13 + LoopCount) = 60 '0x3c
            Next

            ByteBuffer(26) = 0
            ByteBuffer(27) = 0
            ByteBuffer(28) = 0
            ByteBuffer(29) = 0

            Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
            Call fDEBUG_ZW("COOPER SEND: Sending initial (start) message.")

            Cooper_Ack_Count_Match()
            RetCode3 = gZwave.zwave1.API_SendRaw(RemoteNodeID, _
                                 ByteBuffer, ByteBuffer.Length, _
                                 ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                                 True) 'flagWaitForResponse

            If RetCode3 <> 0 Then
                Call WriteMon("Error", "Sending replication data (initial message) to remote", "")
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                Call fDEBUG_ZW("Reset Replication Flags Call 19")
                Call Reset_Replication_Flags()
                ExitFlag = True
                Exit Sub
            End If

            If Not Cooper_Ack_or_Sleep() Then
                Call WriteMon("Error (ACK)", "Sending replication data (initial message) to remote", "")
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                Call fDEBUG_ZW("Reset Replication Flags Call 19B")
                Call Reset_Replication_Flags()
                ExitFlag = True
                Exit Sub
            End If

            Dim LocationWatch As New System.Diagnostics.Stopwatch

            ' Only newer remotes are asked. CooperReplication_LocTherm is cleared first so that a
            ' value left from an earlier run cannot enable the location and thermostat stages. The
            ' wait ends once ElapsedMilliseconds passes 4999.
            If gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_3_or_More Then
                'Older controllers do not support location and thermostat info;
                'an ACK within 5 seconds means they are supported.
                Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                Call fDEBUG_ZW("Cooper Replication - Sending LOCATION THERMOSTAT query message.")

                ' Reset the Location/Thermostats flag
                gZwave.zwave1.CooperReplication_LocTherm = False
                Cooper_Ack_Count_Match()
                ' The query goes out through SendRawBytesLocal. Its ACK is detected by the counter
                ' check in the loop below, not by a return value.
                Call Cooper_Remote_Send_LocStat()

                LocationWatch.Start()
                Do
                    Call ZWave_DoEvents()
                    If Cooper_Ack_Received() Then
                        Cooper_Ack_Count_Match()
                        gZwave.zwave1.CooperReplication_LocTherm = True
                        Exit Do
                    End If
                    System.Threading.Thread.Sleep(100)
                    Call ZWave_DoEvents()
                    If LocationWatch.ElapsedMilliseconds > 4999 Then
                        Call fDEBUG_ZW("Cooper Replication - ACK to Location/Thermostat message NOT received in time - FALSE assumed.")
                        Exit Do
                    End If
                Loop
                LocationWatch.Stop()

                ' When locations and thermostats are supported, a reset message follows and must
                ' be acknowledged within 20 seconds. A timeout fails the exchange through ExitFlag
                ' before any device is sent.
                If gZwave.zwave1.CooperReplication_LocTherm Then
                    Call fDEBUG_ZW("\/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ \/ ")
                    Call fDEBUG_ZW("Cooper Replication - Sending RESET message (Locations and Thermostats supported)")
                    Cooper_Ack_Count_Match()
                    Cooper_Remote_Send_Reset()

                    LocationWatch.Reset()
                    LocationWatch.Start()
                    Do
                        Call ZWave_DoEvents()
                        If Cooper_Ack_Received() Then
                            Cooper_Ack_Count_Match()
                            Exit Do
                        End If
                        System.Threading.Thread.Sleep(100)
                        Call ZWave_DoEvents()
                        ' Dividing by 1000 gives a Double that CInt rounds rather than truncates,
                        ' so the value reaches 1 after about half a second. That is when the first
                        ' "still waiting" line is logged, since CurrentSecond starts at 0.
                        NewSecond = CInt(LocationWatch.ElapsedMilliseconds / 1000)
                        If CurrentSecond <> NewSecond Then
                            CurrentSecond = NewSecond
                            If CurrentSecond > 0 Then
                                Call fDEBUG_ZW("Cooper Replication - Still waiting for ACK of controller RESET...")
                            End If
                        End If

                        If LocationWatch.ElapsedMilliseconds > 19999 Then
                            Call fDEBUG_ZW("Cooper Replication - ACK to RESET message NOT received in time.")
                            Call WriteMon("Error (ACK)", "Did not receive ACK after RESET from Cooper remote.", "")
                            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                            Call fDEBUG_ZW("Reset Replication Flags Call 22")
                            Call Reset_Replication_Flags()
                            ExitFlag = True
                            Exit Sub
                        End If
                    Loop
                End If
            End If
        Catch ex As Exception
            Call WriteMon("Warning", "Error sending application data to remote control(CRSADC_Count_Devices=" & Erl.ToString & "): " & ex.Message, "")
        End Try
    End Sub


#End Region

#Region "Cooper Remote Query Node and SCS Utility Commands"
    ''' <summary>
    ''' Sends the 4-byte query (byte 3 = 5) to the last added node through SendRawBytesLocal, which
    ''' returns its outcome in myReply. Only a reply whose text is "ERROR" is reported; a Nothing
    ''' reply is not treated as an error.
    ''' </summary>
    Public Sub Cooper_Remote_Send_LocStat()
        ' ******************************************************************
        ' Send the Loc/Stat query message.
        Dim ByteBuffer(3) As Byte
        Dim destNodeId As Integer = gZwave.zwave1.LastNodeIDAdded
        If destNodeId = 0 Then
            Call fDEBUG_ZW("Cooper Send LocStat: EXITING - Error, No destination node!")
            Exit Sub
        End If

        Call fDEBUG_ZW("--------------> Sending COOPER Loc-Stat")

        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 5

        Dim myReply As Byte() = Nothing
        gZwave.SendRawBytesLocal(myReply, destNodeId, ByteBuffer, ByteBuffer.Length, False, 0, Nothing, clsZwave.ZWSecureTrans.Undefined)
        If myReply IsNot Nothing Then
            If ByteArrayToString(myReply) = "ERROR" Then
                Call fDEBUG_ZW("ERROR Sending LocStat message to Cooper remote")
                Call WriteMon("Error", "Sending LocStat message to Cooper remote", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the 4-byte message with byte 3 = 6 to the last added node and waits for the transmit
    ''' response. A non-zero return is logged, while the caller in CRSADC_Count_Everything judges
    ''' success by the ACK counter.
    ''' </summary>
    Public Sub Cooper_Remote_Send_Reset()
        ' ******************************************************************
        ' Send the Reset message.
        Dim ByteBuffer(3) As Byte
        Dim destNodeId As Integer = gZwave.zwave1.LastNodeIDAdded
        If destNodeId = 0 Then
            Call fDEBUG_ZW("Cooper Send Reset: EXITING - Error, No destination node!")
            Exit Sub
        End If

        Call fDEBUG_ZW("--------------> Sending COOPER RESET")

        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 6

        Dim myReply As Integer = gZwave.zwave1.API_SendRaw(destNodeId, ByteBuffer, ByteBuffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, True) 'flagWaitForResponse
        If myReply <> 0 Then
            Call fDEBUG_ZW("ERROR Sending RESET message to Cooper remote")
            Call WriteMon("Error", "Sending RESET message to Cooper remote", "")
        End If
    End Sub


    ''' <summary>
    ''' Sends a 6-byte sync: the signature bytes &amp;HA9 and &amp;HC5 (169 and 197, the pair the
    ''' send side uses for the newer protocol), then 1. Cooper_Remote_ReceiveApplicationData calls
    ''' it to prompt the remote, and a send failure is only logged.
    ''' </summary>
    Public Sub Cooper_Remote_Send_Sync()
        ' ******************************************************************
        ' Send the Sync message.
        Dim ByteBuffer(5) As Byte
        Dim destNodeId As Integer = gZwave.zwave1.LastNodeIDAdded
        If destNodeId = 0 Then
            Call fDEBUG_ZW("Cooper Send Sync: EXITING - Error, No destination node!")
            Exit Sub
        End If

        Call fDEBUG_ZW("--------------> Sending COOPER SYNC")

        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = &HA9
        ByteBuffer(4) = &HC5
        ByteBuffer(5) = 1

        Dim myReply As Integer = gZwave.zwave1.API_SendRaw(destNodeId, ByteBuffer, ByteBuffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, True) 'flagWaitForResponse
        If myReply <> 0 Then
            Call fDEBUG_ZW("ERROR Sending Sync message to Cooper remote")
            Call WriteMon("Error", "Sending Sync message to Cooper remote", "")
        End If
    End Sub

    ''' <summary>
    ''' These fields are shared between callers of Cooper_Remote_Send_Ack_Threaded and the worker
    ''' thread. The queue is locked on itself, the ManualResetEvent wakes the worker, and the thread
    ''' field lets a worker that has ended be replaced.
    ''' </summary>
    Private Cooper_Send_Ack_Queue As New Queue
    Private Cooper_Send_Ack_MRE As New Threading.ManualResetEvent(False)
    Private Cooper_Send_Ack_Thread As Threading.Thread

    ''' <summary>
    ''' Requests one ACK to the remote without blocking the caller. The queue is cleared before the
    ''' single item is added, so several requests arriving before the worker runs collapse into one
    ''' ACK. A new worker is started only when none exists or the previous one has ended, for
    ''' example after Cooper_Ack_Queue_Clear aborted it.
    ''' </summary>
    Public Sub Cooper_Remote_Send_Ack_Threaded()

        If Cooper_Send_Ack_Queue Is Nothing Then Cooper_Send_Ack_Queue = New Queue
        If Cooper_Send_Ack_MRE Is Nothing Then Cooper_Send_Ack_MRE = New Threading.ManualResetEvent(False)

        SyncLock Cooper_Send_Ack_Queue
            Cooper_Send_Ack_Queue.Clear()
            Cooper_Send_Ack_Queue.Enqueue(CByte(2))
        End SyncLock
        Cooper_Send_Ack_MRE.Set()

        Dim ThreadCreate As Boolean = False

        If Cooper_Send_Ack_Thread IsNot Nothing Then
            If Not Cooper_Send_Ack_Thread.IsAlive Then
                ThreadCreate = True
            End If
        Else
            ThreadCreate = True
        End If

        If Not ThreadCreate Then Exit Sub

        Cooper_Send_Ack_Thread = New Threading.Thread(AddressOf Cooper_Remote_Send_Ack_Proc)
        Cooper_Send_Ack_Thread.Name = "Cooper_Send_Ack_Thread_" & GTS()
        Cooper_Send_Ack_Thread.CurrentCulture = HSCulture
        Cooper_Send_Ack_Thread.Start()

    End Sub

    ''' <summary>
    ''' Aborts the worker and empties the queue. A Nothing or unstarted thread makes Abort throw,
    ''' and that exception is ignored.
    ''' </summary>
    Public Sub Cooper_Ack_Queue_Clear()
        Try
            Cooper_Send_Ack_Thread.Abort()
        Catch ex As Exception
        End Try

        If Cooper_Send_Ack_Queue IsNot Nothing Then Cooper_Send_Ack_Queue.Clear()
    End Sub

    ''' <summary>
    ''' Worker loop: take one item under the lock, send an ACK for it, then reset the event and
    ''' re-check the queue under the lock, waiting only if the queue is empty. Because the reset
    ''' comes before the re-check, an item enqueued after the dequeue is seen either by the count
    ''' check or by the Set that follows its Enqueue. The dequeued value itself is not used. The
    ''' loop ends only through an exception.
    ''' </summary>
    Private Sub Cooper_Remote_Send_Ack_Proc()
        Dim qval As Byte
        Dim HaveItem As Boolean
        Dim mt As Threading.ThreadAbortException
        Try
            Do
                HaveItem = False
                SyncLock Cooper_Send_Ack_Queue
                    If Cooper_Send_Ack_Queue.Count > 0 Then
                        qval = CByte(Cooper_Send_Ack_Queue.Dequeue)
                        HaveItem = True
                    End If
                End SyncLock
                If HaveItem Then Call Cooper_Remote_Send_Ack()
                Cooper_Send_Ack_MRE.Reset()
                SyncLock Cooper_Send_Ack_Queue
                    HaveItem = (Cooper_Send_Ack_Queue.Count = 0)
                End SyncLock
                If HaveItem Then
                    Cooper_Send_Ack_MRE.WaitOne()
                End If
            Loop
        Catch mte As Threading.ThreadAbortException
            ' A ThreadAbortException from Cooper_Ack_Queue_Clear lands here. The runtime raises it
            ' again at the end of the Catch block, which ends the thread.
            mt = mte
        Catch ex As Exception
            WriteMon("Error", "Cooper Send Ack Process exception: " & ex.Message, "")
            Call fDEBUG_ZW("Cooper Send Ack Process exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Waits about 150 ms (15 × 10 ms) pumping Z-Wave events, then sends the 6-byte ACK (169, 197,
    ''' then 2) to the last added node. One immediate retry is made. Two failures in a row set
    ''' REPLICATION_APP_INFO_ERROR, but no flags are reset here.
    ''' </summary>
    Private Sub Cooper_Remote_Send_Ack()
        Dim j As Integer

        ' ******************************************************************
        ' Send the Ack message.
        Dim ByteBuffer(5) As Byte
        Dim destNodeId As Integer = gZwave.zwave1.LastNodeIDAdded

        If destNodeId = 0 Then
            Call fDEBUG_ZW("Cooper Send Ack: EXITING - Error, No destination node!")
            Exit Sub
        End If

        For j = 1 To 15
            ZWave_DoEvents()
            Thread.Sleep(10)
        Next

        Call fDEBUG_ZW("--------------> Sending COOPER ACK")

        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = &HA9
        ByteBuffer(4) = &HC5
        ByteBuffer(5) = 2

        Dim myReply As Integer = gZwave.zwave1.API_SendRaw(destNodeId, ByteBuffer, ByteBuffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, True) 'flagWaitForResponse
        If myReply <> 0 Then
            ' Try resending the same message one time upon failure, then give up and
            ' report the error if it fails twice in a row
            myReply = gZwave.zwave1.API_SendRaw(destNodeId, ByteBuffer, ByteBuffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, True) 'flagWaitForResponse
            If myReply <> 0 Then
                Call fDEBUG_ZW("ERROR Sending ACK message to Cooper remote")
                Call WriteMon("Error", "Sending ACK message to Cooper remote", "")
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Sends the same 4-byte frame as Cooper_Remote_Send_LocStat (byte 3 = 5), but through
    ''' API_SendRaw with wait-for-response. The target is always the last node gZwave.zwave1 added.
    ''' </summary>
    Public Sub Cooper_Remote_Send_Query_Location_and_Thermostat(ByRef ZW As ZwaveAPI)
        Dim ByteBuffer(3) As Byte
        Dim destNodeId As Integer = gZwave.zwave1.LastNodeIDAdded
        Dim FunctionRet2 As Integer

        If destNodeId = 0 Then Exit Sub

        ByteBuffer(0) = ZW_Constants.ZW_Command_Classes_OLD.COMMAND_CLASS_MANUFACTURER_PROPRIETARY '0x91
        ByteBuffer(1) = 0 '0x00
        ByteBuffer(2) = 26 '0x1a - 26 decimal, cooper's manufacturer_id
        ByteBuffer(3) = 5

        FunctionRet2 = gZwave.zwave1.API_SendRaw(destNodeId, _
                             ByteBuffer, ByteBuffer.Length, _
                             ZwaveAPI.transmit_options_values.DEFAULT_OPTION_REPLICATION, _
                             True)  'flagWaitForResponse
        If FunctionRet2 <> 0 Then
            WriteMon("Error", "Sending Sync message to Cooper remote", "")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Paces the send stages. For the older protocol, which sends no ACKs, it waits a fixed 150 ms
    ''' and reports success. Any other protocol value, including unknown, polls every 50 ms for an
    ''' ACK counter above the snapshot taken before the send; on finding one it consumes the ACK
    ''' with a new snapshot and returns True. After more than 5 seconds it returns False, which
    ''' every caller treats as a failed exchange.
    ''' </summary>
    Friend Function Cooper_Ack_or_Sleep() As Boolean

        If gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less Then
            Call fDEBUG_ZW("Cooper Application Data Exchange: Waiting 150ms")
            For ffi As Integer = 1 To 15
                ZWave_DoEvents()
                Thread.Sleep(10)
            Next
            Return True
        End If

        Call fDEBUG_ZW("Cooper Application Data Exchange: Waiting for Ack...")

        Dim AckWait As New System.Diagnostics.Stopwatch
        AckWait.Start()
        Do
            If Cooper_Ack_Received() Then
                Cooper_Ack_Count_Match()
                Call fDEBUG_ZW("Cooper Application Data Exchange: Ack RECEIVED")
                Return True
            End If
            If AckWait.Elapsed.TotalSeconds > 5 Then
                Call fDEBUG_ZW("Cooper Application Data Exchange: ERROR - ACK NOT RECEIVED BEFORE TIMEOUT.")
                Return False
            End If
            ZWave_DoEvents()
            Thread.Sleep(50)
        Loop

    End Function

    ''' <summary>
    ''' A sync counts as received when CooperReplication_Sync_Count has moved past the prior value
    ''' recorded by Cooper_Sync_Count_Match. This module never increments the counters; it only
    ''' zeroes them, in Reset_Replication_Flags and Cooper_Remote_ReceiveApplicationData.
    ''' </summary>
    Friend Function Cooper_Sync_Received() As Boolean
        If gZwave.zwave1.CooperReplication_Sync_Count > gZwave.zwave1.CooperReplication_Sync_Prior Then Return True
        Return False
    End Function

    Friend Function Cooper_Ack_Received() As Boolean
        If gZwave.zwave1.CooperReplication_Ack_Count > gZwave.zwave1.CooperReplication_Ack_Prior Then Return True
        Return False
    End Function

    Friend Sub Cooper_Sync_Count_Match()
        gZwave.zwave1.CooperReplication_Sync_Prior = gZwave.zwave1.CooperReplication_Sync_Count
    End Sub

    ''' <summary>
    ''' Taking the snapshot marks every ACK seen so far as handled. Example: Ack_Count 4 and Prior 3
    ''' means received; after matching, both are 4 and the next check is False until Ack_Count
    ''' reaches 5.
    ''' </summary>
    Friend Sub Cooper_Ack_Count_Match()
        gZwave.zwave1.CooperReplication_Ack_Prior = gZwave.zwave1.CooperReplication_Ack_Count
    End Sub


    ''' <summary>
    ''' Completes a replication. It proceeds only when the status is DONE, LEARNED, RCV_APP_INFO or
    ''' SEND_APP_INFO. It then checks that a newly added listening node is a controller with
    ''' manufacturer ID 26 and runs the send or receive exchange according to LastTransfer.
    ''' Afterwards it reloads controller info, synchronises nodes, loads any received data, sets the
    ''' final status and resets the flags. The node checks only suppress the exchange; the reload
    ''' and sync still run.
    ''' </summary>
    Public Sub Replicate_Finish(ByRef state As StateObject)

        Dim sbHTML As New StringBuilder

        Try

            If gZwave.zwave1.m_replicationStatus <> ZwaveAPI.replication_status_values.REPLICATION_DONE And _
                gZwave.zwave1.m_replicationStatus <> ZwaveAPI.replication_status_values.REPLICATION_LEARNED And _
                gZwave.zwave1.m_replicationStatus <> ZwaveAPI.replication_status_values.REPLICATION_RCV_APP_INFO And _
                gZwave.zwave1.m_replicationStatus <> ZwaveAPI.replication_status_values.REPLICATION_SEND_APP_INFO Then

                ' On a wrong status, only the primary-shift flag and Replicating are cleared
                ' before returning. Reset_Replication_Flags is not called on this path.
                Replicate_Transfer_Primary = False

                Call fDEBUG_ZW("Replicate_Finish_Proc exiting due to improper status: " & gZwave.zwave1.m_replicationStatus.ToString)

                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                        sbHTML.Append("The replication status is " & gZwave.zwave1.m_replicationStatus.ToString & " which is unexpected at this stage of replication or node add/remove.")
                        sbHTML.Append("</font>" & vbCrLf)
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If

                gZwave.Replicating = False
                Exit Sub
            End If

            If Replicate_Transfer_Primary Then
                Call fDEBUG_ZW("Replicate_Finish_Proc - Primary Shift Detected.")
            End If

            Dim AppInfoAbnormality As Boolean = False

            ' The node checks need protocol info, which is requested only for a listening node.
            ' For other nodes, or when the request fails, AppInfoAbnormality stays False and the
            ' exchange goes ahead.
            If gZwave.zwave1.LastNodeIDAdded > 0 Then
                'If the node just added is a listening device, get its protocol info
                If gZwave.zwave1.IsListening(gZwave.zwave1.LastNodeIDAdded) Then
                    If gZwave.zwave1.FUNC_ID_ZW_GET_NODE_PROTOCOL_INFO(gZwave.zwave1.LastNodeIDAdded) Then
                        Dim waitCount As Integer
                        ' Five rounds of 100 ms give the protocol info reply about half a second
                        ' to arrive before ZWNodes is read.
                        For waitCount = 1 To 5
                            ZWave_DoEvents()
                            Thread.Sleep(100)
                        Next

                        'Only a generic controller takes part in the Cooper application data exchange.
                        If gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).GenericType <> ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then

                            Call fDEBUG_ZW(" ")
                            Call fDEBUG_ZW("COOPER REPLICATION - skipping due to node type of replicating node appearing to not be correct: " & gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).GenericType.ToString)
                            Call fDEBUG_ZW(" ")

                            If state IsNot Nothing Then
                                If state.workSocket.Connected Then
                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                                    sbHTML.Append("Skipping Cooper application data exchange due to the node type of the new node appearing to not be correct: " & gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).GenericType.ToString)
                                    sbHTML.Append("</font>" & vbCrLf)
                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                                    sbHTML.Length = 0
                                End If
                            End If

                            ' Setting the app info stage to complete here lets the rest of the
                            ' method finish normally with the exchange skipped.
                            AppInfoAbnormality = True
                            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
                        End If

                        'Only a Cooper controller (manufacturer 26) takes part in the exchange.
                        Try
                            Dim ManufacturerBytes() As Byte = gZwave.Get_Manufacturer_ID_Real(gZwave.zwave1.LastNodeIDAdded, False)
                            If ManufacturerBytes IsNot Nothing Then
                                If ManufacturerBytes.Length > 3 Then
                                    If ManufacturerBytes(0) = 114 Then
                                        ' The ID is read high byte first from bytes 2 and 3 when
                                        ' byte 0 is 114; bytes 2 = 0 and 3 = 26 give 26, which
                                        ' passes. An ID of 0 also passes, and an exception from
                                        ' the lookup is ignored, so only a known, different
                                        ' non-zero ID skips the exchange.
                                        Dim ManufacturerID As Integer = ManufacturerBytes(3) + ManufacturerBytes(2) * 256
                                        If ManufacturerID <> 26 And ManufacturerID > 0 Then
                                            Call fDEBUG_ZW(" ")
                                            Call fDEBUG_ZW("COOPER REPLICATION - skipping due to manufacturer of replicating node appearing to not be correct: " & ManufacturerID.ToString)
                                            Call fDEBUG_ZW(" ")

                                            If state IsNot Nothing Then
                                                If state.workSocket.Connected Then
                                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                                    sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                                                    sbHTML.Append("Skipping Cooper application data exchange due to the manufacturer of the new node appearing to not be correct: " & ManufacturerID.ToString)
                                                    sbHTML.Append("</font>" & vbCrLf)
                                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                                                    sbHTML.Length = 0
                                                End If
                                            End If

                                            AppInfoAbnormality = True
                                            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try

                        Dim hextypes2 As String = ""

                        hextypes2 &= "Basic=" & gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).BasicType.ToString
                        hextypes2 &= ", Generic=" & gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).GenericType.ToString
                        hextypes2 &= ", Specific=" & gZwave.zwave1.ZWNodes(gZwave.zwave1.LastNodeIDAdded).SpecificType.ToString
                        Call fDEBUG_ZW("Node Info: " & hextypes2)
                    End If
                End If
            End If

            If Cooper_Controller_Exchange And Not AppInfoAbnormality Then
                Call fDEBUG_ZW(" ")
                Call fDEBUG_ZW("Replicate_Finish_Proc is STARTING Cooper Application Data Exchange")
                Call fDEBUG_ZW(" ")

                ' ReplicationSend_Launch sets LastTransfer to a send. Any other value, including
                ' uninitialised, is treated as receiving data from the handheld controller.
                If gZwave.LastTransfer = clsZwave.transfer_modes.LAST_TRANSFER_SEND Then

                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append("Starting to send Cooper Application Data to the Controller...")
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If

                    Call Cooper_Remote_SendApplicationData(state)
                Else

                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append("Waiting for the handheld controller to start sending Cooper Application Data...")
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If

                    Call Cooper_Remote_ReceiveApplicationData(state)
                End If
            End If

            If state IsNot Nothing Then
                If state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append("Reloading (importing) node information from the controller...")
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
            End If

            gZwave.zwave1.GetControllerInfo()

            Call fDEBUG_ZW(" ")
            Call fDEBUG_ZW("Replicate_Finish_Proc is waiting after reloading controller info (2).")
            Call fDEBUG_ZW(" ")

            ' Replicating is cleared before node synchronisation starts, and again in the Catch
            ' block, so an exception cannot leave it set.
            Replicate_Transfer_Primary = False
            gZwave.Replicating = False

            If state IsNot Nothing Then
                If state.workSocket.Connected Then
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    sbHTML.Append("Synchronizing node information with BravoBex and creating new device(s) as necessary...")
                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                    sbHTML.Length = 0
                End If
            End If

            ZWave_Devices.SyncNodes_Start(True, state, False)

            If Cooper_Controller_Exchange And Not AppInfoAbnormality Then

                Call fDEBUG_ZW(" ")
                Call fDEBUG_ZW("Cooper Controller Exchange TRUE")
                Call fDEBUG_ZW(" ")

                ' When the last transfer was received from the remote, load the received data.
                If gZwave.LastTransfer = clsZwave.transfer_modes.LAST_TRANSFER_RECEIVE Then
                    Call fDEBUG_ZW(" ")
                    Call fDEBUG_ZW("Last Replication was RECEIVE - calling Load Cooper Data")
                    Call fDEBUG_ZW(" ")

                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append("Loading the Application Data received from the Cooper controller...")
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If

                    gZwave.Cooper_Remote_LoadReplicationData()
                End If
            End If

            ' The final status depends only on whether the exchange is enabled: COMPLETE when it
            ' is on, DONE when it is off. This replaces whatever status the exchange itself left.
            If Cooper_Controller_Exchange Then
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE

                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append("Finished with Replication and Application Data Exchange process.")
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If
            Else
                gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE

                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append("Finished with Replication process.")
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If
            End If

            Call fDEBUG_ZW("Reset Replication Flags Call 6")
            Call Reset_Replication_Flags()

            gZwave.SyncNodesStatus = "Done"

        Catch ex As Exception
            WriteMon("Z-Wave Error", "Exception in Replication Finish Proc: " & ex.Message, "")
            Replicate_Transfer_Primary = False
            gZwave.Replicating = False
        End Try

    End Sub

    ''' <summary>
    ''' Finishes adding or removing a node. It queues a controller info reload, clears Replicating,
    ''' starts node synchronisation (the same call either way; only the progress text differs), sets
    ''' REPLICATION_DONE and resets the replication flags. Each browser write is wrapped in its own
    ''' Try, so a socket error cannot stop the steps that follow.
    ''' </summary>
    Public Sub Add_Remove_Node_Finish(ByRef state As StateObject, ByVal Added As Boolean)
        Dim sbHTML As New StringBuilder

        Try

            Try
                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append("Reloading (importing) node information from the controller...")
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If
            Catch
            End Try

            gZwave.GetControllerInfoQueued()
            gZwave.Replicating = False

            If Added Then

                Try
                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append("Synchronizing node information with BravoBex and creating new device(s) as necessary...")
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If
                Catch
                End Try

                ZWave_Devices.SyncNodes_Start(True, state, False)

            Else
                ZWave_Devices.SyncNodes_Start(True, state, False)

            End If

            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_DONE

            Try
                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append("Finished with Replication process.")
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If
            Catch
            End Try

            Call fDEBUG_ZW("Reset Replication Flags Call X")
            Call Reset_Replication_Flags()
            gZwave.SyncNodesStatus = "Done"
        Catch ex As Exception
            ' On an exception the two flags are cleared directly; the status update and
            ' Reset_Replication_Flags are skipped.
            Replicate_Transfer_Primary = False
            gZwave.Replicating = False
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the handheld controller to start and then finish sending its application data. For
    ''' up to 30 seconds it looks for a start message of either format, sending a sync at once and
    ''' then every 2 seconds to prompt the remote. After a start arrives it waits while
    ''' CooperReplication_Started stays True, restarting a 30-second inactivity timer whenever
    ''' CooperReplication_Awake is raised. The outcome only sets the status; Replicate_Finish loads
    ''' the received data later.
    ''' </summary>
    Friend Sub Cooper_Remote_ReceiveApplicationData(ByRef state As StateObject)

        Dim sbHTML As New StringBuilder

        ' Zeroing the counters and their priors means the first sync or ACK that arrives in this
        ' run is seen as new.
        gZwave.zwave1.CooperReplication_Sync_Count = 0
        gZwave.zwave1.CooperReplication_Sync_Prior = 0
        gZwave.zwave1.CooperReplication_Ack_Count = 0
        gZwave.zwave1.CooperReplication_Ack_Prior = 0

        Call fDEBUG_ZW("PROCEDURE: Cooper_Remote_ReceiveApplicationData")

        If Not Cooper_Controller_Exchange Then
            Call fDEBUG_ZW("Cooper Application Data Exchange is not enabled - exiting RECEIVE (1).")
            gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
            Skip_Next_Cooper_Exchange = False
            Exit Sub
        End If

        Dim CooperStatus As Boolean = True

        ' The protocol version is determined from the START message the remote sends.
        gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z0_Unknown

        If state IsNot Nothing Then
            If state.workSocket.Connected Then
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                sbHTML.Append("Cooper Application Data Exchange: Receive - Waiting for START message from the Cooper controller...")
                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                sbHTML.Length = 0
            End If
        End If

        Try

            Dim Watch2 As New System.Diagnostics.Stopwatch
            Dim Watch As New System.Diagnostics.Stopwatch
            Dim LimitedElapsed As TimeSpan

            Watch2.Start()

            Try
                Do
                    Try
                        ' An old-format start recorded within the last 20 seconds counts even if
                        ' it arrived before this method began, for example one logged 8 seconds
                        ' earlier.
                        LimitedElapsed = Now.Subtract(gZwave.zwave1.CooperReplication_OldStartReceivedTime)
                        If LimitedElapsed.TotalSeconds < 20 Then
                            Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - OLD format START message received " & LimitedElapsed.TotalSeconds.ToString & "s ago.")
                            gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less
                            CooperStatus = True
                            Exit Do
                        End If
                        Call fDEBUG_ZW("Last Cooper OLD Start signal received: " & gZwave.zwave1.CooperReplication_OldStartReceivedTime.ToString)
                    Catch

                    End Try

                    ' The new-format flag is checked before the old-format flag, so the newer
                    ' protocol wins when both are set.
                    If gZwave.zwave1.CooperReplication_NewStartReceived Then
                        Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - NEW format START message received.")
                        gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_3_or_More
                        CooperStatus = True
                        Exit Do
                    End If

                    If gZwave.zwave1.CooperReplication_OldStartReceived Then
                        Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - OLD format START message received.")
                        gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z_1_1_2_or_Less
                        CooperStatus = True
                        Exit Do
                    End If

                    ' Watch is not running on the first pass, so a sync goes out immediately.
                    ' After that one is sent each time more than 2000 ms have passed, which with
                    ' the 100 ms sleep is roughly every 2.1 seconds.
                    If Watch.IsRunning Then
                        If Watch.ElapsedMilliseconds > 2000 Then
                            Watch.Stop()
                            Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - Sending Sync message.")
                            If state IsNot Nothing Then
                                If state.workSocket.Connected Then
                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                    sbHTML.Append("Cooper Application Data Exchange: Receive - Sending SYNC Message...")
                                    sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                    gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                                    sbHTML.Length = 0
                                End If
                            End If
                            Cooper_Remote_Send_Sync()
                            Watch.Reset()
                            Watch.Start()
                        End If
                    Else
                        Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - Sending Sync message.")
                        If state IsNot Nothing Then
                            If state.workSocket.Connected Then
                                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                sbHTML.Append("Cooper Application Data Exchange: Receive - Sending SYNC Message...")
                                sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                                gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                                sbHTML.Length = 0
                            End If
                        End If
                        Cooper_Remote_Send_Sync()
                        Watch.Reset()
                        Watch.Start()
                    End If

                    Call ZWave_DoEvents()
                    Thread.Sleep(100)

                    LimitedElapsed = Watch2.Elapsed
                    ' The total wait is checked after each 100 ms sleep. More than 29 seconds ends
                    ' the wait without a start message, and the exchange fails.
                    If LimitedElapsed.TotalSeconds > 29 Then
                        CooperStatus = False
                        Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - NEW format START message was NOT received in 30 seconds.")
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                WriteMon("Error", "Exception sending Sync signal to Cooper handheld controller: " & ex.Message, "")

                Call fDEBUG_ZW("Exception sending Sync signal to Cooper handheld controller: " & ex.Message)
            End Try

            WriteMon("TRANSFER", "Receiving from the Cooper remote - waiting for FINISH message.", "")
            Call fDEBUG_ZW("Receiving from the Cooper remote - waiting for FINISH message.")

            If CooperStatus Then
                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append("Cooper Application Data Exchange: Receive - START message received, receiving data until FINISH received...")
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If

                Watch2.Reset()
                Watch2.Start()

                ' If a start was detected but CooperReplication_Started is already False, the
                ' exchange is failed. The wait loop below still runs once, because its condition
                ' is tested at the end.
                If gZwave.zwave1.CooperReplication_Started Then
                    Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - WAITING for receive to finish, protocol is " & gZwave.zwave1.CooperReplication_ProtocolVer.ToString)
                Else
                    Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - ERROR - CooperReplication_Started is FALSE")
                    CooperStatus = False
                End If

                Do

                    Thread.Sleep(100)
                    Call ZWave_DoEvents()

                    ' Consuming Awake and restarting the timer means the 30-second limit applies
                    ' to silence, not to the total transfer time.
                    If gZwave.zwave1.CooperReplication_Awake Then
                        gZwave.zwave1.CooperReplication_Awake = False
                        Watch2.Reset()
                        Watch2.Start()
                    End If
                    LimitedElapsed = Watch2.Elapsed
                    If LimitedElapsed.TotalSeconds > 29 Then
                        CooperStatus = False
                        Call fDEBUG_ZW("Cooper_Remote_ReceiveApplicationData - RECEIVE has been inactive for 30 seconds - aborting.")
                        Exit Do
                    End If

                Loop While gZwave.zwave1.CooperReplication_Started

                Call fDEBUG_ZW("CooperReplication_Old/NewStartReceived-1: ????/FALSE")
                ' Only the new-format flag is cleared here. The old-format flag stays set until
                ' Reset_Replication_Flags runs.
                gZwave.zwave1.CooperReplication_NewStartReceived = False

            Else
                If state IsNot Nothing Then
                    If state.workSocket.Connected Then
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                        sbHTML.Append("Cooper Application Data Exchange: Receive - START message was not received after 30 seconds - ABORTING Cooper Data Exchange.")
                        sbHTML.Append("</font>" & vbCrLf)
                        sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                        gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                        sbHTML.Length = 0
                    End If
                End If

                Call fDEBUG_ZW("CooperStatus is FALSE in ReceiveApplicationData")
            End If

            ' Cooper_Controller_Exchange was True on entry, otherwise the method would have
            ' returned, so the Else branch runs only if it was switched off during the wait.
            If Cooper_Controller_Exchange Then
                If CooperStatus Then
                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append("Cooper Application Data Exchange: Receive - FINISHED receiving Cooper Application Data Successfully.")
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If
                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_COMPLETE
                Else
                    If state IsNot Nothing Then
                        If state.workSocket.Connected Then
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            sbHTML.Append(HTML_StartFont("#FF0000") & vbCrLf)
                            sbHTML.Append("Cooper Application Data Exchange: Receive - FAILED to receive Cooper Application Data successfully.")
                            sbHTML.Append("</font>" & vbCrLf)
                            sbHTML.Append("<br>" & vbCrLf & vbCrLf)
                            gWebServer.tcp_start_send(state, sbHTML.ToString, False)
                            sbHTML.Length = 0
                        End If
                    End If
                    gZwave.zwave1.m_replicationStatus = ZwaveAPI.replication_status_values.REPLICATION_APP_INFO_ERROR
                End If
            Else
                Skip_Next_Cooper_Exchange = False
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception receiving Cooper application data: " & ex.Message, "")
            Call fDEBUG_ZW("ERROR: Exception in ReceiveApplicationData: " & ex.Message)
        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Accepts an installer-library controller without further checks. Otherwise the API's node ID
    ''' must be valid, and that node must exist as a generic or static controller. The node table
    ''' consulted is gZwave.zwave1's, whichever instance is passed in.
    ''' </summary>
    Friend Function ValidZWAPI(ByRef zwapi As ZwaveAPI) As Boolean
        If zwapi Is Nothing Then Return False
        If zwapi.LibType = ZW_Constants.ZW_Controller_Types.ZW_LIB_INSTALLER Then
            Return True
        End If
        If ZW_Constants.InvalidNode(zwapi.NodeID) Then Return False
        If (gZwave.zwave1.ZWNodes(zwapi.NodeID).Exists = True) And (gZwave.zwave1.ZWNodes(zwapi.NodeID).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Or _
                    gZwave.zwave1.ZWNodes(zwapi.NodeID).GenericType = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Clears the per-exchange state at once, so the next exchange starts with zero counters, no
    ''' start flags and an uninitialised LastTransfer. It launches
    ''' Reset_Replication_Flags_KillThread unless that thread is already running.
    ''' m_replicationStatus is left as the caller set it, and the protocol version is cleared only
    ''' later by the cleanup thread.
    ''' </summary>
    Friend Sub Reset_Replication_Flags()

        Call fDEBUG_ZW("PROCEDURE: Reset Replication Flags")

        If ReplicateKillThread Is Nothing OrElse Not ReplicateKillThread.IsAlive Then
            ReplicateKillThread = New Threading.Thread(AddressOf Reset_Replication_Flags_KillThread)
            ReplicateKillThread.CurrentCulture = HSCulture
            ReplicateKillThread.Start()
        End If

        gZwave.zwave1.CooperReplication_Started = False
        gZwave.zwave1.CooperReplication_LocStat = False
        gZwave.zwave1.CooperReplication_Version = 0

        gZwave.zwave1.CooperReplication_Sync_Count = 0
        gZwave.zwave1.CooperReplication_Sync_Prior = 0
        gZwave.zwave1.CooperReplication_Ack_Count = 0
        gZwave.zwave1.CooperReplication_Ack_Prior = 0
        Call fDEBUG_ZW("CooperReplication_Old/NewStartReceived-2: FALSE/FALSE")
        gZwave.zwave1.CooperReplication_NewStartReceived = False
        gZwave.zwave1.CooperReplication_OldStartReceived = False
        Replicate_Transfer_Primary = False
        Skip_Next_Cooper_Exchange = False
        gZwave.LastTransfer = clsZwave.transfer_modes.LAST_TRANSFER_UNINITIALIZED

    End Sub

    ''' <summary>
    ''' Waits, pumping events every 100 ms, until ReplicateFinishThread ends or about 240 seconds
    ''' pass; the loop continues while elapsed time is at most 239 seconds. Only then is the
    ''' protocol version cleared, so a send sequence still running on that thread keeps its
    ''' negotiated pacing in Cooper_Ack_or_Sleep. A thread still alive after the wait is aborted,
    ''' and polling and Replicating are restored last.
    ''' </summary>
    Private Sub Reset_Replication_Flags_KillThread()

        Dim waitTimer As New Stopwatch
        Dim tSpan As TimeSpan

        waitTimer.Start()

        Do
            ZWave_DoEvents()
            System.Threading.Thread.Sleep(100)
            If Not ReplicateFinishThread Is Nothing Then
                If Not ReplicateFinishThread.IsAlive Then Exit Do
            Else
                Exit Do
            End If
            tSpan = waitTimer.Elapsed
        Loop While tSpan.TotalSeconds <= 239

        waitTimer.Stop()

        gZwave.zwave1.CooperReplication_ProtocolVer = ZwaveAPI.CooperReplication_VersionEnum.z0_Unknown

        If Not ReplicateFinishThread Is Nothing Then
            If ReplicateFinishThread.IsAlive Then
                Call fDEBUG_ZW("ABORTING/RESETTING Replication Thread")
                ReplicateFinishThread.Abort()
            End If
        End If

        gZwave.PollingSuspended = False
        gZwave.Replicating = False

    End Sub

End Module
