' Handles commands that arrive from HSTouch clients, and disconnects or broadcasts to the
' connected clients. HandleRcvCommandQ first checks for a retried transaction id, then branches on
' the command type. CONNECT names the client and drops an older connection with the same name and
' IP. COMMAND routes on the first tab-separated word to handler methods. DISCONNECT closes the
' connection. Some command words run for any client, while the rest need the sender to be
' authenticated. Every walk over the shared ClientTable holds its SyncRoot lock.
Imports System.Net.Sockets
Imports System.Management
Imports System.Data.SQLite
Imports HomeSeerAPI
Imports HSCF.Serial
Imports HSCF.Communication
Imports Newtonsoft.Json
Imports System.Net.Mail

Namespace HSPI_HSTOUCH
Partial Friend Class HSTServer

#Region "Handle Commands from Client(s)"

	''' <summary>
	''' Replies are framed as id, "|", payload and Chr(2). COMMAND_NOACK goes through exactly the
	''' same path as COMMAND.
	''' </summary>
	Protected Sub HandleRcvCommandQ(ByVal Command_Args As Command_Data, ByRef sender As ClientConnection)
		Try
			' The retry check runs before any dispatch, so a repeated id is answered again but its
			' command, such as setdevicevalue, is not run a second time.
			If Command_Args.sender.Last_OK_Trans_ID = Command_Args.id Then
				'Auto reply with the previously returned buffer (any previous return data is ignored because the client did not receive the first response)
				ReplySuccess(Command_Args)
				WriteMon("HSTouch Server Warning", "Client command retry", "")
				Exit Sub
			End If

			' The type is trimmed and upper-cased, so " connect" matches CONNECT. Types other than
			' the three cases fall through with no reply.
			Select Case Command_Args.cmd_type.Trim.ToUpper
				Case "CONNECT"
					' AUTHENTICATE under CONNECT is answered at once, without naming the client or
					' touching ClientTable.
					If Command_Args.cmd.ToUpper = "AUTHENTICATE" Then
						Command_Args.sender.SendData(Command_Args.id & "|ok" & Chr(2))
						Exit Sub
					End If

					If Command_Args.parms Is Nothing Then Command_Args.parms = ""
					WriteDebug("CONNECT from client: " & Command_Args.parms.Trim)
					Console.WriteLine("CONNECT from client: " & Command_Args.parms.Trim & " IP:" & sender.RemoteIPAddress.ToString)

					' An empty client name returns without sending "ok", so the client gets no
					' reply.
					If Command_Args.parms.Trim = "" Then
						WriteMon("HSTouch Server Warning", "Client connect request without a client name.", "")
						Exit Sub
					Else
						' The name field is colon-separated. For example, "Den:Tablet:1:3.0:2"
						' gives Name "Den:Tablet", type 1, version "3.0" and platform 2. Only the
						' first two parts form the name.
						If Command_Args.parms.Trim.Contains(":") = True Then
							Dim parts As String() = Split(Command_Args.parms.Trim, ":")
							Command_Args.sender.Name = parts(0).Trim & ":" & parts(1).Trim
							WriteMon("HSTouch Server", "Client " & parts(0).Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") named " & parts(1).Trim & " has CONNECTED.", "")
							' UBound above 3 means at least five parts. With two to four parts,
							' type, version and platform are left unset. A non-numeric type or
							' platform makes CInt throw into the outer catch, and then no "ok" is
							' sent.
							If UBound(parts) > 3 Then
								Command_Args.sender.Client_Type = CInt(parts(2).Trim)
								Command_Args.sender.Client_Version = parts(3).Trim
								Command_Args.sender.Client_Platform = CInt(parts(4).Trim)
								If Command_Args.sender.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer Then
									Try
										' A Designer client needs a sixth part equal to one of the
										' two tags. When the sixth part is missing, the index
										' error lands in the catch, which disconnects just like a
										' wrong tag.
										If parts(5) = "CYNOREL" Or parts(5) = "HS4" Then
										Else
											WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.", "")
											Command_Args.sender.Disconnect()
										End If
									Catch ex As Exception
										WriteMon("HSTouch Server", "ERROR: The version of HSTouch Designer you are using to connect is not supported, please update your Designer.", "")
										Command_Args.sender.Disconnect()

									End Try
								Else

									' Non-Designer clients that send the full field set get a
									' SpeakerClient that holds the client's IP and is initialised
									' with the second name part.
									Command_Args.sender.Speaker = New SpeakerClient
									If Not Command_Args.sender.Speaker Is Nothing Then
										Command_Args.sender.Speaker.client_ip = Command_Args.sender.RemoteIPAddress.ToString
										Command_Args.sender.Speaker.Init(parts(1).Trim)
										Command_Args.sender.Speaker.client_name = Command_Args.sender.Name
									End If
								End If
							End If
						Else
							Command_Args.sender.Name = Command_Args.parms.Trim
							WriteMon("HSTouch Server", "Client " & Command_Args.parms.Trim & " (" & Command_Args.sender.RemoteIPAddress.ToString & "/" & Command_Args.sender.RemotePort.ToString & ") has CONNECTED.", "")
						End If
					End If

					' "ok" is sent before the duplicate sweep, so the reply does not wait on the
					' lock.
					Command_Args.sender.SendData(Command_Args.id & "|ok" & Chr(2))

					SyncLock ClientTable.SyncRoot
						Dim v As DictionaryEntry
						Dim vCC As ClientConnection
						For Each v In ClientTable
							vCC = CType(v.Value, ClientConnection)
							' A duplicate has the same name and IP but a different ConnectionKey.
							' Exit For stops after the first removal, which also keeps the For
							' Each from running on after ClientTable has changed.
							If vCC.Name = Command_Args.sender.Name And vCC.RemoteIPAddress.ToString = Command_Args.sender.RemoteIPAddress.ToString And Not vCC.ConnectionKey = Command_Args.sender.ConnectionKey Then
								WriteMon("HSTouch Server", "This client was already connected, removing old connection.", "")
								ClientTable.Remove(vCC.ConnectionKey)
								Exit For
							End If
						Next v
					End SyncLock

				Case "COMMAND", "COMMAND_NOACK"

					Command_Args.sRet = ""

					' The command text is split on tabs. Only parts(0) is used here, and each
					' handler reads its own fields from Command_Args.
					Command_Args.parts = Split(Command_Args.cmd, vbTab)

					WriteDebug("Client command: (" & Command_Args.sender.Name & ") REQ:" & Command_Args.parts(0).ToLower.Trim)

					' The words in this Select run for any client. Any other word reaches Case
					' Else and needs authentication.
					Select Case Command_Args.parts(0).ToLower.Trim
