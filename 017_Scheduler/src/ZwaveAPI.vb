' Manages one Z-Wave interface's controller state: connection settings, chip and library details,
' a 234-slot node table, and the data used while the controller is being replicated.
' UpdateNodeListCount scans the node table and caches a node-list string and a count, which
' GetNodeList and NodeCount then return. The two shared GetReportBuf overloads poll the
' process-wide ReportQ until a timeout scaled by node count runs out. While polling they drop null
' entries and entries older than 120 seconds, then remove and return a copy of the first entry
' that matches. Both overloads read Global_Vars.gZwave for the node count and its wake-up queue,
' so that object must exist before either is called.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Collections

<Serializable()> Partial Public Class ZwaveAPI
	Inherits MarshalByRefObject

	Public Const NODE_BROADCAST As Byte = &HFFs
	Public NextNode As Integer
	Public m_ChipType As Byte
	Public m_ChipVersion As Byte
	Public ExpectedReplicationID As Integer
	Public ReplicationReceiveComplete As Boolean
	Public ReplicationSendComplete As Boolean
	Public Initialized As Boolean
	Public gSelectedRemoteZwaveInterface As String = ""
	Public gCOMPort As Integer
	Public LastNodeIDAdded As Integer
	Public gFriendlyName As String = ""
	Public gRemoteIFID As Integer
	Private client As System.Net.Sockets.TcpClient
	Private zstream As System.Net.Sockets.NetworkStream
	Public gEthernetPort As Integer
	Public gIPAddress As String
	Private gInterfaceType As ZwaveInterfaceType
	Public NotGettingAcks As Boolean
	Public FWVersion As String
	Public ManufacID As String
	Public ManufacProdType As String
	Public ZWLibrary As String = ""
	Public ManufacProdID As String
	Public AddRemoveNodeStatus As ZW_Constants.new_node_status_values
	Public NodeRemoved As Integer
	Public SerialAPIVersion As Integer
	Public ZTrollerSpeed As clsZwave.ZWave_Node_Speed = clsZwave.ZWave_Node_Speed.Unknown
	Public HomeID As String = Space(4)
	Public HomeIDRaw(3) As Byte
	Public NodeID As Integer
	Public BaudChange As Queue

	''' <summary>
	''' Indexes 0 to 233 give 234 slots. The constructor fills every slot; UpdateNodeListCount skips
	''' slot 0 and replaces any slot that has become Nothing.
	''' </summary>
	Public ZWNodes(233) As NodeInfo
	''' <summary>
	''' Set while the node list is being rebuilt. A second caller waits on it for up to 2 seconds,
	''' then goes ahead anyway.
	''' </summary>
	Private inUpdateNodeListCount As Boolean
	''' <summary>
	''' Holds entries of the form "id,GenericType" joined by ";", for example "3,16;5,17". The
	''' controller's own NodeID is never included.
	''' </summary>
	Private mvarNodeList As String
	Private mvarNodeCount As Integer
	Friend Controller_Data As New clsControllerData

	Private rs232 As ClsSerialPort
	Private FrameBuffer As New List(Of Byte)
	Private FramesQReal As New Queue
	Private FramesQ As Queue
	Private rcount As Byte
	Private GotAck As Boolean
	Private GotNak As Boolean
	Private GotSOF As Boolean
	Private GotCount As Boolean
	Private RThread As System.Threading.Thread
	Private ExitReceiveThread As Boolean
	Private ResponseReceived As Boolean
	Private SendData_Status As ZwaveAPI.Enum_SendData_Status
	Private RequestNodeID As Integer
	Private RequestFunctionID As Integer
	Private ResponseStatus As Integer
	Private Shared CurrentNode As Integer
	Private ReportLevel As Integer
	''' <summary>
	''' ReportQSync and ReportSecureQSync are the raw lists. They are Shared, so every ZwaveAPI
	''' instance reads and removes from the same report store.
	''' </summary>
	Private Shared ReportQSync As New ArrayList
	Private Shared ReportSecureQSync As New ArrayList
	''' <summary>
	''' Synchronized wrappers over the raw lists. Each single Count, Item or RemoveAt call through
	''' them is locked, but a scan followed by a remove is not one locked unit.
	''' </summary>
	Private Shared ReportQ As ArrayList = ArrayList.Synchronized(ReportQSync)
	Private Shared ReportSecureQ As ArrayList = ArrayList.Synchronized(ReportSecureQSync)
	Private ComPort As Integer
	Private LockObj As New Object
	Private SendToInterface_Lock As New clsControllerData
	Public PortInitStatus As String
	Friend NodeNeighborUpdateResponse As Integer
	Private RemoveFailedNodeStatus As Enum_RemoveFailedNodeResult
	Private TransmitQReal As New Queue
	Private TransmitQ As Queue
	Private GettingControllerInfo As Boolean

	Private Const REQUEST As Byte = &H0S
	Public Const POLL_FOR_LEVEL As Integer = -1
	Public LibType As ZW_Constants.ZW_Controller_Types
	Private SOFReset As Stopwatch
	Private HidDevice As USBHID.HIDAccess
	Private AREV_ProcessFrame As New System.Threading.AutoResetEvent(False)
	Private ProcessFrame_Thread As System.Threading.Thread
	'Cooper Wiring
	Friend CooperReplication_DataValid As Boolean
	Friend CooperReplication_Started As Boolean
	Friend CooperReplication_LocStat As Boolean
	Friend CooperReplication_Awake As Boolean
	Friend CooperReplication_ProtocolVer As CooperReplication_VersionEnum
	Friend CooperReplication_Version As Integer
	Friend CooperReplication_Sync_Count As Integer
	Friend CooperReplication_Sync_Prior As Integer
	Friend CooperReplication_Ack_Count As Integer
	Friend CooperReplication_Ack_Prior As Integer
	Friend CooperReplication_NewStartReceived As Boolean
	Friend CooperReplication_OldStartReceived As Boolean
	Friend CooperReplication_LocTherm As Boolean
	Friend CooperReplication_OldStartReceivedTime As Date

	Public Const COOPER_REMOTE_FORMAT_VERSION As Integer = 6
	Public Const COOPER_REMOTE_SIG_1 As Byte = &HA9
	Public Const COOPER_REMOTE_SIG_2 As Byte = &HC5
	Public Const COOPER_REMOTE_OLD_SIG_1 As Byte = &HA5
	Public Const COOPER_REMOTE_OLD_SIG_2 As Byte = &HC7
	Public Const COOPER_REMOTE_SYNC As Byte = &H1S
	Public Const COOPER_REMOTE_ACK As Byte = &H2S
	Public Const COOPER_REMOTE_LOCSTAT As Byte = &H5S
	Public Const COOPER_REMOTE_RESET As Byte = &H6S

	Private CNumDevices As Integer
	Private CNumEvents As Integer
	Private CNumScenes As Integer
	Public Cdevices As Microsoft.VisualBasic.Collection
	Public CScenes As Microsoft.VisualBasic.Collection
	Public CSceneDevices As Microsoft.VisualBasic.Collection
	Public CEvents As Microsoft.VisualBasic.Collection
	Public CTherms As Microsoft.VisualBasic.Collection
	Public CLocations(75) As String
	Public SaveNodeInfoError As String
	Public RestoreNodeInfoError As String
	Private mvarProcessedInitData As Boolean = False
	Private sendBusy As Boolean
	Private FUNC_ID_ZW_SEND_DATA_ABORT_Lock As New Queue
	Friend ZWaveInterfaceName As String = ""


	''' <summary>
	''' Maps the pair (m_ChipType, m_ChipVersion) to a chip name. For example, type 2 with version 1
	''' gives "ZW0201", while type 2 with version 3, or any type above 3, gives "UNKNOWN".
	''' </summary>
	Public ReadOnly Property ZWave_Chip() As String
		Get
			' The local constant equals 1, so this first branch handles chip type 1.
			Const SERIAL_API2 As Byte = 1

			Select Case m_ChipType
				Case SERIAL_API2
					Select Case m_ChipVersion
						Case 2
							Return "ZW0102"
						Case Else
							Return "UNKNOWN"
					End Select
				Case 2
					Select Case m_ChipVersion
						Case 1
							Return "ZW0201"
						Case Else
							Return "UNKNOWN"
					End Select
				Case 3
					Select Case m_ChipVersion
						Case 1
							Return "ZW0301"
						Case Else
							Return "UNKNOWN"
					End Select
				Case Else
					Return "UNKNOWN"
			End Select
		End Get
	End Property

	''' <summary>
	''' Rebuilds the cached node-list string and node count from ZWNodes. GetNodeList and NodeCount
	''' return only what the last successful run stored.
	''' </summary>
	Friend Sub UpdateNodeListCount()
		' The wait pumps UI messages every 10 ms. After 2000 ms it stops waiting and takes the
		' flag over, so two runs can overlap in that case.
		If inUpdateNodeListCount Then
			Dim sw As New Stopwatch : sw.Start() 'Added this in just to stop program problems.
			Do
				Application.DoEvents()
				Thread.Sleep(10)
			Loop Until Not inUpdateNodeListCount Or sw.ElapsedMilliseconds > 2000
		End If
		inUpdateNodeListCount = True
		Dim strTemp As String = "" 'starting at one because node zero is not a real node
		Dim Count As Integer = 0
		Try
			' Index 0 is never counted or listed.
			For i As Integer = 1 To ZWNodes.Length - 1
				' Replacing an empty slot here means the Exists check below cannot fail on
				' Nothing.
				If ZWNodes(i) Is Nothing Then ZWNodes(i) = New NodeInfo(Me)
				If ZWNodes(i).Exists Then
					Count += 1
					' The controller's own node adds to Count but is left out of the string. For
					' example, if nodes 1 (NodeID), 3 and 5 exist, Count is 3 and the list is
					' "3,g;5,g".
					If i <> NodeID Then
						If String.IsNullOrEmpty(strTemp) Then
							strTemp = i.ToString & "," & ZWNodes(i).GenericType
						Else
							strTemp &= ";" & i.ToString & "," & ZWNodes(i).GenericType
						End If
					End If
				End If
			Next
			' The cache is written only when the scan finishes. After an exception the previous
			' list and count remain, and only the flag is cleared.
			mvarNodeList = strTemp
			mvarNodeCount = Count
			inUpdateNodeListCount = False
		Catch ex As Exception
			inUpdateNodeListCount = False
			If gFriendlyName Is Nothing Then gFriendlyName = ""
			WriteMon("Error", "Exception in ZWaveAPI (" & gFriendlyName & "), Node " & Me.NodeID.ToString & " at " & Erl.ToString & " :" & ex.Message, "")
			If (gDebug And 64) = 64 Then fDEBUG_ZW("Exception in ZWaveAPI (" & gFriendlyName & "), Node " & Me.NodeID.ToString & " at " & Erl.ToString & " :" & ex.Message)
		End Try

	End Sub

	Public ReadOnly Property GetNodeList() As String
		Get
			Return mvarNodeList
		End Get
	End Property

	Friend ReadOnly Property NodeCount() As Integer
		Get
			Return mvarNodeCount
		End Get
	End Property

	''' <summary>
	''' Fills all 234 slots, including slot 0, so other code can read any index without a null
	''' check.
	''' </summary>
	Public Sub New()
		Dim i As Integer

		Try
			For i = 0 To ZWNodes.Length - 1
				ZWNodes(i) = New NodeInfo(Me)
			Next
		Catch ex As Exception
			WriteMon("Z-Wave Error", "Exception in creating new instance of ZWaveAPI: " & ex.Message, "")
		End Try
	End Sub
	Public Shared Sub ClearReportBuf()
	End Sub
	Public Shared Sub ClearSecureReportBuf()
	End Sub
	''' <summary>
	''' Timeout is node count times 300 ms, clamped to 5000–30000, or times 900 ms clamped to
	''' 9000–40000 when SentSecure is set. For example, 20 nodes give 6000 ms (18000 ms secure), 3
	''' nodes give 5000 ms, and 50 secure nodes give 45000, clamped to 40000. Returns Nothing on
	''' timeout or exception.
	''' </summary>
	Public Shared Function GetReportBuf(ByVal nodeid As Byte, ByVal function_id As Integer, ByVal MoreMatch() As Byte, Optional ByVal SentSecure As Boolean = False) As Byte()
		Dim ZII As Integer = Global_Vars.gZwave.GetNumberOfNodes
		Dim RptData As ReportData
		Dim sw As New Stopwatch
		Dim index As Integer
		' Declared once per call, so once it is set it stays set for every later entry checked in
		' this call.
		Dim Found1Six As Boolean = False
		Dim starttime As Integer
		If SentSecure Then
			starttime = (ZII * 900)
		Else
			starttime = (ZII * 300)
		End If
		If SentSecure Then
			If starttime > 40000 Then starttime = 40000
			If starttime < 9000 Then starttime = 9000
		Else
			If starttime > 30000 Then starttime = 30000
			If starttime < 5000 Then starttime = 5000
		End If
		If (gDebug And 64) = 64 Then
			fDEBUG_ZW("ENTERING GetReportBuf which has " & ReportQ.Count.ToString & " entries, for node=" & nodeid.ToString & ", Func=" & function_id.ToString & IIf(Not MoreMatch Is Nothing, ", MM=" & Debug_Frame(MoreMatch), "") & ", Secure=" & SentSecure.ToString)
		End If
		sw.Start()
		Try
			While (sw.ElapsedMilliseconds < starttime)
				' Pending wake-ups are handled on every pass, so a long wait does not hold them
				' up.
				If Global_Vars.gZwave.zwWakeUpQ.Count > 0 Then Global_Vars.gZwave.HandleWakeUpQ()
				If ReportQ.Count > 0 Then
					index = 0
					While True
						' The bound is re-read on each step because removals here and inserts from
						' other threads change Count during the scan.
						If index > (ReportQ.Count - 1) Then
							Exit While
						End If
						RptData = CType(ReportQ.Item(index), ReportData)
						' Removing without advancing the index lets the next entry slide into the
						' same position, which is then checked on the next iteration.
						If RptData Is Nothing Then
							ReportQ.RemoveAt(index)
							Application.DoEvents()
							Continue While
						Else
							' Reports older than 120 seconds are discarded while scanning, even
							' when they would match.
							If Now.Subtract(RptData.ReportTime).TotalSeconds > 120 Then
								ReportQ.RemoveAt(index)
								Application.DoEvents()
								Continue While
							End If
						End If
						' A node of 0 ignores ReportNode and matches on function (plus MoreMatch)
						' from any node.
						If nodeid = 0 Then
							If RptData.ReportFunction = function_id Then
								If MoreMatch Is Nothing Then
									' The array's upper bound is ReportBuffer.Length, so it is one
									' byte longer than the buffer and its last byte stays 0. Every
									' return path in both overloads copies the same way.
									Dim retvalue(RptData.ReportBuffer.Length) As Byte
									RptData.ReportBuffer.CopyTo(retvalue, 0)
									ReportQ.RemoveAt(index)
									If (gDebug And 64) = 64 Then
										fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
									End If
									Return retvalue
								ElseIf MoreMatch.Length < 1 Then
									Dim retvalue(RptData.ReportBuffer.Length) As Byte
									RptData.ReportBuffer.CopyTo(retvalue, 0)
									ReportQ.RemoveAt(index)
									If (gDebug And 64) = 64 Then
										fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
									End If
									Return retvalue
								Else
									Dim match As Boolean = True
									' For function 0x60 with more than three match bytes whose
									' first byte is 13 or 6, position 2 is excluded from the
									' comparison below.
									If MoreMatch.Length > 3 Then
										If function_id = &H60 Then
											If OneOfThem(MoreMatch(0)) Then Found1Six = True
										End If
									End If
									For iii As Integer = 0 To MoreMatch.Length - 1
										If iii = 2 And Found1Six = True Then Continue For
										' Match bytes that fall past the end of the buffer are not
										' compared and so count as matching. For example,
										' MoreMatch {&H25, &H03} against buffer {len, &H25}
										' matches.
										If iii + 1 <= RptData.ReportBuffer.Length - 1 Then
											If MoreMatch(iii) <> RptData.ReportBuffer(iii + 1) Then 'added +1 to skip over the length that is at the start of the received buffer
												' At position 0, the values 13 and 6 are treated as
												' equal to each other.
												If iii = 0 And OneOfThem(MoreMatch(iii)) And OneOfThem(RptData.ReportBuffer(iii + 1)) Then Continue For
												match = False
												Exit For
											End If
										End If
									Next
									If match Then
										Dim retvalue(RptData.ReportBuffer.Length) As Byte
										RptData.ReportBuffer.CopyTo(retvalue, 0)
										ReportQ.RemoveAt(index)
										If (gDebug And 64) = 64 Then
											fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.")
										End If
										Return retvalue
									End If
								End If
							End If
						ElseIf RptData.ReportNode = nodeid Then
							' A nonzero node with function 0 returns the oldest remaining entry
							' from that node, whatever its function.
							If function_id = &H0 Then
								Dim retvalue(RptData.ReportBuffer.Length) As Byte
								RptData.ReportBuffer.CopyTo(retvalue, 0)
								ReportQ.RemoveAt(index)
								If (gDebug And 64) = 64 Then
									fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by NODE" & IIf(function_id > &H0, " and FUNCTION.", "."))
								End If
								Return retvalue
							ElseIf function_id = RptData.ReportFunction Then

								If MoreMatch Is Nothing Then
									Dim retvalue(RptData.ReportBuffer.Length) As Byte
									RptData.ReportBuffer.CopyTo(retvalue, 0)
									ReportQ.RemoveAt(index)
									If (gDebug And 64) = 64 Then
										fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
									End If
									Return retvalue
								ElseIf MoreMatch.Length < 1 Then
									Dim retvalue(RptData.ReportBuffer.Length) As Byte
									RptData.ReportBuffer.CopyTo(retvalue, 0)
									ReportQ.RemoveAt(index)
									If (gDebug And 64) = 64 Then
										fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
									End If
									Return retvalue
								Else
									' Same comparison rules as the node-0 branch, applied to
									' entries whose node and function both match.
									Dim match As Boolean = True
									If MoreMatch.Length > 3 Then
										If function_id = &H60 Then
											If OneOfThem(MoreMatch(0)) Then Found1Six = True
										End If
									End If
									For iii As Integer = 0 To MoreMatch.Length - 1
										If iii = 2 And Found1Six = True Then Continue For
										If iii + 1 <= RptData.ReportBuffer.Length - 1 Then
											If MoreMatch(iii) <> RptData.ReportBuffer(iii + 1) Then 'added +1 to skip over the length that is at the start of the received buffer
												If iii = 0 And OneOfThem(MoreMatch(iii)) And OneOfThem(RptData.ReportBuffer(iii + 1)) Then Continue For
												match = False
												Exit For
											End If
										End If
									Next
									If match Then
										Dim retvalue(RptData.ReportBuffer.Length) As Byte
										RptData.ReportBuffer.CopyTo(retvalue, 0)
										ReportQ.RemoveAt(index)
										If (gDebug And 64) = 64 Then
											fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION and ADDITIONAL DATA.")
										End If
										Return retvalue
									End If
								End If

							End If
						End If
						' The index only advances past an entry that is kept, so no entry is
						' skipped after a removal.
						Application.DoEvents()
						index += 1
					End While
				End If
				' After a full pass with no match, the thread sleeps 10 ms before rescanning the
				' whole queue.
				Application.DoEvents()
				Thread.Sleep(10)
			End While
			If (gDebug And 64) = 64 Then
				fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITHOUT a data frame because SW=" & sw.ElapsedMilliseconds.ToString & "ms > " & starttime.ToString & "ms.")
			End If
		Catch ex As Exception
			' An exception ends the wait early and falls through to return Nothing, the same
			' result as a timeout.
			WriteMon("Warning", "Processing Z-Wave response(A) on " & Erl.ToString & ": " & ex.Message, "")
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' Returns True only for the byte values 13 and 6, which the matching code treats as
	''' interchangeable.
	''' </summary>
	Private Shared Function OneOfThem(ByVal bte As Byte) As Boolean
		If bte = 13 Or bte = 6 Then Return True
		Return False
	End Function
	''' <summary>
	''' Uses the same timeout, pruning and copy rules as the MoreMatch overload, but compares only
	''' node and function, never payload bytes.
	''' </summary>
	Public Shared Function GetReportBuf(ByVal nodeid As Byte, ByVal function_id As Integer, Optional ByVal SentSecure As Boolean = False) As Byte()
		Dim ZII As Integer = Global_Vars.gZwave.GetNumberOfNodes
		Dim RptData As ReportData

		Dim sw As New Stopwatch
		Dim index As Integer
		Dim starttime As Integer
		If SentSecure Then
			starttime = (ZII * 900)
		Else
			starttime = (ZII * 300)
		End If
		If SentSecure Then
			If starttime > 40000 Then starttime = 40000
			If starttime < 9000 Then starttime = 9000
		Else
			If starttime > 30000 Then starttime = 30000
			If starttime < 5000 Then starttime = 5000
		End If
		If (gDebug And 64) = 64 Then
			fDEBUG_ZW("ENTERING GetReportBuf which has " & ReportQ.Count.ToString & " entries, for node=" & nodeid.ToString & ", Func=" & function_id.ToString & ", Secure=" & SentSecure.ToString)
		End If
		sw.Start()
		Try
			While (sw.ElapsedMilliseconds < starttime)
				If Global_Vars.gZwave.zwWakeUpQ.Count > 0 Then Global_Vars.gZwave.HandleWakeUpQ()
				If ReportQ.Count > 0 Then
					index = 0
					While True
						If index > (ReportQ.Count - 1) Then
							Exit While
						End If
						RptData = CType(ReportQ.Item(index), ReportData)
						If RptData Is Nothing Then
							ReportQ.RemoveAt(index)
							Application.DoEvents()
							Continue While
						Else
							If Now.Subtract(RptData.ReportTime).TotalSeconds > 120 Then
								ReportQ.RemoveAt(index)
								Application.DoEvents()
								Continue While
							End If
						End If
						If nodeid = 0 Then
							' With node 0, the first unexpired entry with the requested function
							' is taken, whatever its node.
							If RptData.ReportFunction = function_id Then 'node0 generally means a response from stick.
								Dim retvalue(RptData.ReportBuffer.Length) As Byte
								RptData.ReportBuffer.CopyTo(retvalue, 0)
								ReportQ.RemoveAt(index)
								If (gDebug And 64) = 64 Then
									fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by FUNCTION.")
								End If
								Return retvalue
							End If
						Else
							If RptData.ReportNode = nodeid Then
								' The condition reduces to "function_id is 0, or it equals
								' ReportFunction". A function of 0 therefore takes the oldest
								' entry from that node.
								If (function_id <> &H0 And function_id = RptData.ReportFunction) Or function_id = &H0 Then
									Dim retvalue(RptData.ReportBuffer.Length) As Byte
									RptData.ReportBuffer.CopyTo(retvalue, 0)
									ReportQ.RemoveAt(index)
									If (gDebug And 64) = 64 Then
										fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITH a data frame matched by NODE" & IIf(function_id > &H0, " and FUNCTION.", "."))
									End If
									Return retvalue
								End If
							End If
						End If
						' Entries that do not match stay queued for later callers; only matched,
						' null or expired entries are removed.
						Application.DoEvents()
						index += 1
					End While
				End If
				Application.DoEvents()
				Thread.Sleep(10)
			End While
			If (gDebug And 64) = 64 Then
				fDEBUG_ZW(" LEAVING GetReportBuf which has " & ReportQ.Count.ToString & " entries, WITHOUT a data frame because SW=" & sw.ElapsedMilliseconds.ToString & "ms > " & starttime.ToString & "ms.")
			End If
		Catch ex As Exception
			WriteMon("Warning", "Processing Z-Wave response(B) on " & Erl.ToString & ": " & ex.Message, "")
		End Try
		Return Nothing
	End Function
	Public m_ControllerMode As controller_mode_values
	Public m_replicationStatus As replication_status_values
	Public m_resetstatus As reset_status_values
End Class
