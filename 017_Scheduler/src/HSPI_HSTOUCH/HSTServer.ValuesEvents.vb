' Answers client commands for cameras, device values, events and music zones. Each handler reads
' its arguments from Command_Data (parms, parts or dataArray), builds a reply and sends it through
' Command_Args.sender.SendData as the request id, a "|" and the payload, ended by Chr(2). Camera
' records use Chr(3) between fields and Chr(4) after each record, event records use Chr(6), and
' music replies use "|", "/" and "//". State is shared with the rest of the class: the camera
' lists, hsiface and the MusicPlugs and MusicAPIs collections, which MusicCount refreshes through
' Get_Music_Plugs and MusicZoneCount only reads.
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports Scheduler.HSPI_HSTOUCH.COMMANDS

Namespace HSPI_HSTOUCH
	Partial Friend Class HSTServer

		'Camera Commands
		Protected Sub OtherCommand_CamerasGetList(ByVal Command_Args As Command_Data)
			Try

				' One lock on the Foscam list's SyncRoot covers the walks over both the Foscam and
				' the manual camera lists. The reply is sent only after the lock is released.
				SyncLock HST_Server.FoscamAccess.CamList.SyncRoot
					If FoscamAccess.CamList.Count > 0 Then
						' Each camera becomes ten Chr(3)-separated fields: its name, its view URL
						' and the start and stop pan URLs for right, left, up and down. A Chr(4)
						' closes each record, so two cameras give two records of ten fields each.
						For Each de As DictionaryEntry In FoscamAccess.CamList
							Dim cam As FoscamFinder.CamDesc = de.Value
							Command_Args.sRet &= cam.CamName & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURL(cam) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_UP_START, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True, cam.CamMAC) & Chr(3)
							Command_Args.sRet &= HST_Server.FoscamAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True, cam.CamMAC) & Chr(4)
						Next
					End If

					' Manual cameras use the same ten-field layout as the Foscam cameras. Their
					' URLs are looked up by name only, without a MAC address.
					For Each de As DictionaryEntry In ManualCameraAccess.CamList
						Dim cam As ManualCamera.CamDescManual = de.Value
						Command_Args.sRet &= cam.CamName & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURL(cam.CamName) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_RIGHT_START, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_RIGHT_STOP, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_LEFT_START, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_LEFT_STOP, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_UP_START, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_UP_STOP, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_DOWN_START, True) & Chr(3)
						Command_Args.sRet &= HST_Server.ManualCameraAccess.GetURLPan(cam.CamName, FoscamFinder.PanCommand.PAN_DOWN_STOP, True) & Chr(4)
					Next
				End SyncLock

				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
			Catch ex As Exception
				WriteDebug("Error getting camera info: " & ex.Message)
				' Whatever records were built before the exception are still sent, so the client
				' may get a partial list.
				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
			End Try
		End Sub
		Protected Sub DeviceCommand_GetDeviceValue(ByVal Command_Args As Command_Data)
			Try
				Dim ref As Integer
				Try
					' The whole parameter must be an integer. Input such as "" or "12a" fails here
					' and gets an empty reply.
					ref = Convert.ToInt32(Command_Args.parms.Trim())
				Catch ex As Exception
					WriteMon("HSTouch Server", "Error in GetDeviceValue (Bad parameter):" & ex.Message, "", 0, "HomeSeer", 0, True)
					Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
					Exit Sub
				End Try
				Command_Args.sRet = ""
				' DeviceValueEx returns a Double, and ToString formats it with the current
				' culture. If this call throws, the outer Catch only logs and no reply is sent.
				Dim theValue As Double = hsiface.DeviceValueEx(ref)
				Command_Args.sRet = theValue.ToString
				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
			Catch ex As Exception
				WriteMon("HSTouch Server Error", "Exception in GetDeviceValue: " & ex.Message, "", 0, "HomeSeer", 0, True)
			End Try
		End Sub
		Protected Sub DeviceCommand_SetDeviceValue(ByVal Command_Args As Command_Data)
			Dim ref As Integer
			Dim value As Double

			Try
				' parms is expected as "ref|value", for example "123|40".
				Command_Args.dataArray = Split(Command_Args.parms, "|")
			Catch ex As Exception
				Command_Args.dataArray = Nothing
			End Try
			If Command_Args.dataArray Is Nothing Then
				WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True)
				Command_Args.sender.SendData(Command_Args.id & "|" & "SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
				Exit Sub
			Else
				' UBound < 1 means fewer than two fields, so a lone "123" is rejected.
				If UBound(Command_Args.dataArray) < 1 Then
					WriteMon("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True)
					Command_Args.sender.SendData(Command_Args.id & "|" & "SetDeviceValue was not provided with a complete set of parameters." & Chr(2))
					Exit Sub
				End If
			End If

			Try
				' Val reads only the leading number, so "12abc" gives 12 and non-numeric text
				' gives 0. The result is then narrowed to Integer.
				ref = Val(Command_Args.dataArray(0).Trim())
			Catch ex As Exception
			End Try
			Try
				value = Convert.ToDouble(Val(Command_Args.dataArray(1).Trim()))
			Catch ex As Exception
				WriteMon("HSTouch Server Error", "SetDeviceValue was given an invalid device value parameter.", "", 0, "HomeSeer", 0, True)
				Command_Args.sender.SendData(Command_Args.id & "|" & "SetDeviceValue was given an invalid device value parameter." & Chr(2))
				Exit Sub
			End Try

			' There are three ways to apply the value. A ranged control takes the value directly;
			' 9000 toggles the device; any other value runs the control whose ControlValue matches
			' it exactly.
			Dim c_array() As CAPI.CAPIControl = hsiface.CAPIGetControl(ref)
			If c_array IsNot Nothing Then
				Dim bSet As Boolean = False
				For Each c As CAPI.CAPIControl In c_array
					' The first non-null control that has a Range gets the requested value and is
					' executed, and no other strategy is tried. For example, a dimmer slider
					' receives 40 as is.
					If c IsNot Nothing AndAlso c.Range IsNot Nothing Then
						c.ControlValue = value
						If hsiface.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
							WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
						End If
						bSet = True
						Exit For
					End If
				Next
				If Not bSet Then
					If value = 9000 Then
						'special value to toggle devices
						Dim cur_value As Double = hsiface.DeviceValue(ref)
						For Each c As CAPI.CAPIControl In c_array
							If c IsNot Nothing AndAlso c.ControlValue = cur_value Then
								' An On or Dim control leads to the first Off-use control in the
								' pairs, and an Off control leads to the first On-use control. For
								' example, a current value of 0 that matches an Off control runs
								' the On control.
								If (c.ControlUse = HomeSeerAPI.ePairControlUse._On) Or (c.ControlUse = HomeSeerAPI.ePairControlUse._Dim) Then
									For Each c2 As CAPI.CAPIControl In c_array
										If c2.ControlUse = ePairControlUse._Off Then
											If hsiface.CAPIControlHandler(c2) <> CAPI.CAPIControlResponse.All_Success Then
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
											End If
											bSet = True
											Exit For
										End If
									Next
								ElseIf c.ControlUse = HomeSeerAPI.ePairControlUse._Off Then
									For Each c3 As CAPI.CAPIControl In c_array
										If c3.ControlUse = ePairControlUse._On Then
											If hsiface.CAPIControlHandler(c3) <> CAPI.CAPIControlResponse.All_Success Then
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
											End If
											bSet = True
											Exit For
										End If
									Next
								End If
								If bSet Then Exit For
								' If no opposite was found by ControlUse, it falls back to control
								' labels compared case-insensitively: "on" runs the "off" control
								' and "off" runs the "on" control. Every branch then leaves the
								' outer loop, so only the first control matching the current value
								' is considered.
								If c.Label.ToLower = "on" Then
									For Each c2 As CAPI.CAPIControl In c_array
										If c2.Label.ToLower = "off" Then
											If hsiface.CAPIControlHandler(c2) <> CAPI.CAPIControlResponse.All_Success Then
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
											End If
											Exit For
										End If
									Next
									Exit For
								ElseIf c.Label.ToLower = "off" Then
									For Each c3 As CAPI.CAPIControl In c_array
										If c3.Label.ToLower = "on" Then
											If hsiface.CAPIControlHandler(c3) <> CAPI.CAPIControlResponse.All_Success Then
												WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
											End If
											Exit For
										End If
									Next
									Exit For
								Else
									Exit For
								End If
							End If
						Next
					Else
						For Each c As CAPI.CAPIControl In c_array
							' A control runs only when its ControlValue equals the requested value
							' exactly. If nothing matches, nothing is executed.
							If c IsNot Nothing AndAlso c.ControlValue = value Then
								If hsiface.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
									WriteMon("Warning", "HSTouch was not able to control device with reference number " & ref.ToString, "", 0, "HomeSeer", 0, True)
								End If
								Exit For
							End If
						Next
					End If
				End If
			End If


			' Success is reported whether or not any control ran. Failures from CAPIControlHandler
			' are only written to the log.
			ReplySuccess(Command_Args)
		End Sub

		Protected Sub EventCommand_GetAllEvents(ByVal Command_Args As Command_Data)
			WriteDebug("Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)
			Try
				Dim events() As strEventData = hsiface.Event_Info_All()
				For e_index As Integer = 0 To events.Length - 1
					Dim event_db As strEventData = events(e_index)
					Try
						' A Chr(6) is placed before every record except the first, and another is
						' appended after the loop. For example, two events give "rec1␆rec2␆".
						If Command_Args.sRet.Trim <> "" Then
							Command_Args.sRet &= Chr(6)
						End If
						' Each record has seven fields: a constant "1", the name, the group, the
						' reference, two constant "0" fields and the last-triggered time.
						Command_Args.sRet &= "1" & Chr(3)
						Command_Args.sRet &= event_db.Event_Name & Chr(3)
						Command_Args.sRet &= event_db.GroupName & Chr(3)
						Command_Args.sRet &= event_db.Event_Ref.ToString & Chr(3)
						Command_Args.sRet &= "0" & Chr(3)
						Command_Args.sRet &= "0" & Chr(3)
						' An exception partway through a record is swallowed, so that record may
						' be left with only some of its fields.
						Command_Args.sRet &= event_db.Last_Triggered.ToString
					Catch ex As Exception
					End Try
				Next
				Command_Args.sRet &= Chr(6)
				Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
			Catch ex As Exception
				' An empty payload is sent first, then the failure is logged.
				Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
				WriteDebug("Exception in GetAllEvents: " & ex.Message)
				WriteMon("HSTouch Server", "Error getting events, do you have more than one event configured in HomeSeer?", "", 0, "HomeSeer", 0, True)
			End Try
		End Sub


		Protected Sub EventCommand_TriggerEvent(ByVal Command_Args As Command_Data)
			Dim ref As Integer, test As Integer
			Try
				Command_Args.dataArray = Split(Command_Args.parms, "|")
			Catch ex As Exception
				Command_Args.dataArray = Nothing
			End Try
			If Command_Args.dataArray IsNot Nothing Then
				' Each error message carries a number in parentheses, so the client can tell which
				' check failed.
				If UBound(Command_Args.dataArray) < 0 Then
					WriteMon("HSTouch Server Error", "(1) TriggerEvent was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True)
					Command_Args.sender.SendData(Command_Args.id & "|" & "(1) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
					Exit Sub
				End If
			Else
				WriteMon("HSTouch Server Error", "(2) TriggerEvent was not provided with a complete set of parameters.", "", 0, "HomeSeer", 0, True)
				Command_Args.sender.SendData(Command_Args.id & "|" & "(2) TriggerEvent was not provided with a complete set of parameters." & Chr(2))
				Exit Sub
			End If
			Try
				' Non-numeric or failing input becomes 0, and the ref < 1 check below rejects it.
				ref = Val(Command_Args.dataArray(0).Trim())
			Catch ex As Exception
				ref = 0
			End Try
			If ref < 1 Then
				WriteMon("HSTouch Server Error", "(3) TriggerEvent was passed an invalid event reference.", "", 0, "HomeSeer", 0, True)
				Command_Args.sender.SendData(Command_Args.id & "|" & "(3) TriggerEvent was passed an invalid event reference." & Chr(2))
				Exit Sub
			End If
			Try
				' An exception from TriggerEventByRef is mapped to 0.
				test = hsiface.TriggerEventByRef(ref)
			Catch ex As Exception
				test = 0
			End Try
			If Not test Then
				WriteMon("HSTouch Server Error", "(6) TriggerEvent failed.", "", 0, "HomeSeer", 0, True)
				Command_Args.sender.SendData(Command_Args.id & "|" & "(6) TriggerEvent failed." & Chr(2))
				Exit Sub
			End If
			ReplySuccess(Command_Args)

		End Sub

		'Music Commands
		Protected Sub MusicCommand_MusicCount(ByVal Command_Args As Command_Data)
			Dim zone_index As Integer
			Dim music_hold As clsMusicAPIHold

			Get_Music_Plugs()
			' If either collection is Nothing, the handler returns without sending any reply.
			If MusicPlugs Is Nothing Or MusicAPIs Is Nothing Then Exit Sub

			If MusicAPIs.Count = 0 Then
				' With no music APIs the reply is "0|0".
				Command_Args.sender.SendData(Command_Args.id & "|" & "0|0" & Chr(2))
				Exit Sub
			End If

			Try
				If MusicAPIs.Count < 1 Then
					Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & Chr(2))
					Exit Sub
				Else
					Dim zone_list As String = ""
					For zone_index = 0 To MusicAPIs.Count - 1
						music_hold = MusicAPIs.GetByIndex(zone_index)
						' A Nothing entry jumps to the bad_zone label at the end of the loop body,
						' so it is skipped without adding a separator.
						If music_hold Is Nothing Then GoTo bad_zone
						Dim zone_string As String = music_hold.APIName

						If zone_list.Trim = "" Then
							' Each zone is written as APIName/PINum/APINum/PIName, and zones are
							' joined by "|". For example, one API gives "id|1|1|Kitchen/1/2/X".
							' The client has to take the first two "|" fields as counts and treat
							' the rest as zones.
							zone_list = zone_string & "/" & music_hold.PINum.ToString & "/" & music_hold.APINum & "/" & music_hold.PIName
						Else
							zone_list &= "|" & zone_string & "/" & music_hold.PINum.ToString & "/" & music_hold.APINum & "/" & music_hold.PIName
						End If
bad_zone:
					Next
					Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString & "|" & MusicAPIs.Count.ToString & "|" & zone_list & Chr(2))
				End If
			Catch ex As Exception
				Command_Args.sender.SendData(Command_Args.id & "|" & "0|0" & Chr(2))
				WriteMon("HSTouch Server Warning", "Could not execute remote command MusicCount: " & ex.Message, "", 0, "HomeSeer", 0, True)
			End Try
		End Sub

		Protected Sub MusicCommand_MusicZoneCount(ByVal Command_Args As Command_Data)
			Dim zone_index As Integer
			Try
				' parts(1) is read as an index into MusicPlugs. Non-numeric text yields 0 through
				' Val, and a missing part yields -1, which the check below rejects.
				zone_index = Val(Command_Args.parts(1).Trim)
			Catch
				zone_index = -1
			End Try
			If zone_index < 0 Then
				' Error replies keep the "count| " shape with a space where the zone names would
				' be.
				Command_Args.sender.SendData(Command_Args.id & "|0| " & Chr(2))
				Exit Sub
			End If
			Dim mplug As MusicPlug = Nothing
			Try
				mplug = MusicPlugs.GetByIndex(zone_index)
			Catch
				mplug.MZone = Nothing
			End Try
			If mplug.MZone Is Nothing Then
				Command_Args.sender.SendData(Command_Args.id & "|0| " & Chr(2))
				Exit Sub
			End If
			Dim zone_cnt As Integer
			Try
				zone_cnt = mplug.MZone.GetZoneCount
			Catch
				zone_cnt = 0
			End Try
			If zone_cnt < 1 Then
				Command_Args.sender.SendData(Command_Args.id & "|" & zone_cnt.ToString & "| " & Chr(2))
				Exit Sub
			End If
			Dim zone_names() As String
			Try
				zone_names = mplug.MZone.GetZoneNames
			Catch
				zone_names = Nothing
			End Try
			If zone_names Is Nothing Then
				Command_Args.sender.SendData(Command_Args.id & "|" & zone_cnt.ToString & "| " & Chr(2))
				Exit Sub
			End If
			' The reply is the zone count followed by the names joined by "//", for example
			' "id|2|Den//Patio".
			Dim zone_names_str As String = Join(zone_names, "//")
			Command_Args.sender.SendData(Command_Args.id & "|" & zone_cnt.ToString & "|" & zone_names_str & Chr(2))
		End Sub



	End Class
End Namespace
