Imports System.IO.Ports
Imports System.IO
Imports System.Threading

Partial Public Class ZwaveAPI : Inherits MarshalByRefObject

    Sub SendNodeInformationFrame()
        'This should be adequate for most systems since an individual node will not mind claiming support for commands it doesn't really support,
        '  nor will it bother asking for Manufacturer and Version information from a 3rd party controller such as this.

        Dim tbuf(18) As Byte

        tbuf(0) = 1             '- The option is not set and no application command handler will be called. 
        '   This means that the node information will be retained in the node and that the report will be available using the Request Node Information command
        tbuf(1) = 1
        tbuf(2) = &HC9           'Send Node Information (Z-Wave Transport - L2)
        tbuf(3) = &HC
        tbuf(4) = 0              '- Generic ZWave Type - Generic Controller type
        tbuf(5) = &H10           '- Specific ZWave Type - Special Static Controller
        tbuf(6) = &H3
        tbuf(7) = &H25            '- Command Class On/Off
        tbuf(8) = &H27            '- Command Class Switch All
        tbuf(9) = &H2B           'Command Class Scene Activation
        tbuf(10) = &H2C          'Command Class Scene Actuator Configuration
        tbuf(11) = &H85          'Command Class Association
        tbuf(12) = &H72          'Command Class Manufacturer Specific
        tbuf(13) = &H86          'Command Class Version
        tbuf(14) = &H91
        tbuf(15) = &H77          'Command Class Node Naming
        tbuf(16) = &H73          'COMMAND_CLASS_POWERLEVEL
        tbuf(17) = &HEF          'Command Class Mark (ZWaveSDK 4.38)
        tbuf(18) = &H82          'COMMAND_CLASS_HAIL

        ' The 19-byte payload goes to node 255 through FUNC_ID_ZW_SEND_DATA, which wraps it in a
        ' 26-byte request.
        Call FUNC_ID_ZW_SEND_DATA(255, tbuf, tbuf.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True)

    End Sub


    Private Function FUNC_ID_ZW_SET_DEFAULT() As Boolean
        Dim tbuf(3) As Byte
        Dim sw As New Stopwatch
        gZwave.RestartingZWI = True 'We set this because going to factory default proves to break the ZWI connection 
        m_resetstatus = reset_status_values.NOT_RESET
        Try
            tbuf(0) = 4
            tbuf(1) = 0
            tbuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_SET_DEFAULT
            tbuf(3) = &H3

            If Not SendToZWInterface(tbuf, 4, False, 0, True) Then
                gZwave.RestartingZWI = False
                Return False
            End If
        Catch ex As Exception
            gZwave.RestartingZWI = False
            m_resetstatus = reset_status_values.RESET_FAILED
            Return False
        End Try

        sw.Reset()
        sw.Start()

        ' DoEvents lets other UI events, including ones that re-enter this class, run during the
        ' roughly four-second pause. RestartingZWI stays True for the whole wait and is cleared on
        ' every exit path.
        Do
            ZWave_DoEvents()
            System.Threading.Thread.Sleep(100)
        Loop While sw.ElapsedMilliseconds <= 3999

        gZwave.RestartingZWI = False
        ' Completion is recorded once the wait elapses; no reply from the controller is read here.
        ' A False from SendToZWInterface leaves the status NOT_RESET, while an exception sets
        ' RESET_FAILED.
        m_resetstatus = reset_status_values.RESET_COMPLETE
        Return True


    End Function

    Public Function COMMAND_CLASS_NO_OPERATION( _
                ByVal nodeid As Integer, _
                ByVal send_options As transmit_options_values _
    ) As Boolean

        Dim tbuf(1) As Byte

        Try
            tbuf(0) = &H0 'COMMAND_CLASS_NO_OPERATION
            tbuf(1) = &H0 'COMMAND_CLASS_NO_OPERATION

            ' Only a False from the send returns False. An exception is logged and the function
            ' still returns True.
            If Not FUNC_ID_ZW_SEND_DATA(nodeid, tbuf, 2, send_options) Then
                WriteMon("Warning", "Unable to send a NULL command to Z-Wave device " & nodeid.ToString, "")
                Return False
            End If
        Catch ex As Exception
            WriteMon("Warning", "Z-Wave NullCommand: " & ex.Message, "")
        End Try
        Return True

    End Function


    ' Chapter 4.3.1.14
    ' ZW_SET_POWERLEVEL
    '
    '   SOF
    '   LENGTH  (3)
    '   COMMAND ( FUNC_ID_ZW_SET_POWERLEVEL )
    '   new_level     // Enter the new default RF power level
    '   CHECKSUM
    'Request
    '   BYTE new_level;     // Enter the new default RF power level
    Friend Function FUNC_ID_ZW_SET_POWERLEVEL(ByVal new_level As Integer) As Boolean
        Dim tbuf(3) As Byte

        If (gDebug And DebugLevels.ZW) = DebugLevels.ZW Then fDEBUG_ZW("Sending ZW_SET_POWERLEVEL")
        Try
            tbuf(0) = 4
            tbuf(1) = 0
            tbuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_RF_POWER_LEVEL_SET
            ' A level outside 0 to 255 throws in CByte and returns False.
            tbuf(3) = CByte(new_level)

            If Not SendToZWInterface(tbuf, tbuf.Length, True, 0, True) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ' Chapter 4.1.11 ?
    ' ZW_GetRandomWord
    '
    '   SOF
    '   LENGTH  (3)
    '   COMMAND ( FUNC_ID_ZW_GetRandomWord )
    '   ByteCount    // Bytes of random data requested
    '   CHECKSUM
    Friend Function FUNC_ID_ZW_GetRandomWord(ByVal NumBytes As Byte) As Boolean
        Dim tbuf(3) As Byte

        Try
            ' Tying the length byte to tbuf.Length keeps it equal to the 4 bytes sent.
            tbuf(0) = CByte(tbuf.Length)
            tbuf(1) = 0
            tbuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_GET_RANDOM
            tbuf(3) = NumBytes

            If Not SendToZWInterface(tbuf, tbuf.Length, True, 0, True) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Friend Function FUNC_ID_ZW_SEND_DATA( _
            ByVal nodeid As Integer, _
          ByVal frame() As Byte, _
            ByVal frame_length As Integer, _
            ByVal txoptions As ZwaveAPI.transmit_options_values, _
            Optional ByVal SecondTime As Boolean = True _
    ) As Boolean
        Dim tbuf() As Byte
        Dim bufptr As Integer
        Dim i As Integer

        Try
            ' The buffer has frame_length + 8 slots, but only bufptr + 2 = frame_length + 7 are
            ' sent. Example: a 2-byte frame gives bufptr 7 and sends 9 bytes with tbuf(0) = 9.
            ReDim tbuf(6 + frame_length + 1)
            tbuf(1) = 0
            tbuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_SEND_DATA
            ' CByte throws for a node ID or frame_length outside 0 to 255. The Catch turns that
            ' into False.
            tbuf(3) = CByte(nodeid)
            tbuf(4) = CByte(frame_length)

            bufptr = 5

            If frame_length > 0 Then
                For i = 0 To frame_length - 1
                    tbuf(bufptr) = frame(i)
                    bufptr += 1
                Next
            End If
            tbuf(bufptr) = CByte(txoptions)
            tbuf(bufptr + 1) = 3 '3 seems to work on the GD_C (Unknown on 7.14)
            tbuf(0) = CByte(bufptr + 2)

            If Not SendToZWInterface(tbuf, bufptr + 2, True, nodeid, SecondTime) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        ' With Serial API version 2, each successful send is followed by a half-second pause
        ' before returning.
        If SerialAPIVersion = 2 Then
            Thread.Sleep(500)
        End If
        Return True

    End Function

    Public Function API_SendFrameBroadcast(ByVal frame() As Byte, ByVal frame_length As Integer) As Boolean

        ' A negative result counts as failure; zero or more counts as success. The size sent comes
        ' from frame.Length.
        If API_SendRaw(255, frame, frame.Length, ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK, True) < 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Function FUNC_ID_ZW_SEND_DATA_MULTI( _
            ByVal number_of_nodes As Integer, _
            ByVal nodelist() As String, _
          ByVal frame() As Byte, _
            ByVal frame_length As Integer, _
            ByVal txoptions As ZwaveAPI.transmit_options_values _
    ) As Boolean
        Dim tbuf() As Byte
        Dim bufptr As Integer
        Dim i, j As Integer

        Try
            ' Example: 3 nodes and a 2-byte frame give bufptr 10, so 12 bytes are sent with
            ' tbuf(0) = 12.
            ReDim tbuf(6 + frame_length + number_of_nodes + 1 + 1)
            tbuf(1) = 0
            tbuf(2) = ZW_Constants.FUNC_ID.FUNC_ID_ZW_SEND_DATA_MULTI
            tbuf(3) = CByte(number_of_nodes)
            For i = 0 To number_of_nodes - 1
                ' Val returns 0 for non-numeric text. nodelist needs at least number_of_nodes
                ' entries, or the index fails and False is returned.
                tbuf(4 + i) = CByte(Val(nodelist(i)))
            Next
            bufptr = 4 + number_of_nodes
            tbuf(bufptr) = CByte(frame_length)
            bufptr += 1
            If frame_length > 0 Then
                For i = 0 To frame_length - 1
                    tbuf(bufptr) = frame(i)
                    bufptr += 1
                Next
            End If
            tbuf(bufptr) = CByte(txoptions)
            tbuf(bufptr + 1) = 3
            tbuf(0) = CByte(bufptr + 2)

            If Not SendToZWInterface(tbuf, bufptr + 2, True, Me.NodeID, True) Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        If SerialAPIVersion = 2 Then
            Thread.Sleep(500)
        End If
        Return True

    End Function

    Private Sub ProcessNodeInfo(ByVal rbuf() As Byte)

        Dim node As Integer

        ' CurrentNode is set to -1 on every path out, so each value is used for one report only.
        node = CurrentNode

        'Next line is a bit of a hack to make the main node more readable
        Try
            If String.IsNullOrEmpty(gFriendlyName) Then
                ' Errors are ignored. The label is set only when the name is empty and this
                ' interface's NodeID matches zwave1's.
                If NodeID = Global_Vars.gZwave.zwave1.NodeID Then
                    gFriendlyName = "(Main)"
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' Reading rbuf(3) to rbuf(8) throws if the buffer is shorter. The Try keeps a short
            ' buffer from stopping processing here.
            If (gDebug And DebugLevels.ZW) = DebugLevels.ZW Then
                fDEBUG_ZW("ProcessNodeInfo->Node: " & node.ToString & ", Capabilities: " & Hex(rbuf(3)) & " basic: " & rbuf(6).ToString & " generic: " & rbuf(7).ToString)
            End If
        Catch ex As Exception
        End Try

        If ZW_Constants.InvalidNode(node) Then
            WriteDebugLog("ProcessNodeInfo->Node: " & node.ToString & " is invalid and is not going to be processed.", Scheduler.ZwaveAPI.DebugLevels.ZW, False, False, False, False, False)
            CurrentNode = -1
            Exit Sub
        End If

        Try
            ' When the slot is Nothing, only the error is logged. The assignments below then throw
            ' and are swallowed, so nothing is stored.
            If ZWNodes(node) Is Nothing Then
                WriteMon("Error", "ProcessNodeInfo exception - ZWNodes for " & node.ToString & " is Nothing.", "")
            End If
            'Node ID = rbuf(1)
            ZWNodes(node).Capability = rbuf(3)
            ' Fields are set in order, so a short rbuf leaves the earlier ones updated and the
            ' rest unchanged.
            ZWNodes(node).Security = rbuf(4)
            ZWNodes(node).Reserved = rbuf(5)
            ZWNodes(node).BasicType = CType(rbuf(6), ZW_Constants.ZW_BASIC_DEVICE_CLASS)
            ZWNodes(node).GenericType = CType(rbuf(7), ZW_Constants.ZW_GENERIC_DEVICE_CLASS)
            ZWNodes(node).SpecificType = CType(rbuf(8), ZW_Constants.ZW_SPECIFIC_DEVICE_CLASS)

        Catch ex As Exception
        End Try

        CurrentNode = -1
    End Sub

    Public Function SaveNodeInfoToFile(ByVal fname As String) As Boolean
        Dim ni As Integer
        Dim msg As String = ""

        Try

            SaveNodeInfoError = ""

            ' Index 0 is skipped. Empty slots are filled with non-existing entries, so this call
            ' changes ZWNodes even though it only writes a file.
            For ni = 1 To ZWNodes.Length - 1
                If ZWNodes(ni) Is Nothing Then
                    ZWNodes(ni) = New NodeInfo(Me)
                    ZWNodes(ni).Exists = False
                End If
                If ZWNodes(ni).Exists Then
                    msg = msg & ni.ToString & "," & _
                            ZWNodes(ni).Capability.ToString & "," & ZWNodes(ni).Security.ToString & "," & ZWNodes(ni).Reserved.ToString & "," & _
                            CByte(ZWNodes(ni).BasicType).ToString & "," & _
                            CByte(ZWNodes(ni).GenericType).ToString & "," & _
                            CByte(ZWNodes(ni).SpecificType).ToString & _
                            vbCrLf
                End If
            Next

            ' File layout: Home ID as 8 hex digits, then the controller node ID, then one
            ' comma-separated line per existing node. Each byte is padded to two digits, e.g. 1
            ' becomes "01".
            Dim s As String = Hex(HomeIDRaw(0))
            If Len(s) = 1 Then s = "0" & s
            ' Append False replaces any old file. The node text is built first, so a failure in
            ' the loop leaves the old file untouched.
            My.Computer.FileSystem.WriteAllText(fname, s, False)
            s = Hex(HomeIDRaw(1))
            If Len(s) = 1 Then s = "0" & s
            My.Computer.FileSystem.WriteAllText(fname, s, True)
            s = Hex(HomeIDRaw(2))
            If Len(s) = 1 Then s = "0" & s
            My.Computer.FileSystem.WriteAllText(fname, s, True)
            s = Hex(HomeIDRaw(3))
            If Len(s) = 1 Then s = "0" & s
            My.Computer.FileSystem.WriteAllText(fname, s & vbCrLf, True)

            My.Computer.FileSystem.WriteAllText(fname, NodeID.ToString & vbCrLf, True)

            My.Computer.FileSystem.WriteAllText(fname, msg, True)

        Catch ex As Exception
            WriteMon("Error", "Saving Z-Wave node information to file(" & Erl.ToString & ") index=" & ni.ToString & ": " & ex.Message, "")
            SaveNodeInfoError = ex.Message
            Return False
        End Try

        Return True
    End Function

    Public Function SaveNodeInfoToControllerData() As Boolean
        Dim ni As Integer
        Dim ncd As Node_Data

        Try
            If Controller_Data Is Nothing Then Controller_Data = New clsControllerData

            Controller_Data.HomeID(0) = HomeIDRaw(0)
            Controller_Data.HomeID(1) = HomeIDRaw(1)
            Controller_Data.HomeID(2) = HomeIDRaw(2)
            Controller_Data.HomeID(3) = HomeIDRaw(3)
            Controller_Data.NodeID = CByte(NodeID)

            If Controller_Data.Nodes Is Nothing Then Controller_Data.Nodes = New List(Of Node_Data)

            ' Nodes is cleared before rebuilding. A Nothing slot in ZWNodes or a class value above
            ' 255 returns False with the list only partly filled.
            Controller_Data.Nodes.Clear()
            For ni = 1 To ZWNodes.Length - 1
                If ZWNodes(ni).Exists Then
                    ncd = New Node_Data
                    ncd.a00_NodeID = CByte(ni)
                    ncd.a0_Capability = CByte(ZWNodes(ni).Capability)
                    ncd.a1_Security = CByte(ZWNodes(ni).Security)
                    ncd.a2_Reserved = CByte(ZWNodes(ni).Reserved)
                    ncd.a3_nodetype_Basic = CByte(ZWNodes(ni).BasicType)
                    ncd.a4_nodetype_Generic = CByte(ZWNodes(ni).GenericType)
                    ncd.a5_nodetype_Specific = CByte(ZWNodes(ni).SpecificType)
                    ' If class info is flagged but the list is Nothing or empty, a6_Classes keeps
                    ' whatever New Node_Data gave it.
                    If ZWNodes(ni).HaveClassInfo Then
                        If ZWNodes(ni).ClassesSupported IsNot Nothing Then
                            If ZWNodes(ni).ClassesSupported.Length > 0 Then
                                ReDim ncd.a6_Classes(ZWNodes(ni).ClassesSupported.Length - 1)
                                For ci As Integer = 0 To ZWNodes(ni).ClassesSupported.Length - 1
                                    Try
                                        ncd.a6_Classes(ci) = CByte(ZWNodes(ni).ClassesSupported(ci))
                                    Catch ex As Exception
                                        WriteMon("Error", "Exception saving class information for node " & ni.ToString & " (SNITCD): " & ex.Message, "")
                                        Return False
                                    End Try
                                Next
                            End If
                        End If
                    Else
                        ncd.a6_Classes = Nothing
                    End If

                    Controller_Data.Nodes.Add(ncd)

                End If
            Next

        Catch ex As Exception
            WriteMon("Error", "Saving Z-Wave node information (SNITCD): " & ex.Message, "")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Read node information from the ini file which was previously saved and restore it to the main Z-Wave chip
    ''' </summary>
    Public Function RestoreNodeInfoFromFile(ByVal fname As String, Optional ByVal Go9600 As Boolean = False) As Boolean
        Dim data(9) As Byte
        RestoreNodeInfoError = ""

        WriteMon("Z-Wave", "Restoring node information from the file " & fname & ". Please wait...", "")

        Dim s As String
        Try
            s = My.Computer.FileSystem.ReadAllText(fname)
        Catch ex As Exception
            RestoreNodeInfoError = "File error: " & ex.Message
            Return False
        End Try


        ' Only CR LF separates lines. A file using bare LF becomes one line and is rejected as
        ' incomplete.
        Dim lines() As String = Split(s, vbCrLf)
        If lines Is Nothing Then
            RestoreNodeInfoError = "Error, the node information file appears empty."
            Return False
        ElseIf lines.Length < 2 Then
            RestoreNodeInfoError = "Error, the node information file is incomplete."
            Return False
        End If

        Dim l As Integer
        Try
            For l = 0 To lines.Length - 1
                If lines(l) Is Nothing Then
                Else
                    lines(l) = Replace(lines(l), vbTab, "")
                    If lines(l) Is Nothing Then Continue For
                    If Not String.IsNullOrEmpty(lines(l)) Then
                        ' Only lines containing ' or ; go through MidString and Trim; other lines
                        ' keep their surrounding spaces.
                        If lines(l).Contains("'") Or lines(l).Contains(";") Then
                            lines(l) = MidString(lines(l), 1, "'")
                            lines(l) = MidString(lines(l), 1, ";")
                            lines(l) = lines(l).Trim
                        End If
                    End If

                End If
            Next
        Catch ex As Exception
            RestoreNodeInfoError = "Line error: " & ex.Message
            Return False
        End Try

        Dim linesList As New List(Of String)
        linesList.AddRange(lines)
        Dim index As Integer
        ' Blank lines are removed, walking backwards so RemoveAt does not shift unvisited items.
        ' After this, lines(0) and lines(1) are the first two non-empty lines.
        For index = linesList.Count - 1 To 0 Step -1
            If String.IsNullOrEmpty(linesList(index)) Then
                linesList.RemoveAt(index)
            End If
        Next
        lines = linesList.ToArray

        If lines.Length < 2 Then
            RestoreNodeInfoError = "Error reading controller information from file - the file does not appear to be valid."
            Return False
        End If

        ' Set your HomeID
        Try
            data(0) = 8
            ' data(0) always equals the number of bytes handed to SendToZWInterface: 8 here, 10 for
            ' each node frame.
            data(1) = 0
            data(2) = ZW_Constants.FUNC_ID.FUNC_ID_STORE_HOMEID
            data(3) = CByte(HexToDec(Mid(lines(0), 1, 2)))            ' Set your HomeID byte 1
            data(4) = CByte(HexToDec(Mid(lines(0), 3, 2)))            ' Set your HomeID byte 2
            data(5) = CByte(HexToDec(Mid(lines(0), 5, 2)))            ' Set your HomeID byte 3
            data(6) = CByte(HexToDec(Mid(lines(0), 7, 2)))            ' Set your HomeID byte 4
            data(7) = CByte(Val(lines(1)))          ' Set your controller nodeID
        Catch ex As Exception
            RestoreNodeInfoError = "Error reading controller information from file - the file does not appear to be valid."
            Return False
        End Try

        ' RESET MAIN CONTROLLER
        EraseController(gFriendlyName)
        ' The controller is already erased here. Any later failure leaves it erased or partly
        ' restored. Before the erase, the file is only checked for at least two non-empty lines
        ' and a Home ID and controller node ID that convert.
        wait(10)

        If Not SendToZWInterface(data, 8, False, 0, True) Then
            RestoreNodeInfoError = "Error sending controller information to interface"
            Return False
        End If

        wait(1)

        ' SEND NODE INFORMATION FRAMES
        Dim llen As Integer
        Dim line As String
        Dim fields() As String

        For l = 2 To UBound(lines)
            line = lines(l)
            line = line.Replace(vbLf, "")
            If line <> "" Then
                fields = line.Split(","c)
                Try
                    data(0) = 10
                    data(1) = 0
                    data(2) = ZW_Constants.FUNC_ID.FUNC_ID_STORE_NODEINFO

                    ' fields(0) to fields(6) go to data(3) to data(9) in the order SaveNodeInfoToFile
                    ' writes them: node ID, capability, security, reserved, basic, generic,
                    ' specific. A line with fewer than seven fields throws and ends the restore.
                    data(3) = CByte(Val(fields(0)))         ' Set your nodeID
                    WriteMon("Z-Wave", "Restoring node information for node " & data(3).ToString & "...", "")
                    data(4) = CByte(Val(fields(1)))         ' Options/security value
                    If Go9600 Then    'This will prevent new nodes (ones required for control of) which are 9.6K capable from being set to 40K
                        ' In VB "7 << 3" binds before And, so the mask is &H38 (bits 3 to 5).
                        ' Example: capability &H93 masks to &H10, a 40K node. And 199 (&HC7)
                        ' clears those bits, giving &H83, and Or &H8 makes &H8B. Only 40K nodes
                        ' are rewritten.
                        Dim speedtype As Byte
                        'Fix the speed setting:
                        speedtype = data(4) And 7 << 3   'Get the current speed settings
                        Select Case speedtype
                            Case &H8 'the node is a 9.6K speed type
                                If (gDebug And DebugLevels.ZW) = DebugLevels.ZW Then fDEBUG_ZW("Node " & fields(0) & " is a 9.6K node.")
                            Case &H10       'the node is a 40K speed type
                                If (gDebug And DebugLevels.ZW) = DebugLevels.ZW Then fDEBUG_ZW("Node " & fields(0) & " is a 40K node.")
                                speedtype = data(4) And 199
                                speedtype = speedtype Or &H8    ' Set it's speed to 9.6 
                                data(4) = speedtype
                            Case Else
                                If (gDebug And DebugLevels.ZW) = DebugLevels.ZW Then fDEBUG_ZW("Node " & fields(0) & " is an UNKNOWN speed node.")
                        End Select
                    End If
                    data(5) = CByte(Val(fields(2)))         ' Node basic type
                    data(6) = CByte(Val(fields(3)))         ' Node generic type
                    data(7) = CByte(Val(fields(4)))         ' Node specific type
                    data(8) = CByte(Val(fields(5)))         ' Number of Command Classes
                    data(9) = CByte(Val(fields(6)))         ' Seems to be a termination character or something

                    If Not SendToZWInterface(data, 10, False, 0, True) Then
                        RestoreNodeInfoError = "Error sending node information to interface"
                        Return False
                    End If

                Catch ex As Exception
                    'lines(l) contains the bad data in this situation
                    RestoreNodeInfoError = "Error restoring node info (" & Erl.ToString & "): " & ex.Message
                    Return False
                End Try
            End If

            ' This pause follows every node line, including ones that end up blank.
            wait(0.6)   'takes at least half a sec to reconnect the node to the interface
        Next


        WriteMon("Z-Wave", "Node information has been successfully loaded - restarting the controller...", "")
        ' RESTART NODE SO CHANGES FROM RAM TO FLASH TAKE EFFECT
        Call FUNC_ID_SERIAL_API_SOFT_RESET()

        wait(2)

        ' GET THE NEW CONTROLLER INFO, ETC.
        GetControllerInfo()

        wait(3)

        ' Capabilities are requested only when the Serial API version is 4 or higher. This comes
        ' after the soft reset and GetControllerInfo, so the version read there applies.
        If SerialAPIVersion >= 4 Then
            FUNC_ID_SERIAL_API_GET_CAPABILITIES()
        End If

        WriteMon("Z-Wave", "Restore of node information COMPLETE.", "")

        Return True
    End Function


End Class
