Imports System.IO.Ports
Imports System
Imports Scheduler.Z_ZWave
Imports Zensys.ZWave.CommandClasses

Imports Scheduler.ZW_Constants

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject


#Region "Public Data" 'Be very careful when adding public data as the main program may not know how to reset variable that it does know about.

#End Region
#Region "Private Data"
#End Region
    ''' <summary>
    ''' count is the inclusive last index, not a byte count.
    ''' </summary>
    Private Function ComputeCheckSum(ByVal buf As Byte(), ByVal start_offset As Integer, ByVal count As Integer) As Byte
        'If start_offset set to 0, last byte of buffer is checksum.
        Dim ubound As Integer = count
        ' The checksum is an XOR seeded with 0xFF. For example, bytes 01 and 02 give FF xor 01
        ' xor 02 = FC.
        Dim result As Byte = &HFF

        If start_offset = 0 Then
            count -= 1
        End If
        Try
            For index As Integer = start_offset To count
                result = result Xor buf(index)
            Next
        Catch ex As Exception

        End Try
        Return result
    End Function

#Region "Frame Processing"

    Private Sub ProcessControllerUpdate(ByVal frame() As Byte)
        If frame Is Nothing Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave Process Controller Update called with a bad frame.")
            Exit Sub
        End If
        ' Bytes 6 to 8 are read only for type 132, so only that type needs at least 9 bytes.
        If ((frame(3) = 132)) And frame.Length < 9 Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave Process Controller Update called with a short frame.")
            Exit Sub
        End If

        ' The node ID is checked before the Select only for a 132 frame; a 129 frame may
        ' carry node ID zero.
        Dim nodeid As Integer = frame(4)
        If frame(3) = 132 AndAlso ZW_Constants.InvalidNode(nodeid) Then
            If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave Process Controller Update called with a bad Node ID:=" & nodeid.ToString)
            Exit Sub
        End If

        Select Case frame(3)
            Case 132

                Try
                    If (gDebug And 64) = 64 Then fDEBUG_ZW("Processing controller update from interface " & Me.NodeID.ToString & " (" & IIf(String.IsNullOrEmpty(gFriendlyName), "(No Name)", gFriendlyName) & ") for node " & nodeid.ToString & ", CurrentNode=" & CurrentNode.ToString)
                    Me.ZWNodes(nodeid).BasicType = frame(6)    'Basic Device Class Command Class Type (not to be confused with Command Classes)
                    Me.ZWNodes(nodeid).GenericType = frame(7)  'Generic Device Class Command Class Type
                    Me.ZWNodes(nodeid).SpecificType = frame(8) 'Specific Device Class Command Class Type

                    Dim TotalLen As Integer = frame(5) - 4 '(4 non-command class bytes)
                    Dim TempList As New List(Of Zensys.ZWave.CommandClasses.Types)  'Temp list of COMMAND CLASSES
                    Dim TempControllerList As New List(Of Zensys.ZWave.CommandClasses.Types) 'Command classes that this node CONTROLS.
                    ' The loop reads frame(9) through frame(9 + TotalLen) inclusive, which is
                    ' TotalLen + 1 bytes. For example, frame(5) = 7 gives TotalLen 3, reads
                    ' frame(9..12) and needs UBound of at least 12.
                    If UBound(frame) < TotalLen + 9 Then
                        Me.ZWNodes(nodeid).HaveClassInfo = False
                        WriteMon("Warning", "Z-Wave class information for node " & nodeid.ToString & " was incomplete in the node information frame.", "")
                        If (gDebug And 64) = 64 Then fDEBUG_ZW("Z-Wave class information for node " & nodeid.ToString & " was incomplete in the node information frame.")
                    Else

                        Dim CCDone As Boolean = False ' True when we encounter the Command Class Mark (0xEF) which separates CONTROLLED command classes from supported
                        For i As Integer = 0 To TotalLen
                            Dim CCType As Zensys.ZWave.CommandClasses.Types = frame(9 + i)
                            If (CCDone) Then
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("Node " & nodeid.ToString & " CONTROLS class: " & CCType.ToString)
                            Else
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("Node " & nodeid.ToString & " supports class: " & CCType.ToString)
                            End If
                            ' The 0xEF mark itself sets CCDone and is added to neither list.
                            If CCType = CType(&HEF, Zensys.ZWave.CommandClasses.Types) Then
                                ' This is the separator between the NIF command classes which I SUPPORT and those which I CONTROL
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("Node " & nodeid.ToString & " MARK command class encountered - NO MORE COMMAND CLASSES WILL BE LOADED")
                                CCDone = True
                            ElseIf CCDone = True Then
                                TempControllerList.Add(CCType)
                            Else
                                TempList.Add(CCType)
                            End If
                        Next

                        ' With no supported classes, ClassesSupported and HaveClassInfo keep
                        ' whatever they held before.
                        If TempList.Count > 0 Then
                            Me.ZWNodes(nodeid).ClassesSupported = TempList.ToArray
                            Me.ZWNodes(nodeid).HaveClassInfo = True
                        End If
                        If TempControllerList.Count > 0 Then
                            Me.ZWNodes(nodeid).ClassesControlled = TempControllerList.ToArray
                        End If
                    End If

                    'Set the done flag
                    Me.ResponseStatus = 0
                    ' A report for any other node still updates ZWNodes but does not end the
                    ' wait for CurrentNode.
                    If nodeid = CurrentNode Then
                        Me.ResponseReceived = True
                    End If
                Catch ex As Exception
                    ' On an error here, ResponseReceived is not set.
                    WriteMon("Warning", "Error processing node information for node " & nodeid.ToString & " :" & ex.Message, "")
                End Try
            ' This signals completion whatever the node, leaving ResponseStatus at 129.
            Case 129

                Me.ResponseStatus = frame(3)
                Me.ResponseReceived = True
        End Select


    End Sub

#End Region

    Friend Sub ApplicationCommandHandler_Stuffer(ShortFrame() As Byte)
        ' ApplicationCommandHandler requires the entire frame, not just the command class
        If ShortFrame Is Nothing Then Exit Sub

        If ShortFrame.Length < 4 Then Exit Sub

        ' Declaring with upper bound Length + 2 gives Length + 3 bytes. A 5-byte ShortFrame
        ' becomes 8 bytes, with the copy at indexes 3 to 7.
        Dim NewFrame(ShortFrame.Length + 2) As Byte
        Array.Copy(ShortFrame, 0, NewFrame, 3, ShortFrame.Length)
        ' This is the whole new frame's length, so a ShortFrame of 253 or more bytes overflows
        ' the Byte.
        NewFrame(0) = NewFrame.Length
        NewFrame(2) = ZW_Constants.FUNC_ID.FUNC_ID_APPLICATION_COMMAND_HANDLER
        If (gDebug And 64) = 64 Then fDEBUG_ZW("STUFFING frame from security layer into ApplicationCommandHandler: " & Debug_Frame(NewFrame))
        ApplicationCommandHandler(NewFrame)
    End Sub

End Class