#Region "Open Port Commands (no authentication required)"
						Case "recognize"
							RecognitionPhrase(Command_Args)
						Case "getcameras"
							OtherCommand_CamerasGetList(Command_Args)
						Case "getinisetting"
							OtherCommand_GetINISetting(Command_Args)
						Case "loadconfig"
							OtherCommand_LoadConfig(Command_Args)
						Case "sendfile"
							OtherCommand_SendFile(Command_Args)
						Case "message"
							OtherCommand_SendMessage(Command_Args)
						Case "restartclient"
							OtherCommand_RestartClient(Command_Args)

#End Region

							'un-logged in commands
						Case "clients"
							OtherCommand_Clients(Command_Args)
						Case "authenticate"
							OtherCommand_Authenticate(Command_Args)
						Case "authenticateenc"
							OtherCommand_AuthenticateENC(Command_Args)
						Case "debugcomm"
							OtherCommand_DebugComm(Command_Args)
						Case "null"
							OtherCommand_Null(Command_Args)
						Case "versions"
							OtherCommand_Versions(Command_Args)

						Case Else
							If Command_Args.sender.IsAuthenticated = True Then

#Region "Logged In Commands"
								' Unmatched words get no reply at all. geteventinfo,
								' capihandleircommand, execx10 and devicestatus only write a log
								' line.
								Select Case Command_Args.parts(0).ToLower.Trim
#Region "Energy Commands"
									Case "energygetgraph"
										EnergyCommand_GetGraph(Command_Args)
									Case "energygetgraphs"
										EnergyCommand_GetGraphTypes(Command_Args)
									Case "energygetavailabledevices"
										EnergyCommand_GetAvailableEnergyDevices(Command_Args)
									Case "energygetall"
										EnergyCommand_GetAll(Command_Args)
#End Region
#Region "Thermostat Commands"
									Case "rssdata"
										OtherCommand_RSSData(Command_Args)
									Case "gethswebsite"
										OtherCommand_GetHSWebSite(Command_Args)

										'addtional thermostate commands
									Case "thermostatcommand"
										ThermCommand_ThermostatCommand(Command_Args)

									Case "getthermostatinfo"
										ThermCommand_GetThermostatInfo(Command_Args)

									Case "getallthermostats"
										ThermCommand_GetAllThermostats(Command_Args)

#End Region
#Region "Device Commands"
									Case "getalldevices"
										DeviceCommand_GetAllDevices(Command_Args)
									Case "getdeviceinfo"
										DeviceCommand_GetDeviceInfo(Command_Args)
									Case "getdevicevalue"
										DeviceCommand_GetDeviceValue(Command_Args)
									Case "getdevicecapistatus"
										DeviceCommand_GetDeviceCAPIStatus(Command_Args)
									Case "getdevicecapistatusall"
										DeviceCommand_GetDeviceCAPIStatusAll(Command_Args)
									Case "getdevicecontrol"
										DeviceCommand_GetDeviceControl(Command_Args)
									Case "getdevicecontrolall"
										DeviceCommand_GetDeviceControlAll(Command_Args)
