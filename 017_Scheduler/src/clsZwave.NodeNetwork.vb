' Splits a comma-separated list of Z-Wave node IDs into groups by the interface that serves each
' node, and sends one raw multicast per group. It also reads manufacturer reports into the
' matching device record and classifies devices by their stored manufacturer, product type and
' product ID. NodeChangeEvent hands events to one background worker through a shared queue and
' auto-reset event. The worker is started or restarted on demand and drains the queue one item per
' pass.
Imports Zensys
Partial Public Class clsZwave
	Inherits System.MarshalByRefObject

#Region "Node Network Functions"
	''' <summary>
	''' With no remote networks, every valid node goes to gZwave.zwave1. Otherwise nodes are grouped
	''' by GetInterfaceZWAPI. For example, "3,5,7", where 3 and 7 map to interface A and 5 to B,
	''' yields A with Nodes "3,7" and B with Nodes "5".
	''' </summary>
	Friend Function MatchNodesToZWAPI(ByVal NodeList As String) As ZWAPINodes()
		' An empty list still returns one entry, with empty Nodes, so callers always get a
		' non-empty array here.
		If String.IsNullOrEmpty(NodeList) Then
			Dim obj(0) As ZWAPINodes
			obj(0) = New ZWAPINodes
			obj(0).Nodes = ""
			obj(0).ZWAPI = gZwave.zwave1
			obj(0).colNodes = New List(Of String)
			Return obj
		End If
		Dim colAPI As List(Of ZWAPINodes)
		Dim NewAPI As Boolean
		Dim NodeStrArray() As String
		Dim Nodeid As Integer
		Dim RootNode As ZwaveAPI
		Dim tmpAPI As ZWAPINodes

		' A missing or empty remote collection both mean every node goes to the local interface.
		Dim NoRemoteNetworks As Boolean = False
		If (gZwaveRemoteCol Is Nothing) Then
			NoRemoteNetworks = True
		ElseIf (gZwaveRemoteCol.Count < 1) Then
			NoRemoteNetworks = True
		End If
		If NoRemoteNetworks Then
			'No Remote Network specified... so just one ZW_API
			Dim obj(0) As ZWAPINodes
			obj(0) = New ZWAPINodes
			obj(0).Nodes = NodeList
			obj(0).ZWAPI = gZwave.zwave1
			obj(0).colNodes = New List(Of String)
			NodeStrArray = Split(NodeList, ",")
			For ii As Integer = 0 To NodeStrArray.Length - 1
				Try
					' Val turns non-numeric text into 0, and ValidNode then decides whether that
					' node is kept.
					Nodeid = Val(NodeStrArray(ii).Trim)
				Catch ex As Exception
					Nodeid = 0
				End Try
				If ValidNode(Nodeid) Then
					obj(0).colNodes.Add(Nodeid.ToString)
				End If
			Next
			Return obj
		End If

		colAPI = New List(Of ZWAPINodes)
		Dim FoundAPI As Boolean = False
		NodeStrArray = Split(NodeList, ",")
		For ii As Integer = 0 To NodeStrArray.Length - 1
			Try
				Nodeid = Val(NodeStrArray(ii).Trim)
			Catch ex As Exception
				Nodeid = 0
			End Try
			If ValidNode(Nodeid) Then

				RootNode = Nothing
				Try
					' A lookup failure and a Nothing result are treated the same: the node is
					' dropped from every group.
					RootNode = ZWave_Utils.GetInterfaceZWAPI(Nodeid)
				Catch ex As Exception
					RootNode = Nothing
				End Try

				If (Not RootNode Is Nothing) Then
					If (colAPI.Count = 0) Then
						'Always add the first one
						tmpAPI = New ZWAPINodes
						tmpAPI.Nodes = Nodeid.ToString
						tmpAPI.ZWAPI = RootNode
						tmpAPI.colNodes = New List(Of String)
						tmpAPI.colNodes.Add(Nodeid.ToString)
						colAPI.Add(tmpAPI)
					Else
						FoundAPI = False
						' Scans every group and appends the node to the group whose interface
						' Equals RootNode.
						For idx As Integer = 0 To colAPI.Count - 1
							Dim ZWN As ZWAPINodes = colAPI(idx)
							If (Not ZWN.ZWAPI Is Nothing) Then
								If (ZWN.ZWAPI.Equals(RootNode)) Then
									FoundAPI = True
									ZWN.Nodes = ZWN.Nodes & "," & Nodeid.ToString
									If (ZWN.colNodes Is Nothing) Then ZWN.colNodes = New List(Of String)
									ZWN.colNodes.Add(Nodeid.ToString)
									' Writing the entry back keeps the change if ZWAPINodes is a
									' value type.
									colAPI(idx) = ZWN
								End If
							End If
						Next
						If (Not FoundAPI) Then
							tmpAPI = New ZWAPINodes
							tmpAPI.Nodes = Nodeid.ToString
							tmpAPI.ZWAPI = RootNode
							tmpAPI.colNodes = New List(Of String)
							tmpAPI.colNodes.Add(Nodeid.ToString)
							colAPI.Add(tmpAPI)
						End If
					End If
				End If
			End If
		Next
		Return colAPI.ToArray
	End Function

	''' <summary>
	''' Returns False for an empty list, before Z-Wave is initialised, when any group send returns
	''' nonzero, or on an exception.
	''' </summary>
	Friend Function SendRawBytesLocalMulti(ByVal NodeList As String, ByVal byteData() As Byte, ByVal Length As Integer, ByVal NoSingleCasts As Boolean) As Boolean

		Dim rootAPI As ZwaveAPI = Nothing
		Dim Retval As Integer
		Dim nodeAPI() As ZWAPINodes
		Dim TransOpt As ZwaveAPI.transmit_options_values
		Dim RetVal2 As Boolean
		RetVal2 = True

		' Bit 64 of gDebug turns on raw send tracing.
		If ((gDebug And 64) = 64) Then
			fDEBUG_ZW_RAW("SEND RAW BYTES LOCAL MULTICAST, nodeid: " & NodeList)
		End If

		If (String.IsNullOrEmpty(NodeList)) Then Return False
		If (gZwaveInitialized = False) Then Return False
		' NoSingleCasts picks the auto-route option alone. Otherwise the default
		' route-with-acknowledge option is used.
		If (NoSingleCasts) Then
			TransOpt = ZwaveAPI.transmit_options_values.TRANSMIT_OPTION_AUTO_ROUTE
		Else
			TransOpt = ZwaveAPI.transmit_options_values.DEFAULT_OPTION_ROUTE_ACK
		End If
		Try
			' The report buffer is cleared before any group is sent.
			ZwaveAPI.ClearReportBuf()
			nodeAPI = MatchNodesToZWAPI(NodeList)
			'Send to one or more nodes...
			If (Not nodeAPI Is Nothing) Then
				If (nodeAPI.Length > 0) Then
					For ii As Integer = 0 To nodeAPI.Length - 1
						If (Not nodeAPI(ii).ZWAPI Is Nothing) Then
							' Entries with no interface or an empty node string are skipped and do
							' not affect the result.
							If (Not String.IsNullOrEmpty(nodeAPI(ii).Nodes)) Then
								Retval = nodeAPI(ii).ZWAPI.API_SendRawMulti(nodeAPI(ii).Nodes, byteData, Length, TransOpt)
								If (Not Retval = 0) Then RetVal2 = False
							End If
						End If
					Next
				End If
			End If
		Catch ex1 As System.Threading.ThreadAbortException
		Catch ex As Exception
			WriteMon("Error", "Sending Z-Wave data (C): " & ex.Message, "")
			RetVal2 = False
		End Try

		Return RetVal2

	End Function

#End Region

	''' <summary>
	''' Byte 4 of the frame is the node ID. The payload copied for SaveManufacID starts at byte 6.
	''' </summary>
	Public Sub Handle_Manufacturer_Report(ByVal frame() As Byte)

		Dim FoundNode As Boolean
		WriteMon("Z-Wave", "Z-Wave Manufacturer report for node " & frame(4), "")

		Dim DLIST As clsDeviceEnumeration, DV As Scheduler.Classes.DeviceClass = Nothing
		DLIST = DV_Request(DeviceList_Request.Get_Enumerator, "")

		Dim NodeID As Integer = frame(4)
		Dim FrameData(UBound(frame) - 5) As Byte
		Array.Copy(frame, 6, FrameData, 0, UBound(frame) - 5)


		Try
			If (NodeID > 0) Then
				' Returns without saving when the device list is empty.
				If (DeviceListSL.Count = 0) Then Exit Sub
				' Walks the enumerator until the first device whose zwave_nodeid matches. Node 0
				' is never searched for.
				Do While (Not DLIST.Finished)
					DV = DLIST.GetNext
					If (DV Is Nothing) Then Continue Do
					If (DV.zwave_nodeid = NodeID) Then
						FoundNode = True
						Exit Do
					End If
				Loop
			End If
		Catch ex As System.Threading.ThreadAbortException
		Catch ex As Exception
			WriteMon("Error", "Z-Wave manufacturer report experienced an error: " & ex.Message, "")
		End Try

		' Saves only on a match, outside the Try, so a failure while searching leaves FoundNode
		' False unless a match was already set.
		If (FoundNode) Then
			SaveManufacID(DV, FrameData)
		End If
	End Sub

	Friend Function IsDanfossANYTHING(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean
		If (dv Is Nothing) Then Return False
		' Manufacturer ID 2 alone decides the result, whatever the product fields hold.
		If (dv.zwave_MFG_ID = 2) Then
			Return True
		Else
			Return False
		End If

	End Function
	Friend Function IsDanfossRadiator(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean
		If (dv Is Nothing) Then Return False
		If (dv.zwave_MFG_ID = 2) Then
			' Product type 100 here is decimal, not hex.
			If (dv.zwave_MFG_Prod_Type = 100) Then Return True
		End If
		Return False
	End Function
	Friend Function IsDanfossRETBZ(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean
		If (dv Is Nothing) Then Return False
		If (dv.zwave_MFG_ID = 2) Then
			' The two checks below split product type &H8004 by product ID, so an ID of exactly
			' &HFFF matches neither.
			If (dv.zwave_MFG_Prod_Type = &H8004 And dv.zwave_MFG_Prod_ID < &HFFF) Then Return True
		End If
		Return False
	End Function
	Friend Function IsDanfossRXZ(ByRef dv As Scheduler.Classes.DeviceClass) As Boolean
		If (dv Is Nothing) Then Return False
		If (dv.zwave_MFG_ID = 2) Then
			If (dv.zwave_MFG_Prod_Type = &H8004 And dv.zwave_MFG_Prod_ID > &HFFF) Then Return True
		End If
		Return False
	End Function

#Region "Raise On Main... and wrapper to simplify things."

	''' <summary>
	''' Creates the event and queue on first use. Starts a new worker when none exists or the
	''' previous one has ended. Then queues the event and signals the worker.
	''' </summary>
	Public Sub NodeChangeEvent(ByVal NodeID As Integer, ByVal Level_or_Duration As Integer, ByVal Scene_ID As Integer, ByVal Command_Class As Zensys.ZWave.CommandClasses.Types, ByVal InterfaceNode As Integer, ByVal PayLoad() As Byte)

		Dim StartThread As Boolean
		If AREV_NodeChangeEvent Is Nothing Then AREV_NodeChangeEvent = New System.Threading.AutoResetEvent(False)
		If NodeChangeEvent_Queue Is Nothing Then NodeChangeEvent_Queue = New Queue

		StartThread = False
		If Not (NodeChangeEvent_Thread Is Nothing) Then
			If Not NodeChangeEvent_Thread.IsAlive Then
				StartThread = True
			End If
		Else
			StartThread = True
		End If
		If StartThread Then
			NodeChangeEvent_Thread = New System.Threading.Thread(AddressOf NodeChangeEvent_Proc)
			NodeChangeEvent_Thread.Name = "NodeChangeEvent Thread"
			NodeChangeEvent_Thread.Start()
		End If


		Dim NC As New clsNodeChangeEvent
		NC.NodeID = NodeID
		NC.Level_Or_Duration = Level_or_Duration
		NC.Scene_ID = Scene_ID
		NC.Command_Class = Command_Class
		NC.InterfaceNode = InterfaceNode
		NC.Payload = PayLoad

		' The queue is locked because the worker dequeues from another thread.
		SyncLock NodeChangeEvent_Queue
			NodeChangeEvent_Queue.Enqueue(NC)
		End SyncLock
		' Set after enqueueing so the waiting worker wakes and finds the item.
		AREV_NodeChangeEvent.Set()
	End Sub

	''' <summary>
	''' Runs until an exception leaves the loop. Each pass handles at most one queued event.
	''' </summary>
	Private Sub NodeChangeEvent_Proc()
		Dim QueueEmpty As Boolean = False

		' Reading the thread name can fail, and the catch blocks then register the thread anyway.
		If (ThreadLogging) Then
			Try
				Try
					If (System.Threading.Thread.CurrentThread.Name Is Nothing) Then AddSystemThread(System.Threading.Thread.CurrentThread)
				Catch ex As Exception
					AddSystemThread(System.Threading.Thread.CurrentThread)
				End Try
				Try
					If (System.Threading.Thread.CurrentThread.Name.Trim = "") Then AddSystemThread(System.Threading.Thread.CurrentThread)
				Catch ex As Exception
					AddSystemThread(System.Threading.Thread.CurrentThread)
				End Try
			Catch ex As Exception
			End Try
		End If

		Try
			Do
				Dim NOTIF As clsNodeChangeEvent
				If (NodeChangeEvent_Queue IsNot Nothing) Then
					Dim fGot As Boolean = False
					SyncLock NodeChangeEvent_Queue
						If (NodeChangeEvent_Queue.Count > 0) Then NOTIF = NodeChangeEvent_Queue.Dequeue : fGot = True
					End SyncLock
					If fGot Then
						' Events with a Nothing payload are dequeued and dropped without
						' processing.
						If (NOTIF.Payload IsNot Nothing) Then
							'Process the NOTIF
							NodeChangeEvent_Real(NOTIF.NodeID, NOTIF.Level_Or_Duration, NOTIF.Scene_ID, NOTIF.Command_Class, NOTIF.InterfaceNode, NOTIF.Payload)
						End If
					End If
				End If


				QueueEmpty = False
				If (NodeChangeEvent_Queue IsNot Nothing) Then
					If (NodeChangeEvent_Queue.Count < 1) Then QueueEmpty = True
				Else
					QueueEmpty = True
				End If
				' The 20-second timeout makes the worker re-check the queue even if a signal is
				' missed.
				If QueueEmpty Then AREV_NodeChangeEvent.WaitOne(20000, False)
			Loop
		Catch ex As System.Threading.ThreadAbortException
		Catch ex As Exception
			WriteMon("Z-Wave", "Exception processing Node change events: " & ex.Message, "")
		End Try
	End Sub
#End Region


End Class
