#If (PLATFORM = "x86") Then
Imports interop
#Else
Imports interop_x64
#End If

Imports System.Net.Sockets
Imports Zensys.ZWave
Imports System.Threading
Imports HS2Util
Imports System
Imports System.Diagnostics

Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Public Variables specific to  clsZwave"

    ''' <summary>
    ''' Indexed by node ID. Send_Alarm_Report_Real sets entries for listed nodes when enabling and
    ''' clears entries 1 to 233 when disabling.
    ''' </summary>
    ' Public IgnoreHAIL() As Boolean ' If True, do not update CYNOREL status when a HAIL message is received from this node.  ' declared in clsZwave.vb

#End Region

#Region "Private Variables and defines specific to  clsZwave"

    Const MAX_NODES_IN_GROUP = 64

    ''' <summary>
    ''' Level value sent in the alarm report when Enabled is True.
    ''' </summary>
    ' Const SWITCHED_ON = 255  ' declared in clsZwave.vb

#End Region

#Region "Z-Wave implementations"

    ''' <summary>
    ''' Sends the Switch all command for the given node list.
    ''' </summary>
    ''' <param name="NodeList">Node list to send to</param>
    ''' <param name="All_On">If true, turn all on, else, turn all off.</param>
    ''' <param name="Broadcast">If raw values are passed from HST then use broadcast, else use multicast for better performance.</param>
    ''' <returns>0 = Found, 1 = Not Found, -1 = Error</returns>
    ''' <remarks></remarks>
    Public Function Set_SwitchAll_Real(ByVal NodeList As String, ByVal All_On As Boolean, Optional ByVal Broadcast As Boolean = False) As Integer

        Dim bOKbcast As Boolean
        Dim Buffer() As Byte
        Dim I As Integer
        Dim Cnt As Integer
        Dim Ndx As Integer
        Dim Arr() As String
        Dim CurNodeStr As String
        Dim FailedList As String
        Dim MultiNodes() As ZWAPINodes
        Dim API As ZwaveAPI
        Dim NodesConv As List(Of String)
        Dim SWResult As Integer
        Dim SuccessCnt As Integer

        ' Null and blank lists return 1, the same as a list with no valid node.
        If NodeList Is Nothing Then Return 1

        'skip if no nodes have been assigned
        If NodeList.Trim = "" Then Return 1

        API = Nothing

        If All_On = True Then
            'turn all lights on
            Buffer = Zensys.ZWave.FrameGenerator.Zw_SwitchAllOnFrame
        Else
            Buffer = Zensys.ZWave.FrameGenerator.Zw_SwitchAllOffFrame
        End If

        Arr = Split(NodeList, ",")

        If Arr.Length < 0 Then
            'no nodes to set
            Return 1
        End If

        NodesConv = New List(Of String)

        For I = 0 To UBound(Arr)
            Try
                ' A huge value such as "1e20" makes CInt overflow. The Catch swallows it and that
                ' entry is skipped.
                Ndx = CInt(Val(Arr(I)))

                ' Node IDs 1 to 255 are kept. Val reads leading digits, so "abc" gives 0 and is
                ' skipped, and "3x" gives 3. Duplicates are kept, so a node listed twice is sent
                ' twice. For example, "5,0,300,7" keeps 5 and 7 with Cnt = 2.
                If Ndx > 0 And Ndx < 256 Then
                    Cnt = Cnt + 1
                    'save converted value so it can be reconstructed for multicast
                    NodesConv.Add(Ndx.ToString)
                Else
                    'skip an invalid node
                    Arr(I) = ""
                End If
            Catch ex As Exception

            End Try

        Next

        If Cnt = 0 Then
            'no nodes to set
            Return 1
        End If

        'reconstruct the node list that contains converted values
        NodeList = Join(NodesConv.ToArray, ",")

        ' A broadcast is sent once per interface that has at least one listed node, whatever Cnt
        ' is. bOKbcast keeps only the last interface's result. A single valid node without
        ' Broadcast skips both group sends and relies on the per-node loop.
        If Broadcast = True Then

            MultiNodes = MatchNodesToZWAPI(NodeList)

            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                bOKbcast = MultiNodes(CurNode).ZWAPI.API_SendFrameBroadcast(Buffer, Buffer.Length)
                            End If
                        End If
                    Next CurNode
                End If
            End If

            ' Bit &H40 of gDebug gates Z-Wave debug output.
            If gDebug And &H40 Then
                fDEBUG_ZW("Broadcast ALL_LIGHTS sent to " & Cnt.ToString & " nodes, transmission " & IIf(bOKbcast = True, "was completed successfully.", "failed."))
            End If

        ElseIf Cnt > 1 Then
            'bring the command down to zwave_api so it can attempt multicast
            MultiNodes = MatchNodesToZWAPI(NodeList)
            ' Multicast is tried only with two or more valid nodes. Each interface gets its own
            ' node subset, and its success is not checked here.
            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                MultiNodes(CurNode).ZWAPI.FUNC_ID_ZW_SEND_DATA_MULTI(MultiNodes(CurNode).colNodes.Count, MultiNodes(CurNode).colNodes.ToArray, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE)
                            End If
                        End If
                    Next CurNode
                End If
            End If
        End If

        'We need to handle an error situation as if the command was not transmitted, on
        'some interfaces, on a per node basis where the failed node is dropped and
        'another similar command is issued to other nodes.  This code is generally
        'discouraged as the best policy is to complete the failed command normally and
        'retry at another time when conditions are better.  But to emulate classic
        'BravoBex partial behavior, this code is written for this purpose.

        CurNodeStr = ""
        FailedList = ""
        SuccessCnt = 0
        SWResult = 0
        ' Runs on every path, including after a broadcast or multicast, so each valid node also
        ' gets the frame on its own. Failed node IDs are collected for the log.
        For Each CurNodeStr In NodesConv
            Ndx = CInt(Val(CurNodeStr))
            API = Nothing
            Try
                API = ZWave_Utils.GetInterfaceZWAPI(Ndx)
            Catch ex As Exception
                API = Nothing
            End Try

            If API Is Nothing Then
                If gDebug And &H40 Then
                    fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.")
                End If
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (Send SWITCH_ALL) because the requested Z-Wave interface is not operational.", "")
                ' If one node's interface cannot be resolved, the whole call stops with -1. Nodes
                ' earlier in the list have already been sent; later ones are not.
                Return -1
            End If

            'this command will return a positive value for one interface succeed
            SWResult = API.API_SendRaw(Ndx, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)
            ' Results are summed, not checked one by one. Sends returning 1, 1 and -1 sum to 1, so
            ' the call returns 0 even though FailedList names one node.
            SuccessCnt = SuccessCnt + SWResult

            If SWResult < 0 Then
                If FailedList.Trim = "" Then
                    FailedList = CurNodeStr
                Else
                    FailedList = FailedList & ", " & CurNodeStr
                End If
            End If
        Next

        ' Only a negative total gives -1 and the log entry. A zero or positive total returns 0.
        If SuccessCnt < 0 Then

            WriteMon("Error", "Failed sending Z-Wave command to some nodes of a multi-node ""All"" command.  Failed to send to: " & FailedList, "")

            Return -1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns 0, 1 or -1 like Set_SwitchAll_Real. Enabling also marks each valid listed node in
    ''' IgnoreHAIL. Disabling clears the flag for every node, not only the listed ones.
    ''' </summary>
    Public Function Send_Alarm_Report_Real(ByVal NodeList As String, ByVal Enabled As Boolean, Optional ByVal Broadcast As Boolean = False) As Integer

        Dim bOKbcast As Boolean
        Dim Buffer() As Byte
        Dim I As Integer
        Dim Cnt As Integer
        Dim Ndx As Integer
        Dim Arr() As String
        Dim CurNodeStr As String
        Dim FailedList As String
        Dim MultiNodes() As ZWAPINodes
        Dim API As ZwaveAPI
        Dim NodesConv As List(Of String)
        Dim SWResult As Integer
        Dim SuccessCnt As Integer

        If NodeList Is Nothing Then Return 1

        'skip if no nodes have been assigned
        If NodeList.Trim = "" Then Return 1

        ' The second argument is SWITCHED_ON (255) when enabled and 0 when disabled.
        Buffer = Zensys.ZWave.FrameGenerator.Zw_AlarmReportFrame(1, IIf(Enabled = True, SWITCHED_ON, 0))

        Arr = Split(NodeList, ",")

        If Arr.Length < 0 Then
            'no nodes to set
            Return 1
        End If

        NodesConv = New List(Of String)

        For I = 0 To UBound(Arr)
            Try
                Ndx = CInt(Val(Arr(I)))

                If Ndx > 0 And Ndx < 256 Then
                    Cnt = Cnt + 1
                    'save converted value so it can be reconstructed for multicast
                    NodesConv.Add(Ndx.ToString)

                    If Enabled = True Then
                        Try
                            ' An ID beyond the bounds of IgnoreHAIL throws here and is swallowed,
                            ' so that node is still sent the report.
                            IgnoreHAIL(Ndx) = True
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    'skip an invalid node
                    Arr(I) = ""
                End If
            Catch ex As Exception

            End Try

        Next

        ' This loop has no Try, so IgnoreHAIL must have an upper bound of at least 233. It runs
        ' before the Cnt check, so a list with no valid node still clears every flag.
        If Enabled = False Then
            For N As Integer = 1 To 233
                IgnoreHAIL(N) = False
            Next
        End If

        If Cnt = 0 Then
            'no nodes to set
            Return 1
        End If

        'reconstruct the node list that contains converted values
        NodeList = Join(NodesConv.ToArray, ",")

        API = Nothing

        If Broadcast = True Then

            MultiNodes = MatchNodesToZWAPI(NodeList)

            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                bOKbcast = MultiNodes(CurNode).ZWAPI.API_SendFrameBroadcast(Buffer, Buffer.Length)
                            End If
                        End If
                    Next CurNode
                End If
            End If

            If gDebug And &H40 Then
                fDEBUG_ZW("Broadcast ALARM_SET sent to " & Cnt.ToString & " nodes, transmission " & IIf(bOKbcast = True, "was completed successfully.", "failed."))
            End If

        ElseIf Cnt > 1 Then
            'bring the command down to zwave_api so it can attempt multicast
            MultiNodes = MatchNodesToZWAPI(NodeList)
            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                MultiNodes(CurNode).ZWAPI.FUNC_ID_ZW_SEND_DATA_MULTI(MultiNodes(CurNode).colNodes.Count, MultiNodes(CurNode).colNodes.ToArray, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE)
                            End If
                        End If
                    Next CurNode
                End If
            End If
        End If

        'We need to handle an error situation as if the command was not transmitted, on
        'some interfaces, on a per node basis where the failed node is dropped and
        'another similar command is issued to other nodes.  This code is generally
        'discouraged as the best policy is to complete the failed command normally and
        'retry at another time when conditions are better.  But to emulate classic
        'BravoBex partial behavior, this code is written for this purpose.

        CurNodeStr = ""
        FailedList = ""
        SuccessCnt = 0
        SWResult = 0
        For Each CurNodeStr In NodesConv
            Ndx = CInt(Val(CurNodeStr))
            API = Nothing
            Try
                API = ZWave_Utils.GetInterfaceZWAPI(Ndx)
            Catch ex As Exception
                API = Nothing
            End Try

            If API Is Nothing Then
                If gDebug And &H40 Then
                    fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SEND ALARM REPORT) because the requested Z-Wave interface is not operational.")
                End If
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SEND ALARM REPORT) because the requested Z-Wave interface is not operational.", "")
                Return -1
            End If

            'this command will return a positive value for one interface succeed
            SWResult = API.API_SendRaw(Ndx, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)
            SuccessCnt = SuccessCnt + SWResult

            If SWResult < 0 Then
                If FailedList.Trim = "" Then
                    FailedList = CurNodeStr
                Else
                    FailedList = FailedList & ", " & CurNodeStr
                End If
            End If
        Next

        If SuccessCnt < 0 Then

            WriteMon("Error", "Failed sending Z-Wave command to some nodes of a multi-node Alarm command.  Failed to send to: " & FailedList, "")

            ' Both branches end with -1 when the total is negative, since the test below repeats
            ' the condition.
            If Enabled = False Then
                Return -1
            End If
        End If
        If SuccessCnt < 0 Then
            Return -1
        Else
            Return 0
        End If


    End Function

    ''' <summary>
    ''' Sends an alarm get for given node. Accepts version 1 alarm (X1 & older devices) only
    ''' </summary>
    ''' <param name="NodeID">Node command is for.</param>
    ''' <param name="Alarm_Type">Alarm type (1 burglar, 2 smoke, 3 CO)</param>
    ''' <param name="NoQueue">When true, commands are not queued.  When false, commands are queued so that if a request is already in progress the new request is appended to it.</param>
    ''' <returns>Byte array of report results or Nothing if unsuccessful</returns>
    ''' <remarks></remarks>
    Public Function Get_Alarm_V1_Real(ByVal NodeID As Integer, ByVal Alarm_Type As Integer, Optional ByVal Instance As Integer = -1, Optional NoQueue As Boolean = False) As Byte()
        ' Holds three bytes, indices 0 to 2: command class, command and alarm type.
        Dim Command(2) As Byte
        Dim ReportResults As Byte()
        Dim Timer As New Stopwatch

        ReportResults = Nothing

        If ZW_Constants.InvalidNode(NodeID) Then
            'invalid node specified
            Return Nothing
        End If

        Try

            Command(0) = COMMAND_CLASS_ALARM
            Command(1) = ALARM_GET
            ' An Alarm_Type outside 0 to 255 overflows the Byte conversion. The Catch then makes
            ' the call return Nothing.
            Command(2) = Alarm_Type

            ' Only a positive instance goes through Command_Multi. The default -1 and 0 address
            ' the node directly.
            If Instance > 0 Then
                ReportResults = Command_Multi(NodeID, Instance, Command, True, &H71, {ALARM_REPORT}, NoQueue)
            Else
                ' On this path a failed send returns Nothing at once. Otherwise ReportResults is
                ' left as set by the call.
                If NoQueue = True Then
                    'send to a HS device and do not turn on network error processing functions
                    If Not SendRawBytesLocal(ReportResults, NodeID, Command, Command.Length, True, &H71, {ALARM_REPORT}, ZWSecureTrans.Undefined) Then
                        Return Nothing
                    End If
                Else
                    ReportResults = SendRawBytes(NodeID, Command, Command.Length, True, &H71, {ALARM_REPORT}, ZWSecureTrans.Undefined)
                End If
            End If


            ' Any exception, an invalid node and a missing reply all end as Nothing. Callers
            ' cannot tell them apart.
            If ReportResults Is Nothing = False Then
                Return ReportResults
            End If

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same as Get_Alarm_V1_Real, but the request carries a fourth byte, ZWave_Alarm_Type, after
    ''' Alarm_Type.
    ''' </summary>
    Public Function Get_Alarm_V2_Real(ByVal NodeID As Integer, ByVal Alarm_Type As Byte, ByVal ZWave_Alarm_Type As Byte, Optional ByVal Instance As Integer = -1, Optional NoQueue As Boolean = False) As Byte()
        ' Holds four bytes, indices 0 to 3.
        Dim Command(3) As Byte
        Dim ReportResults As Byte()
        Dim Timer As New Stopwatch

        ReportResults = Nothing

        If ZW_Constants.InvalidNode(NodeID) Then
            'invalid node specified
            Return Nothing
        End If

        Try

            Command(0) = COMMAND_CLASS_ALARM
            Command(1) = ALARM_GET
            Command(2) = Alarm_Type
            Command(3) = ZWave_Alarm_Type

            If Instance > 0 Then
                ReportResults = Command_Multi(NodeID, Instance, Command, True, &H71, {ALARM_REPORT}, NoQueue)
            Else
                If NoQueue = True Then
                    'send to a HS device and do not turn on network error processing functions
                    If Not SendRawBytesLocal(ReportResults, NodeID, Command, Command.Length, True, &H71, {ALARM_REPORT}, ZWSecureTrans.Undefined) Then
                        Return Nothing
                    End If
                Else
                    ReportResults = SendRawBytes(NodeID, Command, Command.Length, True, &H71, {ALARM_REPORT}, ZWSecureTrans.Undefined)
                End If
            End If


            If ReportResults Is Nothing = False Then
                Return ReportResults
            End If

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Sends the Set Protection command for the given node list.
    ''' </summary>
    ''' <param name="NodeList">Node list to send to</param>
    ''' <param name="Protection_Mode">Protection mode (0 = off, 1 = on, 2 = no operation possible)</param>
    ''' <param name="Broadcast">If raw values are passed from HST then use broadcast, else use multicast for better performance.</param>
    ''' <returns>0 = Found, 1 = Not Found, -1 = Error</returns>
    ''' <remarks></remarks>
    Public Function Set_Protection_Real(ByVal NodeList As String, ByVal Protection_Mode As Integer, Optional ByVal Broadcast As Boolean = False) As Integer

        Dim bOKbcast As Boolean
        Dim Buffer() As Byte
        Dim I As Integer
        Dim Cnt As Integer
        Dim Ndx As Integer
        Dim Arr() As String
        Dim CurNodeStr As String
        Dim FailedList As String
        Dim MultiNodes() As ZWAPINodes
        Dim API As ZwaveAPI
        Dim NodesConv As List(Of String)
        Dim SWResult As Integer
        Dim SuccessCnt As Integer

        If NodeList Is Nothing Then Return 1

        'skip if no nodes have been assigned
        If NodeList.Trim = "" Then Return 1


        ' Protection_Mode is passed through unchecked. Parsing and the send paths below match
        ' Set_SwitchAll_Real.
        Buffer = Zensys.ZWave.FrameGenerator.Zw_ProtectionSetFrame(Protection_Mode)

        Arr = Split(NodeList, ",")

        If Arr.Length < 0 Then
            'no nodes to set
            Return 1
        End If

        NodesConv = New List(Of String)

        For I = 0 To UBound(Arr)
            Try
                Ndx = CInt(Val(Arr(I)))

                If Ndx > 0 And Ndx < 256 Then
                    Cnt = Cnt + 1
                    'save converted value so it can be reconstructed for multicast
                    NodesConv.Add(Ndx.ToString)
                Else
                    'skip an invalid node
                    Arr(I) = ""
                End If
            Catch ex As Exception

            End Try

        Next

        If Cnt = 0 Then
            'no nodes to set
            Return 1
        End If

        'reconstruct the node list that contains converted values
        NodeList = Join(NodesConv.ToArray, ",")

        API = Nothing

        If Broadcast = True Then

            MultiNodes = MatchNodesToZWAPI(NodeList)

            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                bOKbcast = MultiNodes(CurNode).ZWAPI.API_SendFrameBroadcast(Buffer, Buffer.Length)
                            End If
                        End If
                    Next CurNode
                End If
            End If

            If gDebug And &H40 Then
                fDEBUG_ZW("Broadcast PROTECTION_SET sent to " & Cnt.ToString & " nodes, transmission " & IIf(bOKbcast = True, "was completed successfully.", "failed."))
            End If

        ElseIf Cnt > 1 Then
            'bring the command down to zwave_api so it can attempt multicast
            MultiNodes = MatchNodesToZWAPI(NodeList)
            If MultiNodes IsNot Nothing Then
                If MultiNodes.Length > 0 Then
                    For CurNode As Integer = 0 To MultiNodes.Length - 1
                        If MultiNodes(CurNode).ZWAPI IsNot Nothing Then
                            If MultiNodes(CurNode).colNodes.Count > 0 Then
                                MultiNodes(CurNode).ZWAPI.FUNC_ID_ZW_SEND_DATA_MULTI(MultiNodes(CurNode).colNodes.Count, MultiNodes(CurNode).colNodes.ToArray, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE)
                            End If
                        End If
                    Next CurNode
                End If
            End If
        End If

        'We need to handle an error situation as if the command was not transmitted, on
        'some interfaces, on a per node basis where the failed node is dropped and
        'another similar command is issued to other nodes.  This code is generally
        'discouraged as the best policy is to complete the failed command normally and
        'retry at another time when conditions are better.  But to emulate classic
        'BravoBex partial behavior, this code is written for this purpose.

        CurNodeStr = ""
        FailedList = ""
        SuccessCnt = 0
        SWResult = 0
        For Each CurNodeStr In NodesConv
            Ndx = CInt(Val(CurNodeStr))
            API = Nothing
            Try
                API = ZWave_Utils.GetInterfaceZWAPI(Ndx)
            Catch ex As Exception
                API = Nothing
            End Try

            If API Is Nothing Then
                If gDebug And &H40 Then
                    fDEBUG_ZW("BravoBex cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.")
                End If
                WriteMon("Error", "BravoBex cannot handle a Z-Wave command (SET PROTECTION) because the requested Z-Wave interface is not operational.", "")
                Return -1
            End If

            'this command will return a positive value for one interface succeed
            SWResult = API.API_SendRaw(Ndx, Buffer, Buffer.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)
            SuccessCnt = SuccessCnt + SWResult

            If SWResult < 0 Then
                If FailedList.Trim = "" Then
                    FailedList = CurNodeStr
                Else
                    FailedList = FailedList & ", " & CurNodeStr
                End If
            End If
        Next

        ' As in the other commands, a positive result on one node can offset a negative one, and
        ' the call then returns 0.
        If SuccessCnt < 0 Then
            WriteMon("Error", "Failed sending Z-Wave command to some nodes of a multi-node ""Protection"" command.  Failed to send to: " & FailedList, "")
            Return -1
        Else
            Return 0
        End If


    End Function

#End Region

End Class
