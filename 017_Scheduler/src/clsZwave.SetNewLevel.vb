' Applies one decoded Z-Wave report, carried in a SetLevelData, to the stored device records. It
' picks the device that should receive the report and turns the report's command class, level and
' raw frame into a status code, a numeric value, a display string and a table of value labels.
' Set_New_Level_Real first filters the command class, hands thermostat reports to the thermostat
' plugin, and finds the right child on the node when the report does not match the device it was
' routed to. One large Select on the command class does the class-specific work, and calls the
' method again once with a rebuilt SENSOR_BINARY frame for some BASIC reports. Every path that
' does not exit early ends at FINISHUP. There, LevelChanged, the caller's commit flag and
' GetStatusNow decide between CommitDeviceStatusNow and a refresh through
' ChangeDeviceStatus_NoTrigger, which triggers no events.
Imports System.Text
Imports System.Threading

Partial Public Class clsZwave
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Updates the device record addressed by SLD from one incoming report. SLD.dv is the device
    ''' the report was routed to, SLD.ccType the command class, SLD.Frame the raw bytes, SLD.level
    ''' an already decoded level and SLD.Instance the endpoint instance. The method writes back into
    ''' SLD: Instance, dv, level, Frame and ccType can each be changed below. commit is only read
    ''' here and handed on to the recursive call; when it is True, FINISHUP commits even if no
    ''' branch reported a change. No_Queue is passed on to the indicator, climate-schedule,
    ''' meter-supported and get-all-levels queries.
    ''' </summary>
    Private Sub Set_New_Level_Real(ByVal SLD As SetLevelData, ByRef commit As Boolean, ByVal No_Queue As Boolean)
        ' A class branch sets this True when it changed the device's status, value or string. At
        ' FINISHUP, this flag or the caller's commit flag makes CommitDeviceStatusNow run.
        Dim LevelChanged As Boolean = False
        ' Status and Val hold the stored status code and value read before any update. They start
        ' as -1 and -100 and keep these placeholders until something reads them. So for a device
        ' that skips the root/multi-instance pre-read, tests such as Status <> 17 are true, and
        ' the unknown-state handling in the class branches always writes.
        Dim Status As Integer = -1
        Dim Val As Integer = -100

        ' Passed into every UpdateValueStatusArray call. It is cleared only when the stored status
        ' read before the update is 17, which the finish-up debug text calls Unknown. If the
        ' device still reads 17 at FINISHUP while this flag is False, it is refreshed through
        ' ChangeDeviceStatus_NoTrigger instead of being committed.
        Dim GetStatusNow As Boolean = True
        ' Despite its name this flag does not leave the method. A branch sets it when the frame is
        ' missing, too short or undecodable, and then runs its unknown-state handling instead of
        ' the normal decoding.
        Dim ExitSub As Boolean = False

        ' A call without SLD or without a target device is dropped before anything is logged or
        ' read, because almost every later step dereferences SLD.dv.
        If SLD Is Nothing Then
            Exit Sub
        End If
        If SLD.dv Is Nothing Then
            Exit Sub
        End If

        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  STARTING")
        ' First filter on the command class. The classes whose Case bodies are empty pass straight
        ' on, without the Valid_Device_Command_Class check that Case Else applies. The thermostat
        ' group is handed to the thermostat plugin and, except for SENSOR_MULTILEVEL, processing
        ' ends there.
        Select Case SLD.ccType
            Case Zensys.ZWave.CommandClasses.Types.CONTROLLER_REPLICATION

            Case Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONFIGURATION

            Case Zensys.ZWave.CommandClasses.Types.BASIC, Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY

            Case Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_MODE, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETBACK
                ' The thermostat object for the node gets the raw frame of a mode, setpoint or
                ' setback report (of these two thermostat types also of a sensor report) before any
                ' child device is updated. The header devices are refreshed afterwards from its state.
                If gZwave.IsDanfossRETBZ(SLD.dv) = True Or IsHorstmann_HRT4ZW_Transmitter(SLD.dv) = True Or SLD.ccType <> Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL Then
                    ' The plugin's thermostat objects are matched by node ID. A child record can
                    ' carry node ID 0, so its parent's node ID is used instead: a child with node
                    ' 0 under a parent on node 12 is matched against thermostats whose device is
                    ' on node 12. If no parent is found, the ID stays 0.
                    Dim ZWParentID As Integer = SLD.dv.zwave_nodeid
                    If ZWParentID = 0 Then
                        Dim DevParent As Classes.DeviceClass = Nothing
                        Try
                            DevParent = ZWave_Utils.Get_ZWave_Parent(SLD.dv)
                        Catch ex As Exception
                            DevParent = Nothing
                        End Try
                        If DevParent IsNot Nothing Then
                            ZWParentID = DevParent.zwave_nodeid
                        End If
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then
                        fDEBUG_ZW("Set_New_Level_Real was called for " & DeviceName(SLD.dv) & " and its Command Class of " & CType(SLD.ccType, System.Enum).ToString & " which has special RET BZ processing.")
                    End If
                    Try
                        ' With no thermostat plugin loaded, the frame is not forwarded anywhere,
                        ' but the non-sensor thermostat classes still exit a few steps below.
                        If ThermPlug IsNot Nothing Then
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Stuffing THERMOSTAT SETPOINT status for Node " & SLD.dv.zwave_nodeid.ToString)
                            '--- Make sure that the thermostat status is updated before we update the header devices...
                            Dim NumStats As Integer
                            NumStats = ThermPlug.NThermostats()
                            ' Thermostats are indexed from 1 to NThermostats. A failure reading
                            ' one index only skips that index. The search stops at the first
                            ' thermostat on the matching node, so a frame is delivered to at most
                            ' one thermostat object.
                            For figureDevice As Integer = 1 To NumStats
                                Dim tstat As HSPI_ZWAVETHERM.Thermostat = Nothing

                                Try
                                    tstat = ThermPlug.StatObj(figureDevice)
                                Catch ex As Exception
                                    tstat = Nothing
                                End Try

                                If tstat IsNot Nothing Then
                                    If tstat.dv IsNot Nothing Then
                                        If tstat.dv.zwave_nodeid = ZWParentID Then
                                            Try
                                                ' ProcessCMD parses the raw frame into the
                                                ' thermostat's own state before UpdateDevices pushes
                                                ' that state out to the header devices; in the other
                                                ' order the old state would be published. Exceptions
                                                ' from either call are ignored.
                                                tstat.ProcessCMD(SLD.Frame)
                                                tstat.UpdateDevices()
                                            Catch ex As Exception
                                            End Try
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If
                        ' Only SENSOR_MULTILEVEL continues to normal
                        ' processing. The other thermostat classes end here once the plugin has
                        ' them. This Exit Sub sits inside a Try, which has no effect on it.
                        If SLD.ccType <> Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL Then
                            Exit Sub
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' Reached both by reports that went through the plugin and by sensor reports from
                ' other devices. Only SENSOR_MULTILEVEL carries on. A plain multilevel report from
                ' an ordinary node therefore skips the plugin and is decoded in the main Select.
                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real was called for " & DeviceName(SLD.dv) & " and its Command Class of " & CType(SLD.ccType, System.Enum).ToString & " which cannot be processed here - exiting.")
                If SLD.ccType <> Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL Then
                    Exit Sub
                End If
            Case Else
                ' Any other class must be accepted by Valid_Device_Command_Class. Otherwise the
                ' report is dropped with nothing written and no commit, and FINISHUP does not run.
                If ZWave_Devices.Valid_Device_Command_Class(SLD.ccType) = False Then
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real was called for " & DeviceName(SLD.dv) & " and its Command Class of " & CType(SLD.ccType, System.Enum).ToString & " which cannot be processed here - exiting.")
                    Exit Sub
                End If
        End Select

        ' The Length > 2 test makes Frame(2) safe to read. For a SENSOR_MULTILEVEL frame whose
        ' command byte Frame(1) is &H5, the device matched by the temperature/humidity test below
        ' has its instance rewritten from the third byte. A value of 1 gives instance 1, a value
        ' of 5 gives instance 2, and any other value leaves SLD.Instance unchanged. The instance
        ' check below then chooses the child with that instance instead of the one the report
        ' arrived on.
        If SLD.dv IsNot Nothing Then
            If SLD.Frame IsNot Nothing Then
                If SLD.Frame.Length > 2 Then
                    If IsHomeManageablesTempHumidity(SLD.dv) = True And SLD.ccType = Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL _
                            And SLD.Frame(1) = &H5 Then
                        If SLD.Frame(2) = &H1 Or SLD.Frame(2) = &H5 Then
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("In Set_New_Level_Real, SENSOR_MULTILEVEL for " & DeviceName(SLD.dv) & " received, it is type 1 or 5 so BravoBex is fixing up the Instance number for this HomeManageables incorrectly engineered piece of hardware.")

                            If SLD.Frame(2) = &H1 Then
                                SLD.Instance = 1
                            End If
                            If SLD.Frame(2) = &H5 Then
                                SLD.Instance = 2
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Builds a one-line summary of SLD for the debug log. It sits in its own Try, so a failure
        ' formatting any field only loses the log line and never the update.
        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) <> 0 Then
            Dim DBGStr As String = "Set_New_Level_Real called for "
            Try
                DBGStr &= DeviceName(SLD.dv)
                DBGStr &= ", Type=" & CType(SLD.ccType, System.Enum).ToString
                DBGStr &= ", Level=" & SLD.level.ToString
                DBGStr &= ", Inst=" & SLD.Instance.ToString
                DBGStr &= ", SensType=" & SLD.SensorType.ToString
                If Not String.IsNullOrEmpty(SLD.ScaleText) Then DBGStr &= ", Scale=" & SLD.ScaleText
                DBGStr &= ", Commit is " & SLD.commit.ToString
                DBGStr &= ", Set BravoBex Device is " & SLD.DeviceSetBravoBex.ToString
                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("------------------------------- SET_NEW_LEVEL ---------------------------------")
                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW(DBGStr)
            Catch ex As Exception
            End Try
        End If

        ' dvParent is the node's root device when the target is a child. DeviceToSet is the record
        ' that finally receives the writes, and it is the one FINISHUP commits or refreshes.
        Dim dvParent As Classes.DeviceClass = Nothing
        Dim DeviceToSet As Classes.DeviceClass = Nothing

        ' A parent is looked up only for multi-instance children and scene-controller buttons. For
        ' any other device dvParent stays Nothing here, although the BASIC branch may fill it in
        ' later. A failed lookup is treated as having no parent.
        If (SLD.dv.misc And Enums.MiscFlag.ZWAVE_MULTI_INSTANCE) <> 0 Or IsSceneControllerButton(SLD.dv) = True Then
            Try
                dvParent = ZWave_Utils.Get_ZWave_Parent(SLD.dv)
            Catch ex As Exception
                dvParent = Nothing
            End Try
        End If
        If dvParent IsNot Nothing Then
            ' APPLICATION_STATUS reports from a child of the scene controller matched by this test
            ' are dropped before any target is resolved, so nothing is written or committed.
            If IsCooperSceneController(dvParent) = True Then
                If SLD.ccType = Zensys.ZWave.CommandClasses.Types.APPLICATION_STATUS Then
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Received APPLICATION_STATUS for Cooper Controller - Exiting Set_New_Level_Real")
                    Exit Sub
                End If
            End If
        End If

        Dim DeviceInstance_Error As Boolean = False
        Dim ZWNode As Integer
        ' Decides whether the report belongs to SLD.dv itself. With a positive instance, both the
        ' class and the instance must match the device. With instance 0, only the class must
        ' match, and BASIC is accepted on any device. For example, a SENSOR_MULTILEVEL report for
        ' instance 2 routed to a SENSOR_MULTILEVEL device set up as instance 1 is flagged, and the
        ' matching child is then searched for on the node.
        If SLD.Instance > 0 Then
            If SLD.dv.ZWave_CommandClass = SLD.ccType And SLD.Instance = SLD.dv.ZWave_CommandClass_Instance Then
            Else
                DeviceInstance_Error = True
            End If
        Else
            If SLD.dv.ZWave_CommandClass = SLD.ccType Then
            Else
                If SLD.ccType <> Zensys.ZWave.CommandClasses.Types.BASIC Then
                    DeviceInstance_Error = True
                End If
            End If
        End If
        ' ZWNode is the node used for the sibling lookups that follow: the parent's node when a
        ' parent was found, otherwise the target's own node ID.
        If dvParent IsNot Nothing Then
            ZWNode = dvParent.zwave_nodeid
        Else
            If SLD.dv IsNot Nothing Then
                ZWNode = SLD.dv.zwave_nodeid
            End If
        End If

        ' On a mismatch the report is redirected to the child on ZWNode that has the report's
        ' class and instance, with -1 for the two remaining lookup arguments. When the node is
        ' invalid or no such child exists, the method exits here, before the main Select and
        ' without committing. The explanatory messages go only to the debug log.
        If DeviceInstance_Error = True Then
            If ZW_Constants.InvalidNode(ZWNode) = True Then
                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("In Set Level for device " & DeviceName(SLD.dv) & " which does not match command type " & ZWave_Devices.CleanZWCommandClass(SLD.ccType) & ", and its parent device could not be located - please try optimizing and rescanning the root device to resolve this problem.")
                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------")
                Exit Sub
            Else
                Try
                    DeviceToSet = Find_Associated_Device_by_ccType(ZWNode, SLD.ccType, SLD.Instance, -1, -1)
                Catch ex As Exception
                    DeviceToSet = Nothing
                End Try
                If DeviceToSet Is Nothing Then
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("In Set Level for device " & DeviceName(SLD.dv) & " which does not match command type " & ZWave_Devices.CleanZWCommandClass(SLD.ccType) & ", and its actual device could not be located - please try optimizing and rescanning the root device to resolve this problem.")
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("------------------------- SET_NEW_LEVEL (EARLY EXIT) ----------------------------")
                    Exit Sub
                End If
            End If
        Else
            ' No mismatch, so the report applies to the device it was routed to.
            DeviceToSet = SLD.dv
        End If


        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level is working with Parent Device: " & IIf(dvParent Is Nothing, "(Nothing)", DeviceName(dvParent)))
        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level is working with  Child Device: " & IIf(DeviceToSet Is Nothing, "(Nothing)", DeviceName(DeviceToSet)))

        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("------------------------ SET_NEW_LEVEL (END OF INFO) --------------------------")
        ' Pre-read for root and multi-instance devices only. It supplies Status and Val to the
        ' class branches, decides GetStatusNow, and handles negative levels for most classes in
        ' one place.
        Try
            If DeviceToSet IsNot Nothing Then
                If ((DeviceToSet.misc And Enums.MiscFlag.ZWAVE_ROOT_DEVICE) Or (DeviceToSet.misc And Enums.MiscFlag.ZWAVE_MULTI_INSTANCE)) <> 0 Then
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                    Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                    ' A device whose stored status is 17 gets GetStatusNow False. Every later
                    ' write then carries that flag, and FINISHUP can choose the no-trigger
                    ' refresh.
                    If Status = 17 Then
                        GetStatusNow = False
                    Else
                        ' A negative level, unless it equals SWITCHED_ON, is treated as no
                        ' reading. The classes in the first Case go on to their own branches,
                        ' which take their values from the frame. Any other class is set to status
                        ' 17 with value SWITCHED_OFF and jumps straight to FINISHUP with
                        ' LevelChanged True. For example, SWITCH_MULTILEVEL with level -1 on a
                        ' root device showing status 3 becomes status 17 and is committed.
                        If SLD.level < 0 And SLD.level <> SWITCHED_ON Then
                            Select Case SLD.ccType
                                Case Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL, Zensys.ZWave.CommandClasses.Types.THERMOSTAT_SETPOINT, Zensys.ZWave.CommandClasses.Types.ENERGY_PRODUCTION, Zensys.ZWave.CommandClasses.Types.METER, Zensys.ZWave.CommandClasses.Types.METER_PULSE
                                Case Else
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SWITCHED_OFF, 0, False, True)
                                    LevelChanged = True
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  FINISHUP")
                                    GoTo FINISHUP
                            End Select
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure in the pre-read is logged, and processing still continues into the main
            ' Select.
            WriteMon("Error", "Set_New_Level(Real) error (1) " & ex.Message, "")
        End Try
        Try

            ' Scratch values shared by the class branches. RecordValue is filled by the
            ' multilevel-sensor handler, and RecordValue_Seconds receives an output of the
            ' sensor-alarm report handler.
            Dim RecordValue As Double = 0
            Dim RecordValue_Seconds As Integer = 0
            Dim RecordValue_Scale As Integer = 0

            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level STARTING " & CType(SLD.ccType, System.Enum).ToString)
            ' Main dispatch on the command class. Each Case usually reads the current status and
            ' value, builds a label table in DeviceToSet.values when the table lacks its marker
            ' label, writes a status string with SetDevString and stores the new status and value
            ' with UpdateValueStatusArray. A table is a string of label, Chr(2), then a value or a
            ' low...high range, with Chr(1) between pairs. CheckValueStatus on a label known to be
            ' in the table serves as the already-built test.
            Select Case SLD.ccType
                Case Zensys.ZWave.CommandClasses.Types.APPLICATION_STATUS

                    Dim appStatusStr As String
                    Dim AppStatusTimeDate As DateTime = Nothing

                    ' Default text showing the raw command byte and, when present, the third byte.
                    ' For example, "Application Status 3/0" is shown for a command byte that the
                    ' cases below do not decode.
                    appStatusStr = "Application Status " & SLD.Frame(1).ToString & If(SLD.Frame.Length > 2, "/" & SLD.Frame(2).ToString, "")

                    ' Command byte 1 is decoded from the third byte and needs at least four bytes,
                    ' because the wait time comes from the fourth. A shorter frame is logged as a
                    ' warning and the method exits without touching the device or committing.
                    ' Command byte 2 gets its own fixed text.
                    If SLD.Frame(1) = &H1 Then

                        If SLD.Frame.Length < 4 Then
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Bad Application Status message received from " & DeviceName(SLD.dv) & " - frame length was too short.")
                            WriteMon("Z-Wave Warning", "Bad Application Status message received from " & DeviceName(SLD.dv) & " - frame length was too short.", "")
                            Exit Sub
                        End If
                        Select Case SLD.Frame(2)
                            Case &H0
                                appStatusStr = "Application Busy, Try Again Later"
                            Case &H1
                                ' The fourth byte is a wait in seconds, added to the current local
                                ' time. A value of 30 gives a "Try Again After" time half a minute
                                ' from now, printed as short date and short time.
                                AppStatusTimeDate = Now.AddSeconds(SLD.Frame(3))
                                appStatusStr = "Application Busy, Try Again After " & AppStatusTimeDate.ToShortDateString & " " & AppStatusTimeDate.ToShortTimeString
                            Case &H2
                                appStatusStr = "Application Busy, Request Queued"
                        End Select
                    ElseIf SLD.Frame(1) = &H2 Then
                        appStatusStr = "Application Rejected the Request"
                    End If
                    ' The text is stored first. The device is then set to status 2 and committed
                    ' at once, and then set to status 3. This branch never sets LevelChanged, so
                    ' the final status 3 write is committed at FINISHUP only when the caller's
                    ' commit flag is True.
                    SetDevString(DeviceToSet.hc, DeviceToSet.dc, appStatusStr, True)
                    If OKToLog(DeviceToSet) Then
                        WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " " & appStatusStr, "")
                    End If

                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SWITCHED_ON, 0, GetStatusNow, True)
                    CommitDeviceStatusNow()
                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)

                Case Zensys.ZWave.CommandClasses.Types.BASIC_WINDOW_COVERING
                    ' The table maps 0 to Closed, 255 to Open, each level from 1 to
                    ' SWITCHED_ON_FULL to "Open n%", and 100...254 to an invalid state. It is
                    ' rebuilt only when the Closed label is missing, and rebuilding it clears the
                    ' status string.
                    If CheckValueStatus("Closed", DeviceToSet.values) = False Then
                        Dim newvalues As String = ""
                        newvalues &= "Closed" & Chr(2) & "0" & Chr(1)
                        newvalues &= "Open" & Chr(2) & "255" & Chr(1)
                        For I As Integer = 1 To SWITCHED_ON_FULL
                            newvalues &= "Open&nbsp;" & I.ToString & "%" & Chr(2) & I.ToString & Chr(1)
                        Next
                        newvalues &= "~Invalid State" & Chr(2) & "100...254"
                        DeviceToSet.values = newvalues
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                    End If
                    ExitSub = False
                    ' The position byte is Frame(2). A missing frame, or one shorter than three
                    ' bytes, is therefore treated as unusable and goes to the unknown-state
                    ' handling.
                    If SLD.Frame Is Nothing Then
                        ExitSub = True
                    Else
                        If SLD.Frame.Length < 3 Then ExitSub = True
                    End If
                    If ExitSub = True Then
                        ' Shared unknown-state handling, repeated in most branches. If the device
                        ' is not already at status 17, the change is logged, the string and the
                        ' value table are cleared, status 17 is stored with the level, and the
                        ' code-19 write follows with the same level; LevelChanged is set. If the
                        ' device is already at 17, nothing is written and LevelChanged stays
                        ' False. A repeated unusable report is then not committed unless the
                        ' caller asks for it.
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    Else
                        ' Status is read again because the pre-read runs only for root and
                        ' multi-instance devices.
                        Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                        ' SWITCHED_OFF and SWITCHED_ON are tested before the 1 to SWITCHED_ON_FULL
                        ' range, so a byte equal to either constant takes its own case. Each case
                        ' writes the status with the byte, then the code-19 write whose last
                        ' argument is True. A byte of 40, for example, stores status 4 with value
                        ' 40, and is logged only when the previous status was not 4 or the value
                        ' was not 40.
                        Select Case SLD.Frame(2)
                            Case SWITCHED_OFF '"Closed"
                                If Status <> 3 Then
                                    If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.Frame(2), 0, GetStatusNow, True)
                            Case SWITCHED_ON '"Open"
                                If Status <> 2 Then
                                    If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SWITCHED_ON, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.Frame(2), 0, GetStatusNow, True)
                            Case 1 To SWITCHED_ON_FULL
                                If Status <> 4 OrElse Val <> SLD.Frame(2) Then
                                    If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to DIM " & SLD.Frame(2).ToString & "%", "")
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, SLD.Frame(2), 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.Frame(2), 0, GetStatusNow, True)
                            ' Any other byte is stored as status 17 with the raw byte, and the
                            ' table is cleared. None of the frame cases sets LevelChanged, so
                            ' their writes are committed at FINISHUP only when the caller's commit
                            ' flag is True.
                            Case Else
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to UNKNOWN VALUE " & SLD.Frame(2).ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.Frame(2), 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.Frame(2), 0, GetStatusNow, True)
                        End Select
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(A) " & CType(SLD.ccType, System.Enum).ToString)

                ' The battery level comes from SLD.level, not from the frame. Values outside 0 to
                ' 100 go to the unknown-state handling, so a level of 255 marks the device
                ' unknown.
                Case Zensys.ZWave.CommandClasses.Types.BATTERY
                    ExitSub = False
                    If SLD.level < 0 Or SLD.level > 100 Then ExitSub = True
                    If ExitSub = True Then
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    Else
                        Dim strBattery As String = ""
                        Dim strFileName As String = ""
                        ' Graphics and the value table are cleared on every valid reading, so the
                        ' device shows only the HTML status string built below.
                        DeviceToSet.graphics = ""
                        DeviceToSet.values = ""
                        ' Picks the battery image: 0 to 36 gives battery_25, 37 to 64 gives
                        ' battery_50, 65 to 89 gives battery_75, and 90 to 100 gives battery_100.
                        ' Levels outside 0 to 100 were already diverted above, so the last Case
                        ' does not receive them.
                        Select Case SLD.level
                            Case 0 To 36
                                strFileName = "battery_25.gif"
                            Case 37 To 64
                                strFileName = "battery_50.gif"
                            Case 65 To 89
                                strFileName = "battery_75.gif"
                            Case 90 To 100
                                strFileName = "battery_100.gif"
                            Case Else
                                strFileName = "unknown.gif"
                        End Select
                        ' The string is an HTML img tag sized by gStatusImageSize, followed by a
                        ' non-breaking space and the text, for example "Battery Level 42%", with
                        ' the level formatted as a whole number.
                        strBattery = "<img align=""absmiddle"" src=""/images/BravoBex/" & strFileName & """" & gStatusImageSize & ">&nbsp;"

                        Dim tsBattery As String
                        tsBattery = ""
                        tsBattery = "Battery Level " & Format(SLD.level, "#0") & "%"
                        strBattery &= tsBattery

                        Dim tStatus As String
                        tStatus = GetDeviceString(DeviceToSet.hc, DeviceToSet.dc)


                        ' The update is logged when the value, the stored string or an unknown
                        ' status (17) shows something new. The writes below happen in every case.
                        If Val <> SLD.level Or tStatus <> strBattery Or Status = 17 Then
                            If OKToLog(DeviceToSet) Then
                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " " & tsBattery, "")
                            End If
                        End If
                        ' Status uses different thresholds from the image. Below 25 it is 3 with
                        ' value SWITCHED_OFF, 25 to 86 is status 4 carrying the level, and 87 or
                        ' more is status 2 with 100. A level of 30 therefore shows battery_25 with
                        ' status 4 and value 30, and the code-19 write then stores the exact level
                        ' 30.
                        If SLD.level < 25 Then
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                        ElseIf SLD.level < 87 Then
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, SLD.level, 0, GetStatusNow, False)
                        Else
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, False)
                        End If
                        ' Whatever the status, the exact battery percentage is written last, with
                        ' the code-19 write whose last argument is True, and LevelChanged makes
                        ' FINISHUP commit it.
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, strBattery, True)
                        LevelChanged = True
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(B) " & CType(SLD.ccType, System.Enum).ToString)

                ' The pulse count is decoded from the frame by Get_Set_Meter_Pulse, which waits
                ' for it. A frame of three bytes or fewer, or an exception while decoding, marks
                ' the report unusable. PulseCount then stays 0, and 0 is the value logged and
                ' stored as unknown.
                Case Zensys.ZWave.CommandClasses.Types.METER_PULSE
                    Dim PulseCount As Integer
                    ExitSub = False
                    If SLD.Frame IsNot Nothing AndAlso SLD.Frame.Length > 2 Then
                        Try
                            PulseCount = Get_Set_Meter_Pulse(DeviceToSet, clsZwave.eWaitOrNot.Wait, True, SLD.Frame)
                        Catch ex As Exception
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("In Set New Level, exception converting METER_PULSE data bytes to value.  Data=" & ZwaveAPI.Debug_Frame(SLD.Frame) & ", Exception=" & ex.Message)
                            ExitSub = True
                        End Try
                    Else
                        ExitSub = True
                    End If
                    ' Unknown-state handling, with PulseCount as the value in both writes instead
                    ' of SLD.level.
                    If ExitSub = True Then
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & PulseCount.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, PulseCount, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, PulseCount, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    Else
                        Dim StrPulse As String
                        Dim tStatus As String

                        StrPulse = ""
                        StrPulse = "Pulse Count " & PulseCount.ToString
                        tStatus = GetDeviceString(DeviceToSet.hc, DeviceToSet.dc)
                        ' The update is logged when the value, the stored "Pulse Count n" text or
                        ' an unknown status differs. The count is written only with the code-19
                        ' write, so the status code is left as it was, and then the string is
                        ' replaced.
                        If Val <> PulseCount OrElse tStatus <> StrPulse OrElse Status = 17 Then
                            If OKToLog(DeviceToSet) Then
                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Pulse Count updated to " & PulseCount.ToString, "")
                            End If
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, PulseCount, 0, GetStatusNow, True)
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, StrPulse, True)
                        LevelChanged = True
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(B-MP) " & CType(SLD.ccType, System.Enum).ToString)

                ' Climate-control schedule reports need at least four bytes. Missing or shorter
                ' frames go to the unknown-state handling.
                Case Zensys.ZWave.CommandClasses.Types.CLIMATE_CONTROL_SCHEDULE
                    Dim ClimateData As ZW_Constants.ZW_CLIMATE_CONTROL_SCHEDULE_SETBACK_REPORT
                    Dim ZNID As Integer
                    Dim sbchg As Boolean

                    ExitSub = False
                    If SLD.Frame Is Nothing Then
                        ExitSub = True
                    Else
                        If SLD.Frame.Length < 4 Then
                            ExitSub = True
                        End If
                    End If
                    If ExitSub = True Then
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    Else
                        ClimateData = Nothing
                        ' The schedule override is requested for the parent's node when there is a
                        ' parent, otherwise for the device's own node.
                        ZNID = DeviceToSet.zwave_nodeid
                        If dvParent IsNot Nothing Then
                            ZNID = dvParent.zwave_nodeid
                        End If
                        ' Get_Climate_Control_Schedule_Override decodes the frame into a State
                        ' number and a Setback text, which are the only fields used below.
                        ClimateData = Me.Get_Climate_Control_Schedule_Override(ZNID, No_Queue, SLD.Frame)
                        ' The table maps 0 to Setback Off, 1 to the temporary setback, 2 to the
                        ' permanent setback and 3 to an error state. SHOW_VALUES is set on the
                        ' device whenever the table is built.
                        If CheckValueStatus("Temporary Setback", DeviceToSet.values) = False Then
                            Dim states As String
                            states = ""
                            states = "Setback Off" & Chr(2) & "0" & Chr(1)
                            states = states & "Temporary Setback On" & Chr(2) & "1" & Chr(1)
                            states = states & "Permanent Setback On" & Chr(2) & "2" & Chr(1)
                            states = states & "~Setback State Error" & Chr(2) & "3"
                            DeviceToSet.values = states
                            DeviceToSet.misc = DeviceToSet.misc Or Enums.MiscFlag.SHOW_VALUES
                        End If
                        sbchg = False
                        ' The Setback text is always written. The last SetDevString argument is
                        ' True only when the trimmed new text differs from the stored one.
                        If GetDeviceString(DeviceToSet.hc, DeviceToSet.dc).Trim <> ClimateData.Setback.Trim Then sbchg = True
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, ClimateData.Setback, sbchg)

                        If Val <> ClimateData.State OrElse Status <> 3 Then
                            If OKToLog(DeviceToSet) Then
                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to " & ClimateData.Setback & " (" & CType(ClimateData.State, Integer).ToString & ")", "")
                            End If
                        End If
                        ' The status is always 3, and the decoded State is the value. State 1, for
                        ' example, stores value 1, which the table labels Temporary Setback On.
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, ClimateData.State, 0, GetStatusNow, True)
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(C) " & CType(SLD.ccType, System.Enum).ToString)

                ' Scene and controller-replication reports. SWITCHED_ON or SWITCHED_ON_FULL stores
                ' status 2 with 100. SWITCHED_OFF turns the button off, checking indicator bits
                ' for one controller type. A negative level marks the button unknown. Any other
                ' positive level writes nothing.
                Case Zensys.ZWave.CommandClasses.Types.CONTROLLER_REPLICATION, Zensys.ZWave.CommandClasses.Types.SCENE_ACTIVATION, Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONFIGURATION
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)

                    If SLD.level = SWITCHED_ON Or SLD.level = SWITCHED_ON_FULL Then             'On
                        If CInt(Status) <> 2 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                        End If
                        ' GetStatusNow is forced True unless the device reads status 17. At 17 the
                        ' flag keeps whatever it held before: the pre-read's False, or its initial
                        ' True.
                        If GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc) <> 17 Then GetStatusNow = True
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, True)
                        LevelChanged = True

                    ElseIf SLD.level = SWITCHED_OFF Then     'Off
                        ' The last scene memory is cleared only for reports that did not come from
                        ' the DeviceSetBravoBex path.
                        If SLD.DeviceSetBravoBex = False Then
                            LastSceneLevel = 0
                            LastSceneSet = 0
                        End If

                        ' For buttons of the scene controller matched by this test, an off report
                        ' is checked against the controller's indicator bits before the button is
                        ' turned off.
                        If IsCooperSceneController(DeviceToSet) = True Then

                            If dvParent IsNot Nothing Then
                                Dim LED_Status As Integer

                                ' Reads the parent's indicator value, waiting for the reply. A
                                ' negative result means the read failed.
                                LED_Status = Me.Get_Indicator_Real(dvParent.zwave_nodeid, clsZwave.eWaitOrNot.Wait, No_Queue)
                                ' When the read fails, the warning goes to the log only when
                                ' No_Queue is set or poll errors are being logged. The parent and
                                ' its associated devices are put on the indicator retry queue for
                                ' a later check, and this button is marked unknown unless it
                                ' already is.
                                If LED_Status < 0 Then
                                    If No_Queue = True Or gLogZWPollErrors = True Then
                                        WriteMon("Warning", "Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" & DeviceName(dvParent) & ")", "")
                                    End If
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Received indication of a scene being activated on a Cooper controller, but could not get the indicator status. (" & DeviceName(dvParent) & ")")
                                    Dim ImportantChild As Classes.DeviceClass = Nothing
                                    Dim kids() As Classes.DeviceClass = Nothing

                                    Try
                                        kids = Find_Associated_Devices(dvParent.zwave_nodeid, dvParent)
                                    Catch ex As Exception
                                        kids = Nothing
                                    End Try
                                    If kids IsNot Nothing AndAlso kids.Length > 0 Then
                                        Try
                                            ' The retry queue is created on first use and wrapped
                                            ' with Queue.Synchronized, whose wrapper serialises
                                            ' each Enqueue and Dequeue. Failures while queuing are
                                            ' ignored.
                                            If zwCooperIndicatorQ Is Nothing Then
                                                zwCooperIndicatorQ_Real = New Queue
                                                zwCooperIndicatorQ = Queue.Synchronized(zwCooperIndicatorQ_Real)
                                            End If
                                            Dim NewData As New clsZWCI_Data
                                            NewData.dvParent = dvParent
                                            NewData.Kids = kids
                                            zwCooperIndicatorQ.Enqueue(NewData)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    If Status <> 17 Then
                                        If Status <> 3 Then
                                            If OKToLog(DeviceToSet) Then
                                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to UNKNOWN", "")
                                            End If
                                        End If
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                        DeviceToSet.values = ""
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                        LevelChanged = True
                                    Else
                                        LevelChanged = False
                                    End If
                                Else
                                    ' Each button owns one indicator bit, the bit at position
                                    ' (button number - 1). For button 3 the mask is 2^2 = 4. An
                                    ' indicator value of 5 (binary 101) has that bit set, so the
                                    ' button is left as it is. A value of 3 (binary 011) does not,
                                    ' so the button is set to status 3.
                                    If Status <> 17 Then GetStatusNow = True
                                    Dim CheckBit As Integer
                                    CheckBit = CType(Math.Pow(2, (DeviceToSet.zwave_scene_button - 1)), Integer)
                                    If LED_Status And CheckBit Then
                                        'Do NOTHING!
                                    Else
                                        If Status <> 3 Then
                                            If OKToLog(DeviceToSet) Then
                                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                            End If
                                        End If
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                                    End If
                                End If
                            Else
                                ' Without a parent the indicator cannot be read, so the button is
                                ' simply set to status 3. The same happens below for devices that
                                ' are not buttons of that controller.
                                If Status <> 3 Then
                                    If OKToLog(DeviceToSet) Then
                                        WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                    End If
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                            End If
                        Else
                            If Status <> 3 Then
                                If OKToLog(DeviceToSet) Then
                                    WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                End If
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                        End If
                        ' Every SWITCHED_OFF path ends here with LevelChanged True, including the
                        ' indicator-failure path that chose False above. FINISHUP therefore
                        ' commits an off report unless the no-trigger case applies.
                        LevelChanged = True
                    Else
                        ' Negative levels go to the unknown-state handling. Positive levels other
                        ' than SWITCHED_ON and SWITCHED_ON_FULL change nothing and leave
                        ' LevelChanged False.
                        If SLD.level < 0 Then

                            If Status <> 17 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                LevelChanged = True
                            Else

                                LevelChanged = False

                            End If
                        End If

                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(D) " & CType(SLD.ccType, System.Enum).ToString)

                ' This class produces only text. STATUS_STRING_ONLY is set on the device even
                ' before the frame is checked, and frames shorter than seven bytes go to the
                ' unknown-state handling.
                Case Zensys.ZWave.CommandClasses.Types.SCREEN_MD

                    DeviceToSet.misc = DeviceToSet.misc Or Enums.MiscFlag.STATUS_STRING_ONLY
                    ExitSub = False
                    If SLD.Frame Is Nothing Then
                        ExitSub = True
                    Else
                        If SLD.Frame.Length < 7 Then
                            ExitSub = True
                        End If
                    End If
                    If ExitSub = True Then
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    Else
                        Dim K As Integer
                        ' K is the third byte shifted right by three bits. When K equals 7 (bytes
                        ' 56 to 63), the report is skipped: the Select is left without any change.
                        K = (CByte((SLD.Frame(2) >> 3))) And &HFF
                        If K = 7 Then
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(E-1) " & CType(SLD.ccType, System.Enum).ToString)
                            Exit Select
                        End If
                        ' The rest of the frame is a series of records starting at index 3. Each
                        ' record is a byte whose low four bits give the slot number, a count of
                        ' leading spaces, a text length, and that many character bytes. For
                        ' example, the bytes 1, 2, 3, A, B, C at index 3 store "&nbsp;&nbsp;ABC"
                        ' in slot 1, and Upto then moves on by 3 + 3, to 9.
                        Dim Upto As Integer = 3
                        Dim Results(16) As String
                        Dim Cnt As Integer
                        Dim I As Integer
                        Cnt = 0
                        Do
                            Dim tmp As StringBuilder
                            Dim V As Integer
                            V = CInt(SLD.Frame(Upto) And &HF)
                            tmp = New StringBuilder
                            If SLD.Frame(Upto + 1) > 0 Then
                                For I = 1 To SLD.Frame(Upto + 1)
                                    tmp.Append("&nbsp;")
                                Next
                            End If

                            For I = 0 To SLD.Frame(Upto + 2) - 1
                                tmp.Append(Chr(SLD.Frame(Upto + 3 + I)))
                            Next

                            ' A later record with the same slot number replaces the earlier text,
                            ' while Cnt still counts both records.
                            Results(V) = tmp.ToString
                            Cnt += 1

                            Upto += SLD.Frame(Upto + 2) + 3
                            ' The loop stops once the next record's three-byte header would not
                            ' fit in the frame. Trailing bytes shorter than a record header are ignored.
                            If Upto + 2 > UBound(SLD.Frame) Then Exit Do
                        Loop

                        ' Slots 0 to 15 are joined with <br>, an empty slot adding a bare <br>,
                        ' until as many non-empty slots as records have been written. In the
                        ' example above, slot 0 is empty and slot 1 has text, so the result is
                        ' "<br>&nbsp;&nbsp;ABC<br>".
                        Dim tmp2 As New StringBuilder
                        Dim NumResults As Integer
                        For I = 0 To 15
                            If NumResults >= Cnt Then Exit For
                            If Results(I) <> "" Then
                                tmp2.Append(Results(I) & "<br>")
                                NumResults += 1
                            Else
                                tmp2.Append("<br>")
                            End If
                        Next

                        Dim DevStr As String
                        DevStr = tmp2.ToString
                        If OKToLog(DeviceToSet) Then
                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to " & tmp2.ToString, "")
                        End If
                        ' The text is stored with status 3. LevelChanged is not set, so it is
                        ' committed at FINISHUP only if the caller's commit flag is True.
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, tmp2.ToString, True)
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(E) " & CType(SLD.ccType, System.Enum).ToString)

                ' ALARM reports take one of two routes. A device whose ZWave_SensorType is below 1
                ' is decoded per manufacturer from the third and fourth frame bytes. Otherwise the
                ' frame goes through Handle_Alarm_Report as a notification, and the status follows
                ' the decoded alarm state.
                Case Zensys.ZWave.CommandClasses.Types.ALARM
                    Dim DeviceHandled As Boolean = False
                    ExitSub = False
                    If DeviceToSet.ZWave_SensorType < 1 Then
                        If SLD.Frame Is Nothing Then
                            ExitSub = True
                        Else
                            ' The manufacturer route reads Frame(2) and Frame(3), so at least four
                            ' bytes are required.
                            If SLD.Frame.Length < 4 Then
                                ExitSub = True
                            End If
                        End If
                        If ExitSub = True Then
                            If Status <> 17 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                LevelChanged = True
                            Else
                                LevelChanged = False
                            End If
                        Else
                            ' The manufacturer is taken from the parent. Without a parent, the
                            ' report falls to the generic handling at ParseSensor.
                            If dvParent IsNot Nothing Then
                                Dim AlarmCode As String

                                AlarmCode = ""

                                ' For manufacturer 59, only the two product codes compared below
                                ' are decoded. For any other product, DeviceHandled stays False
                                ' and the report changes nothing.
                                If dvParent.zwave_MFG_ID = 59 Then
                                    AlarmCode = ZWave_Devices.Schlage_Decode(dvParent, ZWave_Devices.Schlage_Decode_Enum.Product)
                                    If AlarmCode Is Nothing Then AlarmCode = ""
                                    If AlarmCode.Trim = "cKPL" Or AlarmCode.Trim = "cKPD" Then
                                        ' STATUS_STRING_ONLY is cleared, so the value table built
                                        ' below is used together with the text.
                                        DeviceToSet.misc = DeviceToSet.misc And Not Enums.MiscFlag.STATUS_STRING_ONLY
                                        Dim ALStr As String = ""
                                        Dim ALComment As String = ""
                                        ' acData defaults to the alarm type byte. Type &H10 takes
                                        ' the user number from the fourth byte instead: user 4
                                        ' gives acData 4 and the text "Code Entered: 4". Types
                                        ' without a Case keep the type byte and get the text OK.
                                        Dim acData As Integer = SLD.Frame(2)
                                        Select Case SLD.Frame(2)
                                            Case &H10
                                                acData = SLD.Frame(3)
                                                ALComment = "Code Entered: " & SLD.Frame(3).ToString
                                            Case &H90
                                                ALComment = "Lock Busy"
                                            Case &H30
                                                ALComment = "Factory Reset"
                                            Case &H60
                                                ALComment = "Tamper Lock-Out"
                                            Case &H70
                                                ALComment = "New Master Code Set"
                                        End Select
                                        ' An empty or comma-only comment is replaced by OK, so the
                                        ' string is never blank.
                                        If String.IsNullOrEmpty(ALComment) Then ALComment = ""
                                        If ALComment.Trim = "," Then ALComment = ""
                                        If ALComment.Trim = "" Then ALComment = "OK"
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, ALComment, True)
                                        ' The table gives user codes 1 to 19 their own entries and
                                        ' 9999 a generic entry. The other types are listed by
                                        ' their byte values in decimal: &H90 is 144, &H30 is 48,
                                        ' &H60 is 96 and &H70 is 112.
                                        If CheckValueStatus("User Code Entered", DeviceToSet.values) = False Then
                                            Dim newvalues As String = ""
                                            For I As Integer = 1 To 19
                                                newvalues &= "User Code " & I.ToString & " Entered" & Chr(2) & I.ToString & Chr(1)
                                            Next
                                            newvalues &= "User Code Entered" & Chr(2) & "9999" & Chr(1)
                                            newvalues &= "Lock Busy at Keypad" & Chr(2) & "144" & Chr(1)
                                            newvalues &= "Lock Reset to Factory Default" & Chr(2) & "48" & Chr(1)
                                            newvalues &= "Lock Disabled due to Tamper" & Chr(2) & "96" & Chr(1)
                                            newvalues &= "New Master Code" & Chr(2) & "112"
                                            DeviceToSet.values = newvalues
                                        End If
                                        If OKToLog(DeviceToSet) Then
                                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & acData.ToString, "")
                                        End If
                                        ' For any acData from 1 to 19, the value is first set to
                                        ' 9999 and committed at once, and then the actual number
                                        ' is written with status 3, so both values are stored in
                                        ' turn. A code 4 entry therefore stores 9999, commits it,
                                        ' then stores 4.
                                        If acData > 0 And acData < 20 Then
                                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, 9999, 0, GetStatusNow, True)
                                            CommitDeviceStatusNow()
                                        End If
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, acData, 0, GetStatusNow, True)
                                    End If
                                ElseIf dvParent.zwave_MFG_ID = 144 And dvParent.ZWave_CheckClass(&H62) Then
                                    DeviceToSet.misc = DeviceToSet.misc And Not Enums.MiscFlag.STATUS_STRING_ONLY
                                    Dim ALStr As String = ""
                                    Dim ALComment As String = ""
                                    Dim acData As Integer = SLD.Frame(2)
                                    Select Case SLD.Frame(2)
                                        Case &H11
                                            ALComment = HTML_StartFont("#FF0000") & "Locked by Button INCOMPLETE</font>"
                                        Case &H12
                                            ALComment = "Locked by Button"
                                        Case &H13
                                            ' User numbers are accepted only from 1 to 30. Type
                                            ' &H13 with user 7 gives acData 507. With user 0 or
                                            ' 31, acData stays at &H13 (19) and the text falls
                                            ' back to OK.
                                            If SLD.Frame(3) > 0 And SLD.Frame(3) < 31 Then
                                                acData = SLD.Frame(3) + 500
                                                ALComment = "Code Entered: " & SLD.Frame(3).ToString
                                            End If
                                        Case &H15
                                            ALComment = "Locked by Lever"
                                        Case &H16
                                            ALComment = "Unlocked by Lever"
                                        Case &H17
                                            ALComment = HTML_StartFont("#FF0000") & "Locked by Z-Wave INCOMPLETE</font>"
                                        Case &H18
                                            ALComment = "Locked by Z-Wave"
                                        Case &H19
                                            ALComment = "Unlocked by Z-Wave"
                                        Case &H1A
                                            ALComment = HTML_StartFont("#FF0000") & "Auto Lock INCOMPLETE</font>"
                                        Case &H1B
                                            ALComment = "Auto Locked"
                                        Case &H70
                                            If SLD.Frame(3) > 0 And SLD.Frame(3) < 31 Then
                                                acData = SLD.Frame(3) + 600
                                                ALComment = "Code Programmed: " & SLD.Frame(3).ToString
                                            End If
                                        Case &H20, &H21
                                            If SLD.Frame(3) > 0 And SLD.Frame(3) < 31 Then
                                                acData = SLD.Frame(3) + 700
                                                ALComment = "Code Removed: " & SLD.Frame(3).ToString
                                            End If
                                        Case &HA1
                                            ALComment = HTML_StartFont("#FF0000") & "Three Failures at Keypad</font>"
                                        Case &HA2
                                            If SLD.Frame(3) > 0 And SLD.Frame(3) < 31 Then
                                                acData = SLD.Frame(3) + 800
                                                ALComment = HTML_StartFont("#FF0000") & "Invalid Scheduled Access Attempt by User Code: " & SLD.Frame(3).ToString & "</font>"
                                            End If
                                        Case &HA7
                                            ALComment = HTML_StartFont("#D58000") & "Low Battery</font>"
                                        Case &HA8
                                            ALComment = HTML_StartFont("#FF0000") & "VERY Low Battery</font>"
                                        Case &HA9
                                            ALComment = HTML_StartFont("#FF0000") & "Battery TOO LOW To Operate Lock</font>"

                                        ' Unlisted types go to the generic handling at ParseSensor
                                        ' without writing the lock text or the table.
                                        Case Else
                                            DeviceHandled = True
                                            GoTo ParseSensor
                                    End Select
                                    If String.IsNullOrEmpty(ALComment) Then ALComment = ""
                                    If ALComment.Trim = "," Then ALComment = ""
                                    If ALComment.Trim = "" Then ALComment = "OK"
                                    SetDevString(DeviceToSet.hc, DeviceToSet.dc, ALComment, True)
                                    ' The table labels the listed type bytes in decimal: &H1A is
                                    ' 26, &H1B 27, &H11 17, &H12 18, &H17 23, &H18 24, &H19 25,
                                    ' &H15 21, &H16 22, &HA1 161, &HA7 167, &HA8 168 and &HA9 169.
                                    ' It also covers the offset user-code ranges 501 to 530, 601
                                    ' to 630, 701 to 730 and 801 to 830, plus 9999.
                                    If CheckValueStatus("User Code Entered", DeviceToSet.values) = False Then
                                        Dim newvalues As String = ""
                                        newvalues &= "Auto Lock INCOMPLETE" & Chr(2) & "26" & Chr(1)
                                        newvalues &= "Auto Locked" & Chr(2) & "27" & Chr(1)
                                        newvalues &= "Locked by Button INCOMPLETE" & Chr(2) & "17" & Chr(1)
                                        newvalues &= "Locked by Button" & Chr(2) & "18" & Chr(1)
                                        newvalues &= "Unlocked by Z-Wave" & Chr(2) & "25" & Chr(1)
                                        newvalues &= "Locked by Z-Wave" & Chr(2) & "24" & Chr(1)
                                        newvalues &= "Locked by Z-Wave INCOMPLETE" & Chr(2) & "23" & Chr(1)
                                        newvalues &= "Locked by Lever" & Chr(2) & "21" & Chr(1)
                                        newvalues &= "Unlocked by Lever" & Chr(2) & "22" & Chr(1)
                                        newvalues &= "Three Failures at Keypad" & Chr(2) & "161" & Chr(1)
                                        newvalues &= "Low Battery" & Chr(2) & "167" & Chr(1)
                                        newvalues &= "VERY Low Battery" & Chr(2) & "168" & Chr(1)
                                        newvalues &= "Battery TOO LOW To Operate Lock" & Chr(2) & "169" & Chr(1)
                                        For I As Integer = 1 To 30
                                            newvalues &= "User Code " & I.ToString & " Entered" & Chr(2) & (I + 500).ToString & Chr(1)
                                        Next
                                        newvalues &= "User Code Entered" & Chr(2) & "9999" & Chr(1)
                                        For I As Integer = 1 To 30
                                            newvalues &= "User Code " & I.ToString & " Programmed" & Chr(2) & (I + 600).ToString & Chr(1)
                                            newvalues &= "User Code " & I.ToString & " Removed" & Chr(2) & (I + 700).ToString & Chr(1)
                                        Next
                                        For I As Integer = 1 To 29
                                            newvalues &= "Invalid Scheduled Access Attempt by User Code " & I.ToString & Chr(2) & (I + 800).ToString & Chr(1)
                                        Next
                                        newvalues &= "Invalid Scheduled Access Attempt by User Code 30" & Chr(2) & "830"
                                        DeviceToSet.values = newvalues
                                    End If
                                    If OKToLog(DeviceToSet) Then
                                        WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & acData.ToString, "")
                                    End If
                                    ' As for the other lock, a code-entered event (501 to 530)
                                    ' first stores and commits 9999, and then the specific code is
                                    ' stored.
                                    If acData > 500 And acData < 531 Then
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, 9999, 0, GetStatusNow, True)
                                        CommitDeviceStatusNow()
                                    End If
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, acData, 0, GetStatusNow, True)
                                    ' Events that imply a bolt position are mirrored onto the
                                    ' node's &H62 child. Code entry and the two unlocked events
                                    ' set the child to status 3 with value SWITCHED_OFF. The four
                                    ' locked events set status 2, followed by the value
                                    ' SWITCHED_ON. For example, acData 507 or 25 unlocks the child
                                    ' and 24 locks it; all other events leave it alone.
                                    Dim TryParseBinary As Boolean
                                    TryParseBinary = False
                                    Select Case acData
                                        Case 501 To 530
                                            TryParseBinary = True
                                        Case 25 'Unlocked by Z-Wave
                                            TryParseBinary = True
                                        Case 22 'Unlocked by Lever
                                            TryParseBinary = True
                                        Case 27 'Auto Locked
                                            TryParseBinary = True
                                        Case 18 'Locked by Button
                                            TryParseBinary = True
                                        Case 24 'Locked by Z-Wave
                                            TryParseBinary = True
                                        Case 21 'Locked by Lever
                                            TryParseBinary = True
                                    End Select
                                    If TryParseBinary = True Then
                                        Dim childDev As Classes.DeviceClass = Nothing
                                        Try
                                            ' The child is found on the parent's node by class
                                            ' &H62 and SLD.Instance. If it is missing, only the
                                            ' alarm device is updated.
                                            childDev = Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, &H62, SLD.Instance, -1, -1)
                                        Catch ex As Exception
                                            childDev = Nothing
                                        End Try
                                        If childDev IsNot Nothing Then
                                            Select Case acData
                                                ' The locked case writes status 2 with SWITCHED_OFF
                                                ' and then the code-19 write with SWITCHED_ON, the
                                                ' same pattern the DOOR_LOCK branch uses for Locked.
                                                Case 501 To 530, 25, 22 'Code Entered, Unlocked by Z-Wave, Unlocked by Lever
                                                    If OKToLog(childDev) Then WriteMon("Device Update", "Device: " & DeviceName(childDev) & " Status set to OFF", "")
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 19, SWITCHED_OFF, 0, GetStatusNow, True)
                                                Case 27, 18, 24, 21 'Auto Locked, Locked by Button, Locked by Z-Wave, Locked by Lever
                                                    If OKToLog(childDev) Then WriteMon("Device Update", "Device: " & DeviceName(childDev) & " Status set to ON", "")
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 2, SWITCHED_OFF, 0, GetStatusNow, False)
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 19, SWITCHED_ON, 0, GetStatusNow, True)
                                            End Select
                                        End If
                                    End If

                                    ' After every decoded lock event, the node's &H80 child with
                                    ' the same instance as this alarm device is asked for a new
                                    ' battery level, without waiting for the reply.
                                    If dvParent IsNot Nothing Then
                                        Dim BatDev As Classes.DeviceClass = Nothing
                                        Try
                                            BatDev = gZwave.Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, &H80, DeviceToSet.ZWave_CommandClass_Instance, -1, -1)
                                        Catch ex As Exception
                                            BatDev = Nothing
                                        End Try
                                        If BatDev IsNot Nothing Then
                                            Get_Set_Battery_Level(BatDev, clsZwave.eWaitOrNot.DoNotWait, False, Nothing)
                                        End If
                                    End If
                                ElseIf dvParent.zwave_MFG_ID = 265 And dvParent.ZWave_CheckClass(&H62) Then
                                    DeviceToSet.misc = DeviceToSet.misc And Not Enums.MiscFlag.STATUS_STRING_ONLY
                                    Dim ALStr As String = ""
                                    Dim ALComment As String = ""
                                    Dim acData As Integer
                                    Try
                                        ' acData first takes the two bytes added as Byte values,
                                        ' or 0 if that throws. Every listed type below overwrites
                                        ' it; only unlisted types keep it.
                                        acData = CType(CByte((SLD.Frame(2) << 0)) + SLD.Frame(3), Byte)
                                    Catch ex As Exception
                                        acData = 0
                                    End Try
                                    ' Type &HF0 leaves through ALLDONE. Nothing is written, and
                                    ' FINISHUP, with its commit, is skipped.
                                    Select Case SLD.Frame(2)
                                        Case &HF0
                                            GoTo ALLDONE
                                        Case &H70
                                            ALComment = "Code Programmed: " & SLD.Frame(3).ToString
                                            ' User-code events add the fourth byte to their
                                            ' offset. Type &H70 with user 12 gives 2012, labelled
                                            ' "User Code 12 Programmed" in the table built below.
                                            acData = 2000 + SLD.Frame(3)

                                        Case &H71
                                            ALComment = HTML_StartFont("#FF0000") & "Duplicate User Code Error: " & SLD.Frame(3).ToString & "</font>"
                                            acData = 4000 + SLD.Frame(3)

                                        Case &H21
                                            ALComment = "Code REMOVED: " & SLD.Frame(3).ToString
                                            acData = 3000 + SLD.Frame(3)
                                        Case &H15
                                            ALComment = "Locked Manually"
                                            acData = 111

                                        Case &H16
                                            ALComment = "Unlocked Manually"
                                            acData = 110

                                        Case &H18
                                            ALComment = "Locked by Z-Wave"
                                            acData = 121

                                        Case &H19
                                            ALComment = "Unlocked by Z-Wave"
                                            acData = 120

                                        Case &H1B
                                            ALComment = "Auto Locked"
                                            acData = 131

                                        Case &H13
                                            ALComment = "Code Entered: " & SLD.Frame(3).ToString
                                            acData = 1000 + SLD.Frame(3)

                                        Case &H9
                                            ALComment = HTML_StartFont("#FF0000") & "Deadbolt Motor Jammed</font>"
                                            acData = 140

                                        Case &H82
                                            ALComment = HTML_StartFont("#FF0000") & "RF Module Power Cycled</font>"
                                            acData = 150

                                        Case &HA9
                                            ALComment = HTML_StartFont("#FF0000") & "BATTERY TOO LOW TO OPERATE</font>"
                                            acData = 180

                                        Case &HA8
                                            ALComment = HTML_StartFont("#D58000") & "Battery Level Critical</font>"
                                            acData = 170

                                        Case &HA7
                                            ALComment = "Battery is Low"
                                            acData = 160

                                        Case &HA1
                                            ALComment = HTML_StartFont("#FF0000") & "Tamper Alarm</font>"
                                            acData = 190
                                        ' An unlisted type sets DeviceHandled but carries on. The
                                        ' text OK, the table and acData are still written here,
                                        ' and then the generic handling at ParseSensor runs as
                                        ' well, clearing the table and replacing the text.
                                        Case Else
                                            DeviceHandled = True
                                    End Select
                                    If String.IsNullOrEmpty(ALComment) Then ALComment = ""
                                    If ALComment.Trim = "," Then ALComment = ""
                                    If ALComment.Trim = "" Then ALComment = "OK"
                                    SetDevString(DeviceToSet.hc, DeviceToSet.dc, ALComment, True)
                                    ' The table holds 1011 pairs: ten fixed events, four entries
                                    ' for each user number from 0 to 249 (offsets 1000, 2000, 3000
                                    ' and 4000), and the tamper alarm at 190. It is built only
                                    ' when its marker label is missing.
                                    If CheckValueStatus("Code Entered", DeviceToSet.values) = False Then
                                        Dim newvalues As String = ""
                                        newvalues &= "Locked Manually" & Chr(2) & "111" & Chr(1)
                                        newvalues &= "Unlocked Manually" & Chr(2) & "110" & Chr(1)
                                        newvalues &= "Locked by Z-Wave" & Chr(2) & "121" & Chr(1)
                                        newvalues &= "Unlocked by Z-Wave" & Chr(2) & "120" & Chr(1)
                                        newvalues &= "Auto Locked" & Chr(2) & "131" & Chr(1)
                                        newvalues &= HTML_StartFont("#FF0000") & "Deadbolt Motor Jammed</font>" & Chr(2) & "140" & Chr(1)
                                        newvalues &= HTML_StartFont("#FF0000") & "RF Module Power Cycled</font>" & Chr(2) & "150" & Chr(1)
                                        newvalues &= HTML_StartFont("#FF0000") & "BATTERY TOO LOW TO OPERATE</font>" & Chr(2) & "180" & Chr(1)
                                        newvalues &= HTML_StartFont("#D58000") & "Battery Level Critical</font>" & Chr(2) & "170" & Chr(1)
                                        newvalues &= "Battery is Low" & Chr(2) & "160" & Chr(1)
                                        For I As Integer = 0 To 249
                                            newvalues &= "User Code " & I.ToString & " Entered" & Chr(2) & (I + 1000).ToString & Chr(1)
                                            newvalues &= "User Code " & I.ToString & " Programmed" & Chr(2) & (I + 2000).ToString & Chr(1)
                                            newvalues &= "User Code " & I.ToString & " Removed" & Chr(2) & (I + 3000).ToString & Chr(1)
                                            newvalues &= "Duplicate User Code " & I.ToString & " Error" & Chr(2) & (I + 4000).ToString & Chr(1)

                                        Next
                                        newvalues &= HTML_StartFont("#FF0000") & "Tamper Alarm</font>" & Chr(2) & "190"
                                        DeviceToSet.values = newvalues
                                    End If
                                    If OKToLog(DeviceToSet) Then
                                        WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & acData.ToString, "")
                                    End If
                                    ' The alarm device always gets status 3 with acData as its
                                    ' value.
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, acData, 0, GetStatusNow, True)
                                    Dim TryParseBinary As Boolean
                                    TryParseBinary = False
                                    ' Events mirrored onto the lock child are code entry (1000 to
                                    ' 1249), the manual, Z-Wave and automatic lock events, and the
                                    ' motor jam. Code entry, the unlocks and the jam (140) set the
                                    ' child to status 3. The locks set status 2 with value
                                    ' SWITCHED_ON. For example, 1012 or 140 marks the child
                                    ' unlocked and 121 marks it locked.
                                    Select Case acData
                                        Case 1000 To 1249
                                            TryParseBinary = True
                                        Case 111 'Locked Manually
                                            TryParseBinary = True
                                        Case 110 'Unlocked Manually
                                            TryParseBinary = True
                                        Case 121 'Locked by Z-Wave
                                            TryParseBinary = True
                                        Case 120 'Unlocked by Z-Wave
                                            TryParseBinary = True
                                        Case 131 'Auto Locked
                                            TryParseBinary = True
                                        Case 140 'Deadbolt Motor Jammed
                                            TryParseBinary = True
                                    End Select
                                    If TryParseBinary = True Then
                                        Dim childDev As Classes.DeviceClass = Nothing
                                        Try
                                            childDev = Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, &H62, SLD.Instance, -1, -1)
                                        Catch ex As Exception
                                            childDev = Nothing
                                        End Try
                                        If childDev IsNot Nothing Then
                                            Select Case acData
                                                Case 1000 To 1249, 110, 120, 140
                                                    If OKToLog(childDev) Then WriteMon("Device Update", "Device: " & DeviceName(childDev) & " Status set to OFF", "")
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 19, SWITCHED_OFF, 0, GetStatusNow, True)
                                                Case 111, 121, 131 'Locked Manually, Locked by Z-Wave, Auto Locked
                                                    If OKToLog(childDev) Then WriteMon("Device Update", "Device: " & DeviceName(childDev) & " Status set to ON", "")
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 2, SWITCHED_OFF, 0, GetStatusNow, False)
                                                    UpdateValueStatusArray(childDev.hc, childDev.dc, 19, SWITCHED_ON, 0, GetStatusNow, True)
                                            End Select
                                        End If
                                    End If

                                    ' The &H80 battery child is refreshed without waiting, the
                                    ' same way as for the other lock manufacturer.
                                    If dvParent IsNot Nothing Then
                                        Dim BatDev As Classes.DeviceClass = Nothing
                                        Try
                                            BatDev = gZwave.Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, &H80, DeviceToSet.ZWave_CommandClass_Instance, -1, -1)
                                        Catch ex As Exception
                                            BatDev = Nothing
                                        End Try
                                        If BatDev IsNot Nothing Then
                                            Get_Set_Battery_Level(BatDev, clsZwave.eWaitOrNot.DoNotWait, False, Nothing)
                                        End If
                                    End If
                                Else
                                    ' Any other manufacturer falls to the generic handling at
                                    ' ParseSensor.
                                    DeviceHandled = True
                                End If
                            Else
                                DeviceHandled = True
                            End If

' Generic alarm handling. It is reached by falling through when DeviceHandled is True, or by the
' GoTo from the manufacturer-144 Case Else. It starts by clearing the value table.
ParseSensor:
                            If DeviceHandled = True Then
                                DeviceToSet.values = ""
                                ' Manufacturer 134 devices with product type 2 treat the fourth
                                ' byte as a tamper switch. A nonzero byte stores the text Tamper
                                ' Switch and status 2 with that byte. Zero stores OK and status 3.
                                If DeviceToSet.zwave_MFG_ID = 134 And DeviceToSet.zwave_MFG_Prod_Type = 2 Then
                                    If SLD.Frame(3) > 0 Then
                                        If OKToLog(DeviceToSet) Then
                                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                                        End If
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "Tamper Switch", True)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.Frame(3), 0, GetStatusNow, True)
                                    Else
                                        If OKToLog(DeviceToSet) Then
                                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                        End If
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "OK", True)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                                    End If
                                Else
                                    ' All other devices show text only, for example "Type 7, Level
                                    ' 255". Status 2 carries the level byte when it is nonzero;
                                    ' otherwise status 3 is stored.
                                    DeviceToSet.misc = DeviceToSet.misc Or Enums.MiscFlag.STATUS_STRING_ONLY
                                    Dim AV_Comment As String = "Type " & SLD.Frame(2).ToString & ", Level " & SLD.Frame(3).ToString
                                    SetDevString(DeviceToSet.hc, DeviceToSet.dc, AV_Comment, True)
                                    If SLD.Frame(3) > 0 Then
                                        If OKToLog(DeviceToSet) Then
                                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                                        End If
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.Frame(3), 0, GetStatusNow, False)
                                    Else
                                        If OKToLog(DeviceToSet) Then
                                            WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                                        End If
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Notification route. At least nine bytes are required; otherwise the
                        ' report goes to the unknown-state handling.
                        ExitSub = False
                        If SLD.Frame Is Nothing Then
                            ExitSub = True
                        Else
                            If SLD.Frame.Length < 9 Then
                                ExitSub = True
                            End If
                        End If
                        If ExitSub = False Then
                            Dim AlarmType As Byte
                            Dim AlarmState As Byte
                            Dim AlarmLevel As Byte
                            Dim AlarmStatus As Byte
                            Dim NotificationType As Byte
                            Dim NotificationEvent As Byte
                            Dim AlarmString As String = ""
                            Dim AlarmEventString As String
                            Dim AlarmMessage As String

                            Dim Add_Data() As Byte = Nothing

                            AlarmEventString = ""
                            AlarmMessage = ""
                            ' Handle_Alarm_Report decodes the frame, given the node ID as a byte,
                            ' into the alarm fields, the notification type and event, and any
                            ' extra data. A False result goes to the unknown-state handling.
                            If Handle_Alarm_Report(SLD.Frame, CByte(SLD.dv.zwave_nodeid), AlarmType, AlarmState, AlarmLevel, AlarmStatus, NotificationType, NotificationEvent, Add_Data) = True Then
                                AlarmString = ZWave_Devices.Get_Alarm_Type_String(NotificationType)
                                AlarmEventString = ZWave_Devices.Get_Alarm_Event_String(NotificationType, NotificationEvent, Add_Data)
                                ' When the report's sensor type differs from this device's, the
                                ' report is moved to the sibling on the same node that has class
                                ' ALARM, the same instance and the report's sensor type. If no
                                ' valid node or sibling exists, the error is logged and the method
                                ' exits without committing.
                                If SLD.SensorType <> DeviceToSet.ZWave_SensorType Then
                                    Dim DevParent As Classes.DeviceClass = Nothing
                                    Dim DevID As Integer
                                    DevID = SLD.dv.zwave_nodeid
                                    If (SLD.dv.misc And Enums.MiscFlag.ZWAVE_MULTI_INSTANCE) <> 0 Then
                                        Try
                                            DevParent = ZWave_Utils.Get_ZWave_Parent(SLD.dv)
                                        Catch ex As Exception
                                            DevParent = Nothing
                                        End Try
                                        If DevParent IsNot Nothing Then
                                            DevID = DevParent.zwave_nodeid
                                        End If
                                    End If
                                    If ZW_Constants.InvalidNode(DevID) = True Then
                                        WriteMon("Error", "Alarm Report for type " & AlarmString & " received, but the corresponding device Node ID cannot be found. (1)", "")
                                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(F-1) " & CType(SLD.ccType, System.Enum).ToString)
                                        Exit Sub
                                    End If
                                    DevParent = Nothing
                                    Try
                                        DevParent = Find_Associated_Device_by_ccType(DevID, Zensys.ZWave.CommandClasses.Types.ALARM, SLD.Instance, SLD.SensorType, -1)
                                    Catch ex As Exception
                                        DevParent = Nothing
                                    End Try
                                    If DevParent Is Nothing Then
                                        WriteMon("Error", "Alarm Report for type " & AlarmString & " received, but the corresponding device Node ID cannot be found. (2)", "")
                                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(F-2) " & CType(SLD.ccType, System.Enum).ToString)
                                        Exit Sub
                                    End If
                                    ' Both SLD.dv and DeviceToSet switch to the sibling, so
                                    ' everything that follows, including FINISHUP, works on it.
                                    SLD.dv = DevParent
                                    DeviceToSet = DevParent
                                End If
                                ' Status and value are read from the device finally chosen, for
                                ' the change tests below.
                                Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                                Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)

                                If String.IsNullOrEmpty(AlarmEventString) Then AlarmEventString = "(Unknown) Alarm Event"
                                ' AlarmState SWITCHED_OFF stores OK, status 3 with SLD.level, and
                                ' then SWITCHED_OFF through the code-19 write. SWITCHED_ON stores
                                ' the event text, status 2 with SLD.level, and then 100. The first
                                ' write of each passes False in place of GetStatusNow. Any other
                                ' state goes to the unknown-state handling.
                                Select Case AlarmState
                                    Case SWITCHED_OFF
                                        If OKToLog(DeviceToSet) Then
                                            If Status <> 3 OrElse Val <> SWITCHED_OFF Then
                                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ALARM CLEARED (" & SLD.level.ToString & ")", "")
                                            End If
                                        End If
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "OK", True)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SLD.level, 0, False, False)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SWITCHED_OFF, 0, GetStatusNow, True)
                                    Case SWITCHED_ON
                                        If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to IN ALARM (" & SLD.level.ToString & ")", "")
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, AlarmEventString, True)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, False, False)
                                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, 100, 0, GetStatusNow, True)
                                    Case Else
                                        ExitSub = True
                                End Select

                            Else
                                ExitSub = True
                            End If
                        End If

                        ' Unknown-state handling for short frames, decoder failures and
                        ' unrecognised alarm states on the notification route.
                        If ExitSub = True Then
                            If Status <> 17 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                LevelChanged = True
                            Else
                                LevelChanged = False
                            End If
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(F) " & CType(SLD.ccType, System.Enum).ToString)

                ' SENSOR_ALARM reports need at least four bytes. Shorter or missing frames go to
                ' the unknown-state handling below.
                Case Zensys.ZWave.CommandClasses.Types.SENSOR_ALARM
                    ExitSub = False
                    If SLD.Frame Is Nothing Then
                        ExitSub = True
                    Else
                        If SLD.Frame.Length < 4 Then
                            ExitSub = True
                        End If
                    End If
                    If ExitSub = False Then
                        Dim AlarmStr As String = ""
                        Dim NSourceNodeID As Integer
                        Dim NType As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES
                        Dim NLevel As Integer
                        ' Handle_SensorAlarm_Report decodes the source node, the alarm type and
                        ' the alarm level. A False result goes to the unknown-state handling.
                        If Handle_SensorAlarm_Report(SLD.Frame, NSourceNodeID, NType, NLevel, RecordValue_Seconds) = True Then
                            AlarmStr = ZWave_Devices.Get_Alarm_Sensor_Type_String(NType)
                            ' Same sibling redirect as for ALARM, using class SENSOR_ALARM and the
                            ' report's sensor type, and again rewriting SLD.dv.
                            If SLD.SensorType <> DeviceToSet.ZWave_SensorType Then
                                Dim DevParent As Classes.DeviceClass = Nothing
                                Dim DevID As Integer
                                DevID = SLD.dv.zwave_nodeid
                                If (SLD.dv.misc And Enums.MiscFlag.ZWAVE_MULTI_INSTANCE) <> 0 Then
                                    Try
                                        DevParent = ZWave_Utils.Get_ZWave_Parent(SLD.dv)
                                    Catch ex As Exception
                                        DevParent = Nothing
                                    End Try
                                    If DevParent IsNot Nothing Then
                                        DevID = DevParent.zwave_nodeid
                                    End If
                                End If
                                If ZW_Constants.InvalidNode(DevID) = True Then
                                    WriteMon("Error", "Alarm Sensor Report for type " & AlarmStr & " received, but the corresponding device Node ID cannot be found. (1)", "")
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(G-1) " & CType(SLD.ccType, System.Enum).ToString)
                                    Exit Sub
                                End If
                                DevParent = Nothing
                                Try
                                    DevParent = Find_Associated_Device_by_ccType(DevID, Zensys.ZWave.CommandClasses.Types.SENSOR_ALARM, SLD.Instance, SLD.SensorType, -1)
                                Catch ex As Exception
                                    DevParent = Nothing
                                End Try
                                If DevParent Is Nothing Then
                                    WriteMon("Error", "Alarm Sensor Report for type " & AlarmStr & " received, but the corresponding device Node ID cannot be found. (2)", "")
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(G-2) " & CType(SLD.ccType, System.Enum).ToString)
                                    Exit Sub
                                End If
                                SLD.dv = DevParent
                                DeviceToSet = DevParent
                            End If
                            Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                            Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                            ' The table maps 0 to OK, 255 to In Alarm, 1 to 100 to "Alarm n%", and
                            ' 101...254 to an invalid state. Building it clears the status string.
                            If CheckValueStatus("In Alarm", DeviceToSet.values) = False Then
                                Dim newvalues As String = ""
                                newvalues &= "OK" & Chr(2) & "0" & Chr(1)
                                newvalues &= "In Alarm" & Chr(2) & "255" & Chr(1)
                                For I As Integer = 1 To 100
                                    newvalues &= "Alarm " & I.ToString & "%" & Chr(2) & I.ToString & Chr(1)
                                Next
                                newvalues &= "~Invalid State" & Chr(2) & "101...254"
                                DeviceToSet.values = newvalues
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            End If

                            If String.IsNullOrEmpty(AlarmStr) Then AlarmStr = "Z-Wave (Unknown) Alarm Sensor"
                            ' The case is chosen by NLevel from the frame, but the value written
                            ' is SLD.level. SWITCHED_OFF and SWITCHED_ON are tested before the 1
                            ' to 100 range. An NLevel of 40 stores status 4 with SLD.level. An
                            ' NLevel that matches neither constant nor the range goes to the
                            ' unknown-state handling.
                            Select Case NLevel
                                Case SWITCHED_OFF
                                    If Status <> 3 OrElse Val <> SWITCHED_OFF Then
                                        If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF (" & SLD.level.ToString & ")", "")
                                    End If
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SLD.level, 0, GetStatusNow, False)
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                                Case SWITCHED_ON
                                    If Status <> 2 OrElse Val <> SWITCHED_ON Then
                                        If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON (" & SLD.level.ToString & ")", "")
                                    End If
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                                Case 1 To 100
                                    If Status <> 4 OrElse Val <> SLD.level Then
                                        If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to DIM (" & SLD.level.ToString & ")", "")
                                    End If
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, SLD.level, 0, GetStatusNow, False)
                                    UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                                Case Else
                                    ExitSub = True
                            End Select
                        Else
                            ExitSub = True
                        End If
                    End If
                    If ExitSub = True Then
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(G) " & CType(SLD.ccType, System.Enum).ToString)

                ' Switch reports. Devices matched by the valve test and the siren test get their
                ' own tables and level mappings. Every other switch is treated as on, off or dim.
                Case Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY, Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL, Zensys.ZWave.CommandClasses.Types.SWITCH_TOGGLE_BINARY, Zensys.ZWave.CommandClasses.Types.SWITCH_TOGGLE_MULTILEVEL
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: for " & DeviceName(DeviceToSet) & " TO " & SLD.level.ToString)
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                    Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                    ' The valve table maps Open to 0 and Closed to 255. SWITCHED_OFF is logged as
                    ' OPEN and stored as status 3; SWITCHED_ON is logged as CLOSED and stored as
                    ' status 2. Level 1000 is the open-pending state, stored as status 2 with
                    ' value 1000. Other levels write nothing. SHOW_VALUES is set whenever the
                    ' table is built.
                    If IsFortrezZValve(DeviceToSet) Then
                        If Me.CheckValueStatus("Open", DeviceToSet.values) = False Then
                            Dim newvalues As String = ""
                            newvalues = newvalues & "Open" & Chr(2) & "0" & Chr(1)
                            newvalues = newvalues & "Closed" & Chr(2) & "255" & Chr(1)
                            newvalues = newvalues & "~Open Pending" & Chr(2) & "1000" & Chr(1)
                            newvalues = newvalues & "~Invalid State" & Chr(2) & "101...254"
                            DeviceToSet.values = newvalues
                            DeviceToSet.misc = DeviceToSet.misc Or Enums.MiscFlag.SHOW_VALUES
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                        End If
                        If SLD.level = SWITCHED_OFF Then
                            If Status <> 3 OrElse Val <> SWITCHED_OFF Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OPEN (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        ElseIf SLD.level = SWITCHED_ON Then
                            If Status <> 2 OrElse Val <> SWITCHED_ON Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to CLOSED (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        ElseIf SLD.level = 1000 Then
                            If Status <> 3 OrElse Val <> 1000 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OPEN PENDING (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        End If
                    ElseIf IsFortrezZSiren(DeviceToSet) Then
                        If Me.CheckValueStatus("Siren", DeviceToSet.values) = False Then
                            Dim newvalues As String = ""
                            newvalues = newvalues & "Off" & Chr(2) & "0" & Chr(1)
                            newvalues = newvalues & "Siren and Strobe" & Chr(2) & "255" & Chr(1)
                            newvalues = newvalues & "Strobe" & Chr(2) & "1" & Chr(1)
                            newvalues = newvalues & "~Strobe" & Chr(2) & "2...33" & Chr(1)
                            newvalues = newvalues & "Siren" & Chr(2) & "34" & Chr(1)
                            newvalues = newvalues & "~Siren" & Chr(2) & "35...66" & Chr(1)
                            newvalues = newvalues & "~Siren and Strobe" & Chr(2) & "67...99" & Chr(1)
                            newvalues = newvalues & "~Invalid State" & Chr(2) & "100...254"
                            DeviceToSet.values = newvalues
                            DeviceToSet.misc = DeviceToSet.misc Or Enums.MiscFlag.SHOW_VALUES
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                        End If
                        If SLD.level = SWITCHED_OFF Then
                            If Status <> 3 OrElse Val <> SWITCHED_OFF Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        ElseIf SLD.level = SWITCHED_ON Then
                            If Status <> 2 OrElse Val <> SWITCHED_ON Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to SIREN and STROBE (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        ElseIf SLD.level >= 1 And SLD.level <= 50 Then
                            If Val <> SLD.level Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to STROBE (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        ElseIf SLD.level >= 51 And SLD.level <= SWITCHED_ON_FULL Then
                            If Status <> 2 OrElse Val <> SLD.level Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to SIREN (" & SLD.level.ToString & ")", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        Else
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to INVALID LEVEL (" & SLD.level.ToString & ")", "")
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        End If
                    Else
                        ' Generic switch. SWITCHED_ON_FULL or 100 stores status 2 with 100.
                        ' SWITCHED_OFF stores status 3. Each of these sets LevelChanged whether or
                        ' not the stored state differed.
                        If SLD.level = SWITCHED_ON_FULL Or SLD.level = 100 Then
                            If Status <> 2 OrElse Val <> 100 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                            End If

                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, True)
                            LevelChanged = True
                        ElseIf SLD.level = SWITCHED_ON Then
                            ' SWITCHED_ON on a dimmable device is stored as status 4 with 100 and
                            ' logged as ON (Previous). On a non-dimmable device it is status 2
                            ' with 100.
                            If DeviceToSet.can_dim = True Then
                                If Status <> 4 OrElse Val <> 100 Then
                                    If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON (Previous)", "")
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, 100, 0, GetStatusNow, True)
                                LevelChanged = True
                            Else
                                If Status <> 2 OrElse Val <> 100 Then
                                    If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                                End If
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, True)
                                LevelChanged = True
                            End If

                        ElseIf SLD.level = SWITCHED_OFF Then
                            If Status <> 3 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                            LevelChanged = True

                        ElseIf SLD.level > 0 And SLD.level < SWITCHED_ON_FULL Then
                            ' A dim level clears the string (the pairs, the device's controls,
                            ' stay). LevelChanged is set only when the status or level really
                            ' changed, so repeated identical dim reports are committed only if the
                            ' caller asks.
                            If Status <> 4 OrElse Val <> SLD.level Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to DIM " & SLD.level.ToString & "%", "")
                            End If
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            ' For example, a stored status 4 with value 50 and a new level 50
                            ' gives False, while a new level 60 gives True.
                            If Status <> 4 OrElse Val <> SLD.level Then
                                LevelChanged = True
                            Else
                                LevelChanged = False
                            End If
                        Else
                            ' Levels that fit none of the cases above, such as negatives not
                            ' caught by the pre-read or values above SWITCHED_ON_FULL, go to the
                            ' unknown-state handling.
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  ELSE FALL-THROUGH")
                            If Status <> 17 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                LevelChanged = True
                            Else
                                LevelChanged = False
                            End If
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(H) " & CType(SLD.ccType, System.Enum).ToString)

                ' Door-lock reports: SWITCHED_ON is locked, SWITCHED_OFF or 1 is unlocked, and
                ' anything else is unknown.
                Case Zensys.ZWave.CommandClasses.Types.DOOR_LOCK
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                    Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                    If CheckValueStatus("Unlocked", DeviceToSet.values) = False Then
                        Dim newvalues As String = ""
                        ' Devices from manufacturer 144 get an extra entry, 1 as Unlocked with
                        ' Timeout, so their invalid range starts at 2.
                        If DeviceToSet.zwave_MFG_ID = 144 Then
                            newvalues = newvalues & "Unlocked" & Chr(2) & "0" & Chr(1)
                            newvalues = newvalues & "Unlocked with Timeout" & Chr(2) & "1" & Chr(1)
                            newvalues = newvalues & "Locked" & Chr(2) & "255" & Chr(1)
                            newvalues = newvalues & "~Invalid State" & Chr(2) & "2...254"
                        Else
                            newvalues = newvalues & "Unlocked" & Chr(2) & "0" & Chr(1)
                            newvalues = newvalues & "Locked" & Chr(2) & "255" & Chr(1)
                            newvalues = newvalues & "~Invalid State" & Chr(2) & "1...254"
                        End If
                        DeviceToSet.values = newvalues
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                    End If
                    ' Locked is stored as status 2 with value SWITCHED_OFF, followed by the
                    ' code-19 write carrying SWITCHED_ON.
                    If SLD.level = SWITCHED_ON Then                 'Locked
                        If Val <> SWITCHED_ON OrElse Status <> 2 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to Locked", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SWITCHED_OFF, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SWITCHED_ON, 0, GetStatusNow, True)
                        LevelChanged = True
                    ElseIf SLD.level = SWITCHED_OFF Or SLD.level = 1 Then        'Unlocked
                        If Val <> SWITCHED_OFF OrElse Status <> 3 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to Unlocked", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SLD.level, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                        LevelChanged = True
                    Else
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to value " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SLD.level, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(I) " & CType(SLD.ccType, System.Enum).ToString)

                ' LOCK reports use 1 for locked and 0 for unlocked, with the same status pattern
                ' as DOOR_LOCK.
                Case Zensys.ZWave.CommandClasses.Types.LOCK
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                    Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                    If CheckValueStatus("Unlocked", DeviceToSet.values) = False Then
                        Dim newvalues As String = ""
                        newvalues = newvalues & "Unlocked" & Chr(2) & "0" & Chr(1)
                        newvalues = newvalues & "Locked" & Chr(2) & "1" & Chr(1)
                        newvalues = newvalues & "~Invalid State" & Chr(2) & "2...255"
                        DeviceToSet.values = newvalues
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                    End If
                    If SLD.level = 1 Then        'Locked
                        If Val <> 1 OrElse Status <> 2 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, SWITCHED_OFF, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, 1, 0, GetStatusNow, True)
                        LevelChanged = True
                    ElseIf SLD.level = 0 Then                 'Unlocked
                        If Val <> 0 OrElse Status <> 3 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SWITCHED_OFF, 0, GetStatusNow, True)
                        LevelChanged = True
                    Else
                        ' Any other level is stored as status 17 with value SWITCHED_OFF, and the
                        ' code-19 write then carries the reported level.
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SWITCHED_OFF, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(J) " & CType(SLD.ccType, System.Enum).ToString)

                ' The binary-sensor table depends on the device. The first group of
                ' manufacturer/product-type/product-ID triples gets Closed/Open. Manufacturer 132
                ' with product type 19, 99 or 97 gets OK/Alarm. The next triples, and the device
                ' test at the end, get No Motion/Motion. All other devices get the combined
                ' Off-Closed-No Motion labels. The outer test looks only for the combined label,
                ' so for the special devices the inner test decides whether to rebuild.
                Case Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY
                    If CheckValueStatus("Off-Closed-No Motion", DeviceToSet.values) = False Then
                        Dim newvalues As String = ""
                        If (DeviceToSet.zwave_MFG_ID = 96 And DeviceToSet.zwave_MFG_Prod_Type = 514 And DeviceToSet.zwave_MFG_Prod_ID = 1) Or (DeviceToSet.zwave_MFG_ID = 134 And DeviceToSet.zwave_MFG_Prod_Type = 2 And DeviceToSet.zwave_MFG_Prod_ID = 3) Or (DeviceToSet.zwave_MFG_ID = 112 And DeviceToSet.zwave_MFG_Prod_Type = 258 And DeviceToSet.zwave_MFG_Prod_ID = 1) Or (DeviceToSet.zwave_MFG_ID = 134 And DeviceToSet.zwave_MFG_Prod_Type = 2 And DeviceToSet.zwave_MFG_Prod_ID = 4) Then
                            'a simple open/closed sensor
                            If CheckValueStatus("Closed", DeviceToSet.values) = False Then
                                newvalues = newvalues & "Closed" & Chr(2) & "0" & Chr(1)
                                newvalues = newvalues & "Open" & Chr(2) & "255" & Chr(1)
                                newvalues = newvalues & "~Invalid State" & Chr(2) & "1...254"
                                DeviceToSet.values = newvalues
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            End If
                        ElseIf DeviceToSet.zwave_MFG_ID = 132 And (DeviceToSet.zwave_MFG_Prod_Type = 19 Or DeviceToSet.zwave_MFG_Prod_Type = 99 Or DeviceToSet.zwave_MFG_Prod_Type = 97) Then
                            If CheckValueStatus("Alarm", DeviceToSet.values) = False Then
                                newvalues = newvalues & "OK" & Chr(2) & "0" & Chr(1)
                                newvalues = newvalues & "Alarm" & Chr(2) & "255" & Chr(1)
                                newvalues = newvalues & "~Invalid State" & Chr(2) & "1...254"
                                DeviceToSet.values = newvalues
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            End If
                        ElseIf (DeviceToSet.zwave_MFG_ID = 1 And DeviceToSet.zwave_MFG_Prod_Type = 18770 And DeviceToSet.zwave_MFG_Prod_ID = 12336) Or (DeviceToSet.zwave_MFG_ID = 134 And DeviceToSet.zwave_MFG_Prod_Type = 2 And DeviceToSet.zwave_MFG_Prod_ID = 5) Or (DeviceToSet.zwave_MFG_ID = 96 And DeviceToSet.zwave_MFG_Prod_Type = 257 And DeviceToSet.zwave_MFG_Prod_ID = 1) Or IsHSM101(DeviceToSet) Then
                            If CheckValueStatus("No Motion", DeviceToSet.values) = False Then
                                newvalues = newvalues & "No Motion" & Chr(2) & "0" & Chr(1)
                                newvalues = newvalues & "Motion" & Chr(2) & "255" & Chr(1)
                                newvalues = newvalues & "~Invalid State" & Chr(2) & "1...254"
                                DeviceToSet.values = newvalues
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            End If
                        Else
                            newvalues = newvalues & "Off-Closed-No Motion" & Chr(2) & "0" & Chr(1)
                            newvalues = newvalues & "On-Open-Motion" & Chr(2) & "255" & Chr(1)
                            newvalues = newvalues & "~Invalid State" & Chr(2) & "1...254"
                            DeviceToSet.values = newvalues
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                        End If
                    End If
                    Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                    Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                    ' Level 0 stores status 3 with value 0 and then SWITCHED_OFF through the
                    ' code-19 write. A negative level goes to the unknown-state handling.
                    If SLD.level = 0 Then 'Off
                        If Val <> 0 OrElse Status <> 3 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF/CLOSED/NO MOTION", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, 0, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SWITCHED_OFF, 0, GetStatusNow, True)
                        LevelChanged = True
                    ElseIf SLD.level > 0 Then                 'On
                        ' Any positive level is normalised to 255, in SLD as well, so a level of
                        ' 99 is stored as status 2 with 255.
                        SLD.level = 255
                        If Val <> 255 OrElse Status <> 2 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON/OPEN/MOTION", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 255, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, 255, 0, GetStatusNow, True)
                        LevelChanged = True
                    Else
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SWITCHED_OFF, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(K) " & CType(SLD.ccType, System.Enum).ToString)

                ' Multilevel-sensor reports are decoded by Handle_Sensor_Multilevel_Report into
                ' the reading, scale, unit text and sensor type. A decode failure goes to the
                ' unknown-state handling.
                Case Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL
                    Dim RecordUnit As String = "Unknown"
                    Dim ZW_SensorType As ZW_Constants.ZW_Multilevel_Sensor_Type

                    Dim LumVal As Integer
                    ExitSub = False
                    If Handle_Sensor_Multilevel_Report(SLD.Frame, RecordValue, RecordValue_Scale, RecordUnit, ZW_SensorType, dvParent) = True Then
                        ' The stored value is the reading times 100, so two decimals survive in an
                        ' integer: 21.5 becomes 2150. Readings above Integer.MaxValue / 100
                        ' (21474836.47) are stored unscaled, so the multiplication cannot
                        ' overflow.
                        If RecordValue <= Integer.MaxValue / 100 Then
                            LumVal = CInt(RecordValue * 100)
                        Else
                            LumVal = CInt(RecordValue)
                        End If
                        ' When the report's sensor type differs from the device's, the report is
                        ' moved to the sibling on the same node that has class SENSOR_MULTILEVEL,
                        ' the same instance and that sensor type. Unlike the alarm classes, SLD.dv
                        ' is not rewritten. When no valid node or sibling exists, the error is
                        ' logged and the method exits without committing.
                        If DeviceToSet.ZWave_SensorType <> ZW_SensorType Then
                            Dim DevParent As Classes.DeviceClass = Nothing
                            Dim DevID As Integer
                            DevID = SLD.dv.zwave_nodeid
                            If (SLD.dv.misc And Enums.MiscFlag.ZWAVE_MULTI_INSTANCE) <> 0 Then
                                Try
                                    DevParent = ZWave_Utils.Get_ZWave_Parent(SLD.dv)
                                Catch ex As Exception
                                    DevParent = Nothing
                                End Try
                                If DevParent IsNot Nothing Then
                                    DevID = DevParent.zwave_nodeid
                                End If
                            End If
                            If ZW_Constants.InvalidNode(DevID) = True Then
                                WriteMon("Error", "(1) Sensor Multilevel Report for type " & CType(ZW_SensorType, System.Enum).ToString & " received, but the corresponding device Node ID cannot be found. (1)", "")
                                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(L-1) " & CType(SLD.ccType, System.Enum).ToString)
                                Exit Sub
                            End If
                            DevParent = Nothing
                            Try
                                DevParent = Find_Associated_Device_by_ccType(DevID, Zensys.ZWave.CommandClasses.Types.SENSOR_MULTILEVEL, SLD.Instance, ZW_SensorType, -1)
                            Catch ex As Exception
                                DevParent = Nothing
                            End Try
                            If DevParent Is Nothing Then
                                WriteMon("Error", "(2) Sensor Multilevel Report for type " & CType(ZW_SensorType, System.Enum).ToString & " received, but the corresponding device Node ID cannot be found.(2) Node/Instance=" & DevID.ToString & "/" & SLD.Instance.ToString, "")
                                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(L-2) " & CType(SLD.ccType, System.Enum).ToString)
                                Exit Sub
                            Else
                                DeviceToSet = DevParent
                            End If
                        End If
                        ' General-purpose readings from manufacturer 30, product type 2, IDs 1 or
                        ' 2 are treated as motion, so any positive reading becomes 255.
                        If ZW_SensorType = ZW_Constants.ZW_Multilevel_Sensor_Type.General_Purpose Then
                            If DeviceToSet.zwave_MFG_ID = 30 Then
                                If DeviceToSet.zwave_MFG_Prod_Type = 2 And (DeviceToSet.zwave_MFG_Prod_ID = 1 Or DeviceToSet.zwave_MFG_Prod_ID = 2) Then
                                    If LumVal > 0 Then
                                        LumVal = 255
                                    End If
                                End If
                            End If
                        End If
                        ' Such a device that has no table gets a No Motion/Motion table, which
                        ' also suppresses the numeric string built further down.
                        If String.IsNullOrEmpty(DeviceToSet.values) Then
                            If ZW_SensorType = ZW_Constants.ZW_Multilevel_Sensor_Type.General_Purpose Then
                                If DeviceToSet.zwave_MFG_ID = 30 Then
                                    If DeviceToSet.zwave_MFG_Prod_Type = 2 And (DeviceToSet.zwave_MFG_Prod_ID = 1 Or DeviceToSet.zwave_MFG_Prod_ID = 2) Then
                                        DeviceToSet.values = "No Motion" & Chr(2) & "0" & Chr(1) & "Motion" & Chr(2) & "255"
                                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ExitSub = True
                    End If
                    If ExitSub = False Then
                        Dim LumImgStr As String
                        LumImgStr = ""
                        ' Chooses a status image from the sensor type. Types not listed leave the
                        ' image name empty, which later gives a text-only string.
                        Select Case ZW_SensorType
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Luminance
                                ' Lux readings are banded by their raw value. For example, 150 lux
                                ' falls in the 80 to 319.99 band and gives luminance-68-75.
                                ' Readings below 0.00001 give luminance-00 and readings above
                                ' 10000 give luminance-100.
                                If RecordUnit.Trim.ToLower = "lux" Then
                                    Select Case RecordValue
                                        Case Is < 0.00001
                                            LumImgStr = "luminance-00.png"
                                        Case 0.000009 To 0.001999999999
                                            LumImgStr = "luminance-6-25.png"
                                        Case 0.002 To 0.00999999999
                                            LumImgStr = "luminance-18-75.png"
                                        Case 0.01 To 0.26999999999
                                            LumImgStr = "luminance-25.png"
                                        Case 0.27 To 0.9999999999
                                            LumImgStr = "luminance-31-25.png"
                                        Case 1 To 3.39999999999
                                            LumImgStr = "luminance-43-75.png"
                                        Case 3.4 To 49.9999999999
                                            LumImgStr = "luminance-50.png"
                                        Case 50 To 79.9999999999
                                            LumImgStr = "luminance-56-25.png"
                                        Case 80 To 319.9999999999
                                            LumImgStr = "luminance-68-75.png"
                                        Case 320 To 499.9999999999
                                            LumImgStr = "luminance-75.png"
                                        Case 500 To 999.9999999999
                                            LumImgStr = "luminance-81-25.png"
                                        Case 1000 To 10000
                                            LumImgStr = "luminance-93-75.png"
                                        Case Is > 10000
                                            LumImgStr = "luminance-100.png"
                                        Case Else
                                            LumImgStr = "unknown.gif"
                                    End Select
                                Else
                                    ' Other units are treated as a 0 to 100 scale after CInt
                                    ' rounding. For example, 45.6 rounds to 46 and gives
                                    ' luminance-43-75. Values outside 0 to 100 give unknown.gif.
                                    Select Case CInt(RecordValue)
                                        Case 0 To 5
                                            LumImgStr = "luminance-00.png"
                                        Case 6 To 10
                                            LumImgStr = "luminance-6-25.png"
                                        Case 11 To 23
                                            LumImgStr = "luminance-18-75.png"
                                        Case 24 To 26
                                            LumImgStr = "luminance-25.png"
                                        Case 27 To 30
                                            LumImgStr = "luminance-31-25.png"
                                        Case 31 To 47
                                            LumImgStr = "luminance-43-75.png"
                                        Case 48 To 51
                                            LumImgStr = "luminance-50.png"
                                        Case 52 To 57
                                            LumImgStr = "luminance-56-25.png"
                                        Case 58 To 73
                                            LumImgStr = "luminance-68-75.png"
                                        Case 74 To 76
                                            LumImgStr = "luminance-75.png"
                                        Case 77 To 82
                                            LumImgStr = "luminance-81-25.png"
                                        Case 83 To 94
                                            LumImgStr = "luminance-93-75.png"
                                        Case 95 To 100
                                            LumImgStr = "luminance-100.png"
                                        Case Else
                                            LumImgStr = "unknown.gif"
                                    End Select
                                End If
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Air_Temperature
                                ' A temperature is converted to the global scale when its unit
                                ' letter differs: C to F when gGlobalTempScaleF is True, F to C
                                ' when it is False. The stored hundredths value is then recomputed
                                ' from the converted reading.
                                If gGlobalTempScaleF = True And RecordUnit.Trim.ToLower = "c" Then
                                    Dim tRecordValue As Double
                                    tRecordValue = Convert_C_to_F(RecordValue, RecordUnit)
                                    RecordValue = tRecordValue
                                ElseIf gGlobalTempScaleF = False And RecordUnit.Trim.ToLower = "f" Then
                                    Dim tRecordValue As Double
                                    tRecordValue = Convert_F_to_C(RecordValue, RecordUnit)
                                    RecordValue = tRecordValue
                                End If
                                If RecordValue <= Integer.MaxValue / 100 Then
                                    LumVal = CInt(RecordValue * 100)
                                Else
                                    LumVal = CInt(RecordValue)
                                End If
                                ' With unit C, the image is chosen from the reading rounded to two
                                ' decimals. For example, 21.3 falls in 18.34 to 23.88 and gives
                                ' Thermometer-70. Readings outside -50 to 93.34 give unknown.gif.
                                If RecordUnit.Trim.ToLower = "c" Then
                                    Dim CTemp As Double
                                    Dim CTemp2 As Double
                                    CTemp = RecordValue
                                    CTemp2 = Math.Round(CTemp, 2)
                                    Select Case CTemp2
                                        Case -50 To -15
                                            LumImgStr = "Thermometer-00.png"
                                        Case -14.99 To -9.44
                                            LumImgStr = "Thermometer-10.png"
                                        Case -9.43 To -3.88
                                            LumImgStr = "Thermometer-20.png"
                                        Case -3.87 To 1.66
                                            LumImgStr = "Thermometer-30.png"
                                        Case 1.67 To 7.22
                                            LumImgStr = "Thermometer-40.png"
                                        Case 7.23 To 12.77
                                            LumImgStr = "Thermometer-50.png"
                                        Case 12.78 To 18.33
                                            LumImgStr = "Thermometer-60.png"
                                        Case 18.34 To 23.88
                                            LumImgStr = "Thermometer-70.png"
                                        Case 23.89 To 29.44
                                            LumImgStr = "Thermometer-80.png"
                                        Case 29.45 To 35
                                            LumImgStr = "Thermometer-90.png"
                                        Case 35.01 To 40
                                            LumImgStr = "Thermometer-100.png"
                                        Case 40.01 To 93.34
                                            LumImgStr = "Thermometer-110.png"
                                        Case Else
                                            LumImgStr = "unknown.gif"
                                    End Select
                                Else
                                    ' Any other unit is rounded to a whole number and banded in
                                    ' whole degrees. For example, 72.4 rounds to 72, which falls
                                    ' in 66 to 75 and gives Thermometer-70. Readings outside -50
                                    ' to 183 give unknown.gif.
                                    Dim FTemp As Integer
                                    FTemp = CInt(RecordValue)
                                    Select Case FTemp
                                        Case -50 To 5
                                            LumImgStr = "Thermometer-00.png"
                                        Case 6 To 15
                                            LumImgStr = "Thermometer-10.png"
                                        Case 16 To 25
                                            LumImgStr = "Thermometer-20.png"
                                        Case 26 To 35
                                            LumImgStr = "Thermometer-30.png"
                                        Case 36 To 45
                                            LumImgStr = "Thermometer-40.png"
                                        Case 46 To 55
                                            LumImgStr = "Thermometer-50.png"
                                        Case 56 To 65
                                            LumImgStr = "Thermometer-60.png"
                                        Case 66 To 75
                                            LumImgStr = "Thermometer-70.png"
                                        Case 76 To 85
                                            LumImgStr = "Thermometer-80.png"
                                        Case 86 To 95
                                            LumImgStr = "Thermometer-90.png"
                                        Case 96 To 104
                                            LumImgStr = "Thermometer-100.png"
                                        Case 105 To 183
                                            LumImgStr = "Thermometer-110.png"
                                        Case Else
                                            LumImgStr = "unknown.gif"
                                    End Select
                                End If
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Current, ZW_Constants.ZW_Multilevel_Sensor_Type.Power, ZW_Constants.ZW_Multilevel_Sensor_Type.Voltage
                                LumImgStr = "electricity.gif"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Air_Flow
                                LumImgStr = "airflow.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Atmospheric_Pressure, ZW_Constants.ZW_Multilevel_Sensor_Type.Barometric_Pressure
                                LumImgStr = "pressure.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.CO2_Level
                                LumImgStr = "CO2.gif"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Dew_Point
                                LumImgStr = "water.gif"
                            ' Wind direction in degrees is split into 16 sectors of 22.5 degrees
                            ' centred on the compass points. For example, 100 falls in 78.75 to
                            ' 101.24 and gives wind_E. Both ends of the circle, 0 and 360, map to
                            ' wind_N.
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Direction
                                'This is the windvane direction sensor - not to be confused with the Direction device (up/down)
                                Select Case RecordValue
                                    Case 0 To 11.24
                                        LumImgStr = "wind_N.png"
                                    Case 11.25 To 33.74
                                        LumImgStr = "wind_NNE.png"
                                    Case 33.75 To 56.24
                                        LumImgStr = "wind_NE.png"
                                    Case 56.25 To 78.74
                                        LumImgStr = "wind_ENE.png"
                                    Case 78.75 To 101.24
                                        LumImgStr = "wind_E.png"
                                    Case 101.25 To 123.74
                                        LumImgStr = "wind_ESE.png"
                                    Case 123.75 To 146.24
                                        LumImgStr = "wind_SE.png"
                                    Case 146.25 To 168.74
                                        LumImgStr = "wind_SSE.png"
                                    Case 168.75 To 191.24
                                        LumImgStr = "wind_S.png"
                                    Case 191.25 To 213.74
                                        LumImgStr = "wind_SSW.png"
                                    Case 213.75 To 236.24
                                        LumImgStr = "wind_SW.png"
                                    Case 236.25 To 258.74
                                        LumImgStr = "wind_WSW.png"
                                    Case 258.75 To 281.24
                                        LumImgStr = "wind_W.png"
                                    Case 281.25 To 303.74
                                        LumImgStr = "wind_WNW.png"
                                    Case 303.75 To 326.24
                                        LumImgStr = "wind_NW.png"
                                    Case 326.25 To 348.74
                                        LumImgStr = "wind_NNW.png"
                                    Case 348.75 To 360
                                        LumImgStr = "wind_N.png"
                                    Case Else
                                        LumImgStr = "unknown.gif"
                                End Select
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Distance
                                LumImgStr = "distance.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Rain_Rate
                                LumImgStr = "water.gif"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Relative_Humidity
                                LumImgStr = "water.gif"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Solar_Radiation
                                LumImgStr = "radiation.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Tank_Capacity
                                LumImgStr = "tank-capacity.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Tide_Level
                                LumImgStr = "tide.gif"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Velocity
                                LumImgStr = "velocity.png"
                            Case ZW_Constants.ZW_Multilevel_Sensor_Type.Weight
                                LumImgStr = "weight.png"
                        End Select

                        Dim tsLevel As String
                        tsLevel = ""
                        ' The current status, value and string are read before any write, for the
                        ' change tests below. The stored string is then cleared.
                        Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                        Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)

                        tsLevel = GetDeviceString(DeviceToSet.hc, DeviceToSet.dc)
                        If String.IsNullOrEmpty(tsLevel) Then tsLevel = ""
                        SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)

                        If Val <> LumVal Then
                            If OKToLog(DeviceToSet) Then
                                WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & RecordValue.ToString & " (" & LumVal.ToString & "/" & RecordUnit & ")", "")
                            End If
                        End If
                        ' The status is always 2 with 100. The scaled reading goes in the code-19
                        ' write, which passes True in place of GetStatusNow.
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, False)
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, LumVal, 0, True, True)
                        LevelChanged = True
                        ' The string is rebuilt only for devices without a value table. With an
                        ' image, it shows the reading to one decimal after the image, for example
                        ' "21.5 C". Without an image, it shows up to four decimals. Devices that
                        ' have a table keep the cleared string.
                        If String.IsNullOrEmpty(DeviceToSet.values) = True Then
                            If String.IsNullOrEmpty(LumImgStr) = False Then
                                tsLevel = "<img align=""absmiddle"" src=""/images/BravoBex/" & LumImgStr & """" & gStatusImageSize & ">&nbsp;"
                                tsLevel &= Format(RecordValue, "#########0.#") & " " & RecordUnit
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, tsLevel, True)
                            Else
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, Format(RecordValue, "#########0.####") & " " & RecordUnit, True)
                            End If
                        End If
                        ' LevelChanged is cleared when the value and status read earlier were
                        ' already LumVal and 2, and tsLevel contains the image name (an empty
                        ' image name always counts as contained). Nothing is then committed unless
                        ' the caller asks.
                        If Val <> LumVal OrElse Status <> 2 OrElse tsLevel.Contains(LumImgStr) = False Then
                        Else
                            tsLevel = ""
                            LevelChanged = False
                        End If
                    End If

                    ' Unknown-state handling for undecodable reports. Status and value are read
                    ' here because the pre-read may not have run. The status is stored as 17 with
                    ' SWITCHED_OFF, and the level follows in the code-19 write.
                    If ExitSub = True Then
                        Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                        Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                        If Status <> 17 Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & SLD.level.ToString, "")
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                            DeviceToSet.values = ""
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SWITCHED_OFF, 0, GetStatusNow, False)
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                            LevelChanged = True
                        Else
                            LevelChanged = False
                        End If
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(L) " & CType(SLD.ccType, System.Enum).ToString)

                ' A meter report needs at least five bytes, with &H32 and &H2 as the first two
                ' bytes (the Z-Wave meter class and its report command). Otherwise the Select is
                ' left without any change.
                Case Zensys.ZWave.CommandClasses.Types.METER
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Handling CLASS_METER for " & DeviceName(DeviceToSet) & " at Node " & SLD.dv.zwave_nodeid.ToString & ", Inst=" & SLD.Instance.ToString & ", Type=" & CType(SLD.ccType, System.Enum).ToString)
                    ExitSub = False
                    If SLD.Frame.Length < 5 Then
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Frame for METER class is too short (" & SLD.Frame.Length.ToString & ") - will not be processed.")
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(M-1) " & CType(SLD.ccType, System.Enum).ToString)
                        Exit Select
                    End If
                    Dim MeterType As ZW_Constants.ZW_CLASS_METER_TYPE
                    Dim MeterRate As ZW_Constants.ZW_CLASS_METER_RATES
                    Dim MeterScale As ZW_Constants.ZW_CLASS_METER_V2_SCALE
                    If SLD.Frame(0) = &H32 And SLD.Frame(1) = &H2 Then
                    Else
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Frame passed to Set_New_Level_Real for the METER class is not a METER REPORT frame: " & ZwaveAPI.Debug_Frame(SLD.Frame))
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(M-2) " & CType(SLD.ccType, System.Enum).ToString)
                        Exit Select
                    End If

                    Dim MeterScaleString As String
                    Dim MeterValue As Double
                    Dim MeterDeltaTime As Integer
                    Dim MeterPreviousValue As Double

                    MeterScaleString = ""
                    MeterScale = ZW_Constants.ZW_CLASS_METER_V2_SCALE.UNKNOWN
                    MeterType = ZW_Constants.ZW_CLASS_METER_TYPE.UNKNOWN
                    MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.UNKNOWN
                    'Get Actual Meter Value here!
                    Dim MeterUnits As String = ""
                    ' Handle_Meter_Report decodes the current and previous readings, the seconds
                    ' between them, the scale text and scale, the meter type and the rate type. A
                    ' decode failure leaves the device untouched.
                    If Handle_Meter_Report(SLD.Frame, MeterValue, MeterPreviousValue, MeterDeltaTime, MeterScaleString, MeterScale, MeterType, MeterRate) = True Then
                        'First get the child device by type (and subtype, if applicable)

                        DeviceToSet = Nothing
                        Try
                            ' The target is always looked up again on ZWNode by class, instance,
                            ' meter type and scale, so children are told apart by type and scale.
                            ' If no child is found, a warning is logged and the method exits
                            ' without committing.
                            DeviceToSet = Find_Associated_Device_by_ccType(ZWNode, SLD.ccType, SLD.Instance, CType(MeterType, Integer), CType(MeterScale, Integer))
                        Catch ex As Exception
                            DeviceToSet = Nothing
                        End Try
                        If DeviceToSet Is Nothing Then
                            WriteMon("Z-Wave Warning", "(1) Received a METER class report from node " & ZWNode.ToString & " for MT=" & CType(MeterType, System.Enum).ToString & ", MST=" & CType(MeterScale, Integer).ToString & ", but the corresponding child device could not be found.", "")
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Received a METER class report from node " & ZWNode.ToString & " for MT=" & CType(MeterType, System.Enum).ToString & ", MST=" & CType(MeterScale, System.Enum).ToString & ", but the corresponding child device could not be found.")
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(M-3) " & CType(SLD.ccType, System.Enum).ToString)
                            Exit Sub
                        End If

                        ' The child found must also carry the reported scale as its
                        ' ZWave_SensorSubType. Otherwise the report is rejected in the same way.
                        If DeviceToSet.ZWave_SensorSubType <> CType(MeterScale, Integer) Then
                            WriteMon("Z-Wave Warning", "(2) Received a METER class report from node " & ZWNode.ToString & " for MT=" & CType(MeterType, System.Enum).ToString & ", MST=" & CType(MeterScale, Integer).ToString & ", but the corresponding child device could not be found.", "")
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Received a METER class report from node " & ZWNode.ToString & " for MT=" & CType(MeterType, System.Enum).ToString & ", MST=" & CType(MeterScale, System.Enum).ToString & ", but the corresponding child device could not be found.")
                            If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(M-4) " & CType(SLD.ccType, System.Enum).ToString)
                            Exit Sub
                        End If

                        Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                        Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                        ' A child at status 17 gets GetStatusNow False for its writes.
                        If Status = 17 Then
                            GetStatusNow = False
                        End If

                        ' The image prefix follows the meter type. An unknown type gets no image.
                        Select Case MeterType
                            Case ZW_Constants.ZW_CLASS_METER_TYPE.ELECTRIC_METER
                                MeterUnits = "<img align=""absmiddle"" src=""/images/BravoBex/electricity.gif""" & gStatusImageSize & ">&nbsp;"
                            Case ZW_Constants.ZW_CLASS_METER_TYPE.GAS_METER
                                MeterUnits = "<img align=""absmiddle"" src=""/images/BravoBex/gas.png""" & gStatusImageSize & ">&nbsp;"
                            Case ZW_Constants.ZW_CLASS_METER_TYPE.WATER_METER
                                MeterUnits = "<img align=""absmiddle"" src=""/images/BravoBex/water.gif""" & gStatusImageSize & ">&nbsp;"
                            Case ZW_Constants.ZW_CLASS_METER_TYPE.UNKNOWN
                                MeterUnits = ""
                        End Select

                        Dim PrevValueSet As String
                        Dim PrevTime As String
                        Dim HavePreviousValue As Boolean
                        PrevValueSet = ""
                        PrevTime = ""
                        HavePreviousValue = False
                        ' A previous reading is shown unless the previous value and the delta time
                        ' are both 0 and the rate type is unknown.
                        If MeterPreviousValue = 0 AndAlso MeterDeltaTime = 0 AndAlso MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.UNKNOWN Then
                            HavePreviousValue = False
                        Else

                            HavePreviousValue = True
                        End If

                        Dim CurrentValueSet As String
                        ' Text for the current reading: up to four decimals, then the scale text,
                        ' then Used for IMPORT_CONSUMED or Prod for EXPORT_PRODUCED. A reading of
                        ' 12.5 with scale text kWh and rate IMPORT_CONSUMED gives "12.5 kWh Used".
                        CurrentValueSet = Format(MeterValue, "######0.####")
                        CurrentValueSet &= " " & MeterScaleString
                        If MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.IMPORT_CONSUMED Then
                            CurrentValueSet &= " Used"
                        ElseIf MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.EXPORT_PRODUCED Then
                            CurrentValueSet &= " Prod"
                        End If
                        ' The child takes the supported-scale object from its parent when it has
                        ' none. Failing that, the object is built from the child's stored support
                        ' bytes, or fetched from the node when fewer than four bytes are stored. A
                        ' successful build is cached on the child, together with its bytes and
                        ' meter type, and shared with the parent.
                        If DeviceToSet.ZWave_MeterSuppObj Is Nothing Then
                            If dvParent IsNot Nothing Then
                                DeviceToSet.ZWave_MeterSuppObj = dvParent.ZWave_MeterSuppObj
                            End If
                        End If
                        If DeviceToSet.ZWave_MeterSuppObj Is Nothing Then
                            Dim GetTheData As Boolean = False
                            If DeviceToSet.ZWave_Support_Bytes Is Nothing Then
                                GetTheData = True
                            ElseIf DeviceToSet.ZWave_Support_Bytes.Length < 4 Then
                                GetTheData = True
                            End If
                            If GetTheData = True Then
                                Dim Fatal As Boolean = False
                                Dim ZN As Integer
                                If dvParent IsNot Nothing Then
                                    ZN = dvParent.zwave_nodeid
                                End If
                                ' The query goes to the parent's node, or to the reporting
                                ' device's node when there is no parent. An invalid node, no reply
                                ' or fewer than four bytes leaves the object unset, and the text
                                ' then has no accumulated marker.
                                If ZN = 0 Then
                                    ZN = SLD.dv.zwave_nodeid
                                End If
                                If ZW_Constants.InvalidNode(ZN) = True Then Fatal = True
                                If Fatal = False Then
                                    Dim DB() As Byte
                                    DB = gZwave.Get_Meter_Supported_Real(ZN, No_Queue, SLD.Instance)
                                    If DB IsNot Nothing Then
                                        If DB.Length < 4 Then Fatal = True
                                    Else
                                        Fatal = True
                                    End If
                                    Dim OSCI As New ZW_Constants.ZW_CLASS_METER_SUPPORTED
                                    If Fatal = False Then
                                        OSCI.Populate = DB
                                        If OSCI.Populated = True Then
                                            DeviceToSet.ZWave_Support_Bytes = DB
                                            DeviceToSet.ZWave_SensorType = OSCI.Meter_Type
                                            DeviceToSet.ZWave_MeterSuppObj = OSCI
                                            If dvParent IsNot Nothing Then
                                                dvParent.ZWave_MeterSuppObj = OSCI
                                            End If
                                        Else
                                            Fatal = True
                                        End If
                                    End If
                                End If
                            Else
                                Dim OSCI As ZW_Constants.ZW_CLASS_METER_SUPPORTED
                                OSCI = New ZW_Constants.ZW_CLASS_METER_SUPPORTED
                                OSCI.Populate = DeviceToSet.ZWave_Support_Bytes
                                If OSCI.Populated = True Then
                                    DeviceToSet.ZWave_SensorType = OSCI.Meter_Type
                                    DeviceToSet.ZWave_MeterSuppObj = OSCI
                                    If dvParent IsNot Nothing Then
                                        dvParent.ZWave_MeterSuppObj = OSCI
                                    End If
                                End If
                            End If
                        End If
                        ' Indexed by the reported scale, the object says whether the reading is
                        ' accumulated. If so, " (Accu.)" is appended.
                        If DeviceToSet.ZWave_MeterSuppObj Is Nothing Then
                        Else
                            If DeviceToSet.ZWave_MeterSuppObj(MeterScale) = ZW_Constants.ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                CurrentValueSet &= " (Accu.)"
                            End If
                        End If

                        ' The previous reading is formatted like the current one, on a new HTML
                        ' line indented by six non-breaking spaces.
                        If HavePreviousValue = True Then
                            PrevValueSet = "<br>" & vbCrLf & Web_UI_Util_Post.AddNBSP(6) & Format(MeterPreviousValue, "######0.####")
                            PrevValueSet &= " " & MeterScaleString
                            If MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.IMPORT_CONSUMED Then
                                PrevValueSet &= " Used"
                            ElseIf MeterRate = ZW_Constants.ZW_CLASS_METER_RATES.EXPORT_PRODUCED Then
                                PrevValueSet &= " Prod"
                            End If
                            If Not DeviceToSet.ZWave_MeterSuppObj Is Nothing Then
                                If DeviceToSet.ZWave_MeterSuppObj(MeterScale) = ZW_Constants.ZW_CLASS_METER_SCALE_SUPPORTED_VALUES.ACCUMULATED Then
                                    PrevValueSet &= " (Accu.)"
                                End If
                            End If

                            If MeterDeltaTime > 0 Then
                                ' A delta of 65535 (hex FFFF) is shown as an unknown time. Any
                                ' other positive delta is shown as h:mm:ss, so 3725 seconds gives
                                ' "1:02:05 ago.". The hour field is TimeSpan.Hours, so whole days
                                ' are not included.
                                If Hex$(MeterDeltaTime).Trim.ToUpper = "FFFF" Then
                                    PrevTime = "(Unknown Time) ago"
                                Else
                                    If MeterDeltaTime = 0 Then
                                        PrevTime = ""
                                    Else
                                        Dim ts As System.TimeSpan = New System.TimeSpan(0, 0, MeterDeltaTime)
                                        PrevTime = ts.Hours.ToString & ":" & Format(ts.Minutes, "00") & ":" & Format(ts.Seconds, "00") & " ago."
                                    End If
                                End If
                            End If
                        End If

                        ' Final text: the current reading, then the previous one followed by
                        ' "Prev." when it is nonzero. When a delta time was formatted, the whole
                        ' text is rebuilt as the current reading, the previous reading and an
                        ' indented "Prev." line with the time. The meter image goes in front.
                        Dim TheValue As String = CurrentValueSet
                        If MeterPreviousValue = 0 Then
                        Else
                            TheValue &= " " & PrevValueSet & " Prev."
                        End If

                        If String.IsNullOrEmpty(PrevTime) = True Then
                        Else
                            TheValue = CurrentValueSet & PrevValueSet & "<br>" & vbCrLf & Web_UI_Util_Post.AddNBSP(12) & " Prev. " & PrevTime
                        End If

                        If String.IsNullOrEmpty(MeterUnits) = False Then
                            TheValue = MeterUnits & TheValue
                        End If
                        ' The value table is cleared. The string is written, and LevelChanged set,
                        ' only when its trimmed text differs from the stored one.
                        DeviceToSet.values = ""

                        If GetDeviceString(DeviceToSet.hc, DeviceToSet.dc).Trim = TheValue.Trim Then
                            'NOP
                        Else
                            SetDevString(DeviceToSet.hc, DeviceToSet.dc, TheValue, True)
                            LevelChanged = True
                        End If

                        ' The value is the reading in hundredths, so 1.25 becomes 125, stored
                        ' unscaled above Integer.MaxValue / 100 as for sensors. It is always
                        ' written and LevelChanged is set, so FINISHUP commits unless the
                        ' no-trigger case applies.
                        Dim TotalSteps As Integer
                        If MeterValue <= Integer.MaxValue / 100 Then
                            TotalSteps = CInt(MeterValue * 100)
                        Else
                            TotalSteps = CInt(MeterValue)
                        End If

                        Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)

                        If Val <> TotalSteps Then
                            If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & TotalSteps.ToString & " (" & MeterValue.ToString & " " & MeterScaleString & ")", "")
                        End If
                        UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, TotalSteps, 0, GetStatusNow, True)
                        LevelChanged = True
                    Else
                        ExitSub = True
                    End If

                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(M) " & CType(SLD.ccType, System.Enum).ToString)

                ' BASIC reports are interpreted from the classes the target device supports: first
                ' wake-up devices, then scene controllers, then everything else.
                Case Zensys.ZWave.CommandClasses.Types.BASIC
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Handling CLASS_BASIC for " & DeviceName(DeviceToSet) & " at Node " & SLD.dv.zwave_nodeid.ToString & ", Inst=" & SLD.Instance.ToString & ", Type=" & CType(SLD.ccType, System.Enum).ToString)

                    If DeviceToSet.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.WAKE_UP) = True Then
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC-WAKE UP")
                        ' A root device with a positive node ID serves as its own parent.
                        ' Otherwise the parent is looked up, and if the lookup fails this branch
                        ' does nothing.
                        If dvParent Is Nothing Then
                            If (DeviceToSet.misc And Enums.MiscFlag.ZWAVE_ROOT_DEVICE) <> 0 Then

                                If DeviceToSet.zwave_nodeid > 0 Then
                                    dvParent = DeviceToSet
                                Else
                                    Try
                                        dvParent = ZWave_Utils.Get_ZWave_Parent(DeviceToSet)
                                    Catch ex As Exception
                                        dvParent = Nothing
                                    End Try
                                End If
                            Else
                                Try
                                    dvParent = ZWave_Utils.Get_ZWave_Parent(DeviceToSet)
                                Catch ex As Exception
                                    dvParent = Nothing
                                End Try
                            End If
                        End If
                        If dvParent IsNot Nothing Then
                            ' Always-listening parents get a GetAllLevels refresh of the parent
                            ' and its children, but only when GetAllLevels_CheckOK allows it for
                            ' that node. dvParent is set at this point, so the IIf choices always
                            ' pick it.
                            If IsListener(dvParent) Then
                                'Listeners do not sleep - we should do a GET-ALL-LEVELS on them!!!!
                                'But only if our call frequency is up!
                                If GetAllLevels_CheckOK(dvParent.zwave_nodeid) = True Then
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("GETTING ALL LEVELS for parent/siblings of " & DeviceName(IIf(dvParent IsNot Nothing, dvParent, DeviceToSet)))
                                    Me.GetAllLevels(IIf(dvParent IsNot Nothing, dvParent, DeviceToSet), clsZwave.eWaitOrNot.Wait, No_Queue, False)
                                Else
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("BYPASSING 'GET ALL LEVELS' for parent/siblings of " & DeviceName(IIf(dvParent IsNot Nothing, dvParent, DeviceToSet)) & " due to frequency.")
                                End If
                            ElseIf dvParent.zwave_MFG_ID = 30 Or dvParent.zwave_MFG_ID = 134 Then 'Bravobex 100 series
                                Try
                                    GetStatusNow = True
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  HSM100 or AEON LABS")
                                    If dvParent.zwave_MFG_ID = 134 Then
                                        Set_New_Level_Real_HSM100(dvParent, dvParent.zwave_nodeid, -1, -1, SLD.level, True, SLD.ScaleText)
                                    Else
                                        Set_New_Level_Real_HSM100(dvParent, dvParent.zwave_nodeid, 1, 2, SLD.level, True, SLD.ScaleText)
                                    End If
                                Catch ex As Exception
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Exception handling Set Basic Fakeout signal for " & DeviceName(dvParent) & ": " & ex.Message)
                                End Try
                            ElseIf dvParent.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY) = True And dvParent.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.MULTI_INSTANCE) = False Then
                                Dim Frame() As Byte
                                Frame = Zensys.ZWave.FrameGenerator.Zw_SensorBinaryReportFrame(CByte(SLD.level))
                                SLD.Frame = Frame
                                SLD.ccType = Zensys.ZWave.CommandClasses.Types.SENSOR_BINARY
                                Set_New_Level_Real(SLD, commit, No_Queue)
                                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(N-1) " & CType(SLD.ccType, System.Enum).ToString)
                                Exit Sub
                            End If
                        End If
                    ElseIf DeviceToSet.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SCENE_CONTROLLER_CONFIGURATION) = True Then
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC - SCENE CONTROLLER")
                        If (DeviceToSet.misc And Enums.MiscFlag.ZWAVE_ROOT_DEVICE) <> 0 Then dvParent = DeviceToSet
                        If dvParent Is Nothing Then
                            Try
                                dvParent = ZWave_Utils.Get_ZWave_Parent(DeviceToSet)
                            Catch ex As Exception
                                dvParent = Nothing
                            End Try
                        End If
                        If dvParent IsNot Nothing Then
                            Dim lbutton As Classes.DeviceClass = Nothing

                            '----- Leviton Dimming Wall Controller is a special case!
                            Dim kids() As Classes.DeviceClass = Nothing
                            Try
                                kids = Find_Associated_Devices(dvParent.zwave_nodeid, dvParent)
                            Catch ex As Exception
                                kids = Nothing
                            End Try
                            ' For the wall controller matched by this test, only level 0 is acted
                            ' on. Every scene button not already at status 3 is set to 3, and
                            ' DeviceToSet ends up as the last button changed, so FINISHUP commits
                            ' through that button.
                            If IsLevitonWallController(dvParent) = True Then
                                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC - LEVITON")
                                If kids IsNot Nothing Then
                                    If kids.Length > 0 Then
                                        For Each lbutton In kids
                                            If lbutton IsNot Nothing Then
                                                If IsSceneControllerButton(lbutton) = True Then
                                                    If SLD.level = 0 Then
                                                        If GetDeviceStatus(lbutton.hc, lbutton.dc) <> 3 Then
                                                            If OKToLog(lbutton) Then WriteMon("Device Update", "Device: " & DeviceName(lbutton) & " Status set to OFF", "")
                                                            If GetDeviceStatus(lbutton.hc, lbutton.dc) <> 17 Then GetStatusNow = True
                                                            UpdateValueStatusArray(lbutton.hc, lbutton.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                                                            DeviceToSet = lbutton
                                                            LevelChanged = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            ElseIf IsCooperSceneController(dvParent) = True Then
                                If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC - COOPER")

                                Dim LED_Status As Integer

                                ' For the indicator-reporting controller, the indicator is read
                                ' while waiting. A result of exactly -1 queues the parent and its
                                ' buttons for a later check, and logs a warning when No_Queue is
                                ' set or poll errors are being logged.
                                LED_Status = Me.Get_Indicator_Real(dvParent.zwave_nodeid, clsZwave.eWaitOrNot.Wait, No_Queue)
                                If LED_Status = -1 Then
                                    Try
                                        If kids IsNot Nothing AndAlso kids.Length > 0 Then
                                            If zwCooperIndicatorQ Is Nothing Then
                                                zwCooperIndicatorQ_Real = New Queue
                                                zwCooperIndicatorQ = Queue.Synchronized(zwCooperIndicatorQ_Real)
                                            End If
                                            Dim NewData As New clsZWCI_Data
                                            NewData.dvParent = dvParent
                                            NewData.Kids = kids
                                            zwCooperIndicatorQ.Enqueue(NewData)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    If No_Queue = True Or gLogZWPollErrors = True Then
                                        WriteMon("Warning", "Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. Command will be re-queued. (" & DeviceName(dvParent) & ")", "")
                                    End If
                                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Received indication of a scene being deactivated on a Cooper controller, but could not get the indicator status. (" & DeviceName(dvParent) & ")")
                                End If

                                ' Each scene button is handled in turn; entries that are Nothing,
                                ' or that are not scene-controller buttons, are skipped.
                                If kids IsNot Nothing Then
                                    If kids.Length > 0 Then
                                        For Each lbutton In kids
                                            If lbutton IsNot Nothing Then
                                                If IsSceneControllerButton(lbutton) = True Then
                                                    ' With no indicator data, each button that is not
                                                    ' already unknown is marked unknown.
                                                    If LED_Status = -1 Then
                                                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC - COOPER - MINUS 1")
                                                        If GetDeviceStatus(lbutton.hc, lbutton.dc) <> 17 Then
                                                            ' Status here is still the value read for the
                                                            ' original target, not this button's.
                                                            If Status <> 17 Then
                                                                If OKToLog(lbutton) Then WriteMon("Device Update", "Device: " & DeviceName(lbutton) & " Status set to value " & SLD.level.ToString, "")
                                                                UpdateValueStatusArray(lbutton.hc, lbutton.dc, 17, SLD.level, 0, GetStatusNow, False)
                                                                UpdateValueStatusArray(lbutton.hc, lbutton.dc, 19, SLD.level, 0, GetStatusNow, False)
                                                                LevelChanged = True
                                                                DeviceToSet = lbutton
                                                                ' When GetStatusNow is False, which only the
                                                                ' status-17 pre-read can cause, the first button
                                                                ' changed is refreshed through
                                                                ' ChangeDeviceStatus_NoTrigger. The method then
                                                                ' leaves through ALLDONE, skipping the remaining
                                                                ' buttons and FINISHUP.
                                                                If GetStatusNow = False Then
                                                                    ChangeDeviceStatus_NoTrigger(DeviceToSet)
                                                                    GoTo ALLDONE
                                                                End If
                                                            Else
                                                                LevelChanged = False
                                                            End If
                                                        End If
                                                    Else
                                                        ' With indicator data, each button that has a
                                                        ' positive button number and is not at status 3 is
                                                        ' set to status 3 when its bit, 2^(button - 1), is
                                                        ' clear. Against an indicator value of 6 (binary
                                                        ' 110), button 1 is turned off and button 2 is not.
                                                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  BASIC - COOPER - LEDS=" & Hex$(LED_Status))
                                                        If GetDeviceStatus(lbutton.hc, lbutton.dc) <> 3 Then
                                                            If lbutton.zwave_scene_button > 0 Then
                                                                Dim chkbit As Integer
                                                                chkbit = CType(Math.Pow(2, (lbutton.zwave_scene_button - 1)), Integer)
                                                                If LED_Status And chkbit Then
                                                                Else
                                                                    If OKToLog(lbutton) Then WriteMon("Device Update", "Device: " & DeviceName(lbutton) & " Status set to OFF", "")
                                                                    If GetDeviceStatus(lbutton.hc, lbutton.dc) <> 17 Then GetStatusNow = True
                                                                    UpdateValueStatusArray(lbutton.hc, lbutton.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                                                                    LevelChanged = True
                                                                    DeviceToSet = lbutton
                                                                    If GetStatusNow = False Then
                                                                        ChangeDeviceStatus_NoTrigger(DeviceToSet)
                                                                        GoTo ALLDONE
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Fall-through for other devices. Under a thermostat parent, a target that
                        ' is not the switch is replaced by the parent's SWITCH_BINARY child for
                        ' the same instance and sensor type. If there is no such child, the method
                        ' exits without committing.
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("<><> Fall through BASIC SET in Set_New_Level for device " & DeviceName(DeviceToSet) & " <><>")
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("<><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>")
                        If dvParent IsNot Nothing Then
                            If dvParent.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                                If DeviceToSet.ZWave_CommandClass <> Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY Then
                                    Dim TempDeviceToSet As Classes.DeviceClass = Nothing
                                    TempDeviceToSet = Find_Associated_Device_by_ccType(dvParent.zwave_nodeid, Zensys.ZWave.CommandClasses.Types.SWITCH_BINARY, SLD.Instance, SLD.SensorType, -1)
                                    If TempDeviceToSet IsNot Nothing Then
                                        DeviceToSet = TempDeviceToSet
                                    Else
                                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(N-3) " & CType(SLD.ccType, System.Enum).ToString)
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If

                        ' Status and value are read from the final target, which may be the
                        ' thermostat's switch child.
                        Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                        Val = GetDeviceValue(DeviceToSet.hc, DeviceToSet.dc)
                        ' SWITCHED_ON or SWITCHED_ON_FULL: dimmable devices get status 4 with 100,
                        ' others get status 2 with 100.
                        If SLD.level = SWITCHED_ON OrElse SLD.level = SWITCHED_ON_FULL Then
                            If Status <> 2 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to ON", "")
                            End If
                            If DeviceToSet.can_dim = True Then
                                '--------- among other things, the alarm sensors fall through to here...
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, 100, 0, GetStatusNow, True)
                            Else
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 2, 100, 0, GetStatusNow, True)
                            End If
                            LevelChanged = True
                        ElseIf SLD.level = SWITCHED_OFF Then
                            If Status <> 3 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " Status set to OFF", "")
                            End If
                            UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 3, SWITCHED_OFF, 0, GetStatusNow, True)
                            LevelChanged = True
                        ElseIf SLD.level < 0 Then
                            If Status <> 17 Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & SLD.level.ToString, "")
                                SetDevString(DeviceToSet.hc, DeviceToSet.dc, "", False)
                                DeviceToSet.values = ""
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 17, SWITCHED_OFF, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, False)
                                LevelChanged = True
                            Else
                                LevelChanged = False
                            End If
                        Else
                            ' Any other level is a dim level. Dimmable devices store status 4 with
                            ' the level, and non-dimmable ones store status 4 with 100. Both then
                            ' store the level with the code-19 write, so level 60 on a
                            ' non-dimmable device gives status 4 with 100, then 60.
                            If Status <> 4 OrElse Val <> SLD.level Then
                                If OKToLog(DeviceToSet) Then WriteMon("Device Update", "Device: " & DeviceName(DeviceToSet) & " value set to " & SLD.level.ToString, "")
                            End If
                            If DeviceToSet.can_dim = True Then
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, SLD.level, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                            Else
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 4, 100, 0, GetStatusNow, False)
                                UpdateValueStatusArray(DeviceToSet.hc, DeviceToSet.dc, 19, SLD.level, 0, GetStatusNow, True)
                            End If
                            LevelChanged = True
                        End If
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(N) " & CType(SLD.ccType, System.Enum).ToString)

                ' Classes without a branch are only described in the debug log. Nothing is written
                ' and LevelChanged stays False, but FINISHUP still runs and commits if the caller
                ' asked.
                Case Else
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: -------------------------------------------")
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: --- Unhandled signal from a node ----------")
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: -------------------------------------------")
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: dv = " & IIf(SLD.dv IsNot Nothing, DeviceName(SLD.dv), "(Nothing)"))
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Instance = " & SLD.Instance.ToString)
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Level = " & SLD.level.ToString)
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: SensorType = " & SLD.SensorType.ToString)
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Class = " & CType(SLD.ccType, System.Enum).ToString)
                    If SLD.Frame Is Nothing Then
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Frame = (Nothing)")
                    ElseIf SLD.Frame.Length > 1 Then
                        ' Only the first one or two frame bytes are logged, in hex.
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Frame = " & Hex$(SLD.Frame(0)) & "-" & (Hex$(SLD.Frame(1))))
                    Else
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: Frame = " & Hex$(SLD.Frame(0)))
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level FINISHING(Z) " & CType(SLD.ccType, System.Enum).ToString)
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real: -------------------------------------------")
            End Select
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' Any other exception inside the class branches is logged, and control continues at
            ' FINISHUP, so writes made before the failure can still be committed. A
            ' ThreadAbortException is caught without logging, and the runtime raises it again at
            ' the end of that Catch.
            WriteMon("Error", "Set_New_Level(Real) error (2-" & Erl.ToString & ") " & ex.Message, "")
        End Try
' Reached by falling out of the main Select, or directly from the negative-level shortcut in the
' pre-read.
FINISHUP:
        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  ENTERING FINISH UP")
        Try
            If DeviceToSet IsNot Nothing Then

                ' The status is read again after the branch's writes. A device still at 17 whose
                ' GetStatusNow is False is refreshed through ChangeDeviceStatus_NoTrigger, without
                ' a commit. Otherwise CommitDeviceStatusNow runs when a branch set LevelChanged or
                ' the caller's commit flag is set.
                Status = GetDeviceStatus(DeviceToSet.hc, DeviceToSet.dc)
                If Status = 17 AndAlso GetStatusNow = False Then
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Device " & DeviceName(DeviceToSet) & " current status is Unknown - status is being updated without triggering events.")
                    Try
                        ChangeDeviceStatus_NoTrigger(DeviceToSet)
                    Catch ex As Exception

                    End Try
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  EXITING after ChangeDeviceStatus, NoTrigger")
                    Exit Sub
                Else
                    If LevelChanged = True OrElse commit = True Then
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Device " & DeviceName(DeviceToSet) & " status/values were updated, changes ARE being committed.")
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  C >>>>>>>>>>>>>>>")
                        CommitDeviceStatusNow()
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH C >>>>>>>>>>>>>>>")
                    Else
                        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Device " & DeviceName(DeviceToSet) & " status/values were updated, changes are NOT being committed.")
                    End If
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  EXITING after CommitDeviceStatusNow")
                    Exit Sub
                End If
            Else
                ' With no target device, only the commit decision remains, using the same
                ' LevelChanged-or-commit rule.
                If LevelChanged = True OrElse commit = True Then
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level fall-through (Device status committed) due to invalid child device for node: " & IIf(SLD.dv Is Nothing, "(Unknown)", DeviceName(SLD.dv)))
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: START  D >>>>>>>>>>>>>>>")
                    CommitDeviceStatusNow()
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW(">>>>>>>>> CommitDeviceStatusNow: FINISH D >>>>>>>>>>>>>>>")
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level_Real:  EXITING after FALL THROUGH CommitDeviceStatusNow")
                Else
                    If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level fall-through (Device status NOT committed) due to invalid child device for node: " & IIf(SLD.dv Is Nothing, "(Unknown)", DeviceName(SLD.dv)))
                End If
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            WriteMon("Error", "Set_New_Level(Real) error (3) " & ex.Message, "")
        End Try
' Reached by falling through from the no-target path or from a failure inside FINISHUP. The GoTo
' from the ignored lock alarm type and the scene-button no-trigger path also jump here, skipping
' FINISHUP entirely.
ALLDONE:
        If (gDebug And DEBUG_Enum.DEBUG_ZWAVE) = DEBUG_Enum.DEBUG_ZWAVE Then fDEBUG_ZW("Set_New_Level EXITING")

    End Sub

End Class