#End Region
#Region "Camera and Events Commands"
									Case "getimage"
										OtherCommand_GetImage(Command_Args)
									Case "getfile"
										OtherCommand_GetFile(Command_Args)
									Case "getallevents"
										EventCommand_GetAllEvents(Command_Args)
									Case "geteventinfo"
										WriteMon("HSTouch Server", "geteventinfo requested, currently not supported", "")
									Case "setdevicevalue"
										DeviceCommand_SetDeviceValue(Command_Args)
#End Region
									Case "capihandlestatus"
										DeviceCommand_CAPIHandleStatus(Command_Args)
									Case "capihandlebutton"
										DeviceCommand_CAPIHandleButton(Command_Args)
									Case "capihandleircommand"
										WriteMon("HSTouch Server", "ERROR, capihandleircommand not implemented", "")
									Case "runscript"
										OtherCommand_RunScript(Command_Args)
									Case "getallscripts"
										' getallscripts builds its reply inline from GetScripts
										' instead of going through a handler.
										Command_Args.sender.SendData(Command_Args.id & "|" & GetScripts() & Chr(2))
									Case "triggerevent"
										EventCommand_TriggerEvent(Command_Args)
									Case "execx10"
										WriteMon("HSTouch Server", "ERROR, execx10 not implemented", "")
									Case "devicestatus"
										WriteMon("HSTouch Server", "devicestatus requested, unsupported command", "")

#Region "Music Commands"
									Case "musiccount"
										MusicCommand_MusicCount(Command_Args)
									Case "musiczonecount"
										MusicCommand_MusicZoneCount(Command_Args)
									Case "playerstatus"
										MusicCommand_PlayerStatus(Command_Args)
									Case "playercommand"
										MusicCommand_PlayerCommand(Command_Args)
									Case "playerplay"
										MusicCommand_PlayerPlay(Command_Args)
									Case "playerplaylist"
										MusicCommand_PlayerPlayList(Command_Args)
									Case "playergetlist"
										' The inner Try makes a playergetlist failure send an
										' "Error" reply, instead of only reaching the outer log.
										Try
											MusicCommand_PlayerGetList(Command_Args)
										Catch ex As Exception
											Command_Args.sender.SendData(Command_Args.id & "|Error")
										End Try

#End Region
									Case Else

								End Select
#End Region
							Else
								' unauthorized
								Command_Args.sender.SendData(Command_Args.id & "|Unauthorized" & Chr(2))
								WriteMon("HSTouch Server ERROR", Command_Args.sender.Name & " command refused.  Client is not logged in.", "")
							End If

					End Select

				Case "DISCONNECT"
					WriteDebug(Command_Args.sender.Name & " Client Requested Disconnect.")
					Command_Args.sender.Disconnect()

			End Select
		Catch ex As Exception
			' Any exception during dispatch is logged with its stack trace, and no reply is sent.
			WriteMon("HSTouch Server ERROR", "Exception in HandleRcvCommandQ(1):" & ex.Message & ":" & ex.StackTrace, "")
		End Try
	End Sub

	''' <summary>
	''' Disconnects each connected client that is not already marked ReadyToRemove. An exception
	''' from one client is swallowed, so the loop goes on to the rest.
	''' </summary>
	Protected Sub DisconnectAllClients()
		Try

			SyncLock ClientTable.SyncRoot
				Dim v As DictionaryEntry
				Dim vCC As ClientConnection
				For Each v In ClientTable
					If v.Value IsNot Nothing Then
						vCC = CType(v.Value, ClientConnection)
						If vCC IsNot Nothing AndAlso vCC.Connected And Not vCC.ReadyToRemove Then
							Try
								vCC.Disconnect()
							Catch
							End Try
						End If
					End If
				Next v
			End SyncLock
		Catch
		End Try
	End Sub

	''' <summary>
	''' Sends the message exactly as given, without adding an id or Chr(2), to authenticated clients
	''' not marked ReadyToRemove.
	''' </summary>
	Friend Sub SendToWindowsWindowsCEClients(ByVal strMessage As String)
		SyncLock ClientTable.SyncRoot
			Dim v As DictionaryEntry
			For Each v In ClientTable
				Dim vCC As ClientConnection = CType(v.Value, ClientConnection)
				Try
					If vCC IsNot Nothing AndAlso (vCC.IsAuthenticated And Not vCC.ReadyToRemove) Then
						Try
							' Only Windows and CE5 platforms receive the message. A send failure
							' for one client is ignored, so the broadcast continues.
							If vCC.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Windows Or vCC.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Then
								vCC.SendData(strMessage)
							End If
						Catch
						End Try
					End If
				Catch
				End Try
			Next v
		End SyncLock
	End Sub

#End Region


End Class
End Namespace
