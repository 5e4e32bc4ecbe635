' Programs Z-Wave devices to report their state changes to this controller on their own, choosing
' the steps by manufacturer ID, product type and product ID. EnableInstantStatus works in two
' stages. First, a Select adds the controller to the device's association groups and, for some
' meters and sensors, writes chains of configuration parameters. Then, after the leave_now label,
' a second Select decides whether group 1 must be ensured with a fallback and whether the wake-up
' interval must be reprogrammed. Commands that cannot reach a sleeping node go onto
' dv.zwave_wakeup_queue as zwave_wakeup_queue_item records, and several branches end with Exit
' Sub, which skips the second stage.
Option Strict Off
Option Explicit On


Imports Scheduler.clsXML

Partial Module ZWave_Devices

    ''' <summary>
    ''' NoQueue is passed unchanged to every gZwave call and is never tested here. Two success
    ''' conventions are used in this method: the association-add call succeeds only when its reply,
    ''' trimmed in most places, equals "Association set successfully", while Set_Configuration and
    ''' Set_WakeUp_Interval_Real succeed when they return an empty or blank string.
    ''' </summary>
    Friend Sub EnableInstantStatus(ByVal dv As Scheduler.Classes.DeviceClass, ByVal NoQueue As Boolean)
        ' Set up automatic instant status for a device
        If (dv Is Nothing) Then Exit Sub
        ' Only a device with bit 4096 of misc set is programmed. A clear bit is treated as a child
        ' endpoint of a parent node, as the warning says, and the method returns before any
        ' network traffic.
        If ((dv.misc And 4096) = 0) Then
            WriteMon("Warning", "Instant status cannot be set on a child device (" & DeviceName(dv) & ") of the parent Z-Wave device.", "")
            Exit Sub
        End If

        ' This does not apply to installation tools
        If (gNoHSZWave) Then
            ' With gNoHSZWave set, nothing at all is associated or configured, including the
            ' wake-up stage further down.
            WriteMon("Warning", "Instant status and sensor wake-up notifications are not being programmed because BravoBex is being used as an installation tool only.", "")
            Exit Sub
        End If

        ' Result is shared by every branch and by the second stage, so each use resets or
        ' overwrites it before testing it.
        Dim Result As String = ""
        ' Any exception thrown by a gZwave call or a device property lands in the Catch at the
        ' end, which only logs it, so a partial configuration can remain on the device.
        Try
            ' First stage: each Case matches a manufacturer ID and then narrows by product type
            ' and ID. A device with no matching Case or inner condition gets no association here
            ' and goes on to the second stage.
            Select Case dv.zwave_MFG_ID
                ' Product type/ID pairs 1/1 and 2/1 try to add group 1. When that fails, a node
                ' supporting command class &H84 gets the association queued for its next wake-up,
                ' and any other node only produces a warning.
                Case 278
                    Dim s As String = ""
                    If (dv.zwave_MFG_Prod_Type = 1 And dv.zwave_MFG_Prod_ID = 1) Or (dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 1) Then
                        s = gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                        ' Any reply other than the exact success text, including an error message,
                        ' counts as a failure.
                        If s.Trim <> "Association set successfully" Then

                            If dv.ZWave_CheckClass(&H84) Then

                                WriteMon("Z-Wave", "Node " & dv.zwave_nodeid.ToString & " failed to be associated with BravoBex - the command is being queued for the next time it wakes up.", "")

                                ' The queue is created on first use and otherwise kept, so this
                                ' item is appended behind anything already waiting for the device.
                                If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                                Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                                WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET_BRAVOBEX
                                WakeupQueueItem.assoc_group = 1

                                dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)
                            Else
                                WriteMon("Z-Wave Warning", "Node " & dv.zwave_nodeid.ToString & " failed to be associated with BravoBex and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", "")
                            End If
                        End If

                    End If
                ' Type/ID pairs 13/1, 2/1 and 7/1 use the same associate-or-queue logic as
                ' manufacturer 278. Type 11 with ID 1 deliberately does nothing, and any type 4
                ' product, whatever its ID, gets the meter-period handling below.
                Case 96
                    Dim s As String = ""
                    If (dv.zwave_MFG_Prod_Type = 13 And dv.zwave_MFG_Prod_ID = 1) Or (dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 1) Or (dv.zwave_MFG_Prod_Type = 7 And dv.zwave_MFG_Prod_ID = 1) Then

                        s = gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                        If s.Trim <> "Association set successfully" Then

                            If dv.ZWave_CheckClass(&H84) Then

                                WriteMon("Z-Wave", "Node " & dv.zwave_nodeid.ToString & " failed to be associated with BravoBex - the command is being queued for the next time it wakes up.", "")

                                If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                                Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                                WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET_BRAVOBEX
                                WakeupQueueItem.assoc_group = 1

                                dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)
                            Else
                                WriteMon("Z-Wave Warning", "Node " & dv.zwave_nodeid.ToString & " failed to be associated with BravoBex and the node does not support the Wake-Up class - the association must be done manually after waking up the device.", "")
                            End If
                        End If

                    ElseIf (dv.zwave_MFG_Prod_Type = 11 And dv.zwave_MFG_Prod_ID = 1) Then

                        ' 300E plug-in meter - does not support AUTO mode

                    ElseIf (dv.zwave_MFG_Prod_Type = 4) Then
                        ' The association reply is not checked on this path. Only parameter 3 is
                        ' examined afterwards.
                        WriteMon("Z-Wave", "Enabling instant status for AN158 " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")

                        ' Associate it with us
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                        ' Holds configuration parameter 3 as read back by Get_Configuration_Value,
                        ' which counts in units of 10 seconds until it is scaled below.
                        Dim InstantStatus_Period As Integer

                        ' Worked example: a raw value of 3 becomes 30 seconds and takes the
                        ' default branch. A raw value of 400 becomes 4000 seconds and is only
                        ' logged. When the read returns False, nothing is written.
                        If gZwave.Get_Configuration_Value(dv.zwave_nodeid, 3, InstantStatus_Period, NoQueue) Then
                            ' Value is in 10 second intervals
                            InstantStatus_Period = InstantStatus_Period * 10  ' normalize to seconds
                            Dim InstantStatus_Interval As New TimeSpan(0, 0, InstantStatus_Period)

                            If InstantStatus_Period = 30 Then   ' this is the default
                                ' Change it to 5 minutes

                                WriteMon("Z-Wave", "AN158 Instant meter report period is at the default value of 30 seconds - setting the reporting period to 5 minutes.", "")

                                ' Writes raw value 30 as a 2-byte parameter. At 10 seconds per
                                ' unit that is 300 seconds, the 5 minutes announced in the log.
                                gZwave.Set_Configuration(dv.zwave_nodeid, 3, 30, NoQueue, 2)
                            Else
                                ' display current value
                                Dim IS_str As String = ""
                                ' Examples of the text built here: 4000 seconds gives "1 Hours, 6
                                ' Minutes, & 40 Seconds.", 90 seconds gives "1 Minutes, & 30
                                ' Seconds." and 20 seconds gives "20 Seconds.".
                                If InstantStatus_Interval.TotalHours >= 1 Then
                                    IS_str = InstantStatus_Interval.Hours.ToString & " Hours, " & InstantStatus_Interval.Minutes.ToString & " Minutes, & " & InstantStatus_Interval.Seconds.ToString & " Seconds."
                                ElseIf InstantStatus_Interval.TotalMinutes >= 1 Then
                                    IS_str = InstantStatus_Interval.Minutes.ToString & " Minutes, & " & InstantStatus_Interval.Seconds.ToString & " Seconds."
                                Else
                                    IS_str = InstantStatus_Interval.Seconds.ToString & " Seconds."
                                End If

                                WriteMon("Z-Wave", "AN158 Instant meter report period is set to " & IS_str, "")
                            End If
                        Else
                            ' Only a warning is logged here. The association above has already
                            ' been requested either way.
                            WriteMon("Z-Wave", "Warning: Unable to read the current value of the instant status interval for AN158: " & DeviceName(dv), "")
                        End If

                    End If

                ' In the branches below, AssocWillChange holds what Get_BravoBex_Association
                ' returned for group 1. The current parameters are read only when it is True.
                Case 134
                    ' AEON Labs
                    Dim AssocWillChange As Boolean
                    ' Each manufacturer-134 branch sets AssocWillChange again before reading it,
                    ' so no value leaks from one product branch to another.
                    AssocWillChange = False

                    ' Type 3 with product ID 6, 18 or 19 is handled as the indoor siren.
                    If (dv.zwave_MFG_Prod_Type = 3 And (dv.zwave_MFG_Prod_ID = 6 Or dv.zwave_MFG_Prod_ID = 18 Or dv.zwave_MFG_Prod_ID = 19)) Then

                        ' indoor siren

                        Dim ConfigP80_value As Integer
                        ' ConfigP80_value holds parameter 80 first and then parameter 101. It
                        ' stays -1 when the device is not associated, which guarantees the
                        ' reconfiguration test below is true.
                        ConfigP80_value = -1

                        Dim IsAlreadyAssoc As Boolean = False

                        AssocWillChange = gZwave.Get_BravoBex_Association(dv, 1, NoQueue)

                        If AssocWillChange = True Then
                            gZwave.Get_Configuration_Value(dv.zwave_nodeid, 80, ConfigP80_value, NoQueue)

                            If ConfigP80_value = 2 Then
                                ' instant status notification is already being sent
                                IsAlreadyAssoc = True
                            End If

                            ConfigP80_value = -1
                            gZwave.Get_Configuration_Value(dv.zwave_nodeid, 101, ConfigP80_value, NoQueue)

                        End If

                        ' The device is reconfigured unless all three conditions hold: group 1 is
                        ' associated, parameter 80 reads 2 and parameter 101 reads at least 1. For
                        ' example, an associated siren with parameter 80 at 2 but parameter 101 at
                        ' 0 is programmed again.
                        If AssocWillChange = False Or IsAlreadyAssoc = False Or ConfigP80_value < 1 Then
                            ' The association is queried again rather than reusing
                            ' AssocWillChange, so group 1 is only added when it is really missing.
                            If (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                                WriteMon("Z-Wave", "Associating Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to BravoBex", "")
                                gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                            End If

                            Result = "" ' this will change to something else if the configuration fails.
                            ' Parameter 80 is set to 2 as a 1-byte value. A failure is only logged
                            ' and does not stop what follows, because Result is overwritten by the
                            ' parameter 101 write.
                            Result = gZwave.Set_Configuration(dv.zwave_nodeid, 80, 2, NoQueue, 1)

                            If String.IsNullOrEmpty(Result) Then Result = ""
                            If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to send instant status changes to BravoBex - Check the log for more details.", "")

                            WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data in Groups 1-3 to BravoBex.", "")

                            ' Parameters 101, 102 and 103 are written as 4-byte values 12, 0 and
                            ' 0. The chain stops at the first non-blank reply, and that leftover
                            ' text also skips the interval block below.
                            Result = gZwave.Set_Configuration(dv.zwave_nodeid, 101, 12, NoQueue, 4)

                            If String.IsNullOrEmpty(Result) Then Result = ""
                            If (Result.Trim <> "") Then
                                WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", "")
                            Else
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 102, 0, NoQueue, 4)
                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then
                                    WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", "")
                                Else
                                    Result = gZwave.Set_Configuration(dv.zwave_nodeid, 103, 0, NoQueue, 4)
                                    ' The reply for parameter 103 is discarded and Result is
                                    ' forced empty, so the interval stage always runs once 101 and
                                    ' 102 have succeeded.
                                    Result = ""
                                End If
                            End If

                            ' Result will be set to empty string if the configuration commands were successful OR if we choose not to configure them to avoid battery drain
                            If Result.Trim = "" Then

                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 60 second intervals.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                ' Intervals 111, 112 and 113 are set to 60, 10 and 21600 in that
                                ' order, each only after the previous one succeeded. 21600 is 6 ×
                                ' 3600, matching the six-hour comment, and the reply for 113 is
                                ' never examined.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 111, 60, NoQueue, 4)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then
                                    WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 60 second intervals - Check the log for more details.", "")
                                Else
                                    WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 2 data at 10 second intervals.", "")

                                    Result = "" ' this will change to something else if the configuration fails.
                                    Result = gZwave.Set_Configuration(dv.zwave_nodeid, 112, 10, NoQueue, 4)

                                    If String.IsNullOrEmpty(Result) Then Result = ""
                                    If (Result.Trim <> "") Then
                                        WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 2 data at 10 second intervals - Check the log for more details.", "")
                                    Else
                                        ' Set Group 3 to 6 hours

                                        Result = "" ' this will change to something else if the configuration fails.
                                        Result = gZwave.Set_Configuration(dv.zwave_nodeid, 113, 21600, NoQueue, 4)
                                    End If
                                End If

                            End If

                        End If

                    ElseIf (dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 9) Then

                        ' Meter (controller)

                        Dim BatteryEnabled As Boolean
                        ' Type 2 with ID 9 follows the same pattern, but whether group 3 is used
                        ' depends on parameter 20.
                        BatteryEnabled = False

                        Dim ConfigValue As Integer
                        ConfigValue = -1
                        AssocWillChange = gZwave.Get_BravoBex_Association(dv, 1, NoQueue)
                        If AssocWillChange = True Then
                            ' Parameter 101 is read only when already associated. Otherwise
                            ' ConfigValue stays -1, which forces reconfiguration.
                            gZwave.Get_Configuration_Value(dv.zwave_nodeid, 101, ConfigValue, NoQueue)
                        End If
                        If AssocWillChange = False Or ConfigValue < 1 Then

                            If (gZwave.Get_BravoBex_Association(dv, 1, NoQueue) = False) Then
                                WriteMon("Z-Wave", "Associating Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to BravoBex", "")
                                gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                            End If

                            ' ConfigValue is reset to 0 before reading parameter 20. If the read
                            ' leaves it unchanged, 0 is not 1 and the device counts as
                            ' battery-enabled. Only a read-back of exactly 1 turns battery
                            ' reporting off.
                            ConfigValue = 0

                            gZwave.Get_Configuration_Value(dv.zwave_nodeid, 20, ConfigValue, NoQueue)

                            Result = "" ' this will change to something else if the configuration fails.

                            If (ConfigValue <> 1) Then BatteryEnabled = True

                            WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data in Groups 1-3.", "")

                            ' Parameters 101, 102 and 103 get 6924, 2, and then 1 or 0 depending
                            ' on BatteryEnabled. A failed 101 or 102 leaves Result non-blank,
                            ' which also skips the interval block.
                            Result = gZwave.Set_Configuration(dv.zwave_nodeid, 101, 6924, NoQueue, 4)

                            If String.IsNullOrEmpty(Result) Then Result = ""
                            If (Result.Trim <> "") Then
                                WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data (101) in Group 1 - Check the log for more details.", "")
                            Else
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 102, 2, NoQueue, 4)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then
                                    WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Meter and Sensor data (102) in Group 2 - Check the log for more details.", "")
                                Else
                                    If BatteryEnabled = True Then ' if battery is enabled, configure group 3 for battery reporting (103)
                                        Result = gZwave.Set_Configuration(dv.zwave_nodeid, 103, 1, NoQueue, 4)
                                        If String.IsNullOrEmpty(Result) Then Result = ""
                                        If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report battery level (103) in Group 3 - Check the log for more details.", "")
                                    Else ' if it isn't enabled, we want to disable group 3 reports
                                        ' Disabling group 3 is best effort: its reply is thrown
                                        ' away so the interval writes still proceed.
                                        Result = gZwave.Set_Configuration(dv.zwave_nodeid, 103, 0, NoQueue, 4)
                                        Result = ""
                                    End If
                                End If
                            End If

                            ' Result will be set to empty string if the configuration commands were successful OR if we choose not to configure them to avoid battery drain
                            If Result.Trim = "" Then

                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 60 second intervals.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 111, 60, NoQueue, 4)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then
                                    WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 60 second intervals - Check the log for more details.", "")
                                Else
                                    WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 2 data at 10 second intervals.", "")

                                    Result = "" ' this will change to something else if the configuration fails.
                                    Result = gZwave.Set_Configuration(dv.zwave_nodeid, 112, 10, NoQueue, 4)

                                    If String.IsNullOrEmpty(Result) Then Result = ""
                                    If (Result.Trim <> "") Then
                                        WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 2 data at 10 second intervals - Check the log for more details.", "")
                                    Else
                                        ' BatteryEnabled changes only the log line here. Parameter
                                        ' 113 is written with 21600 either way.
                                        If (BatteryEnabled) Then

                                            ' Set Group 3 to 6 hours

                                            WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 3 data at 6 hour intervals.", "")

                                        End If

                                        Result = "" ' this will change to something else if the configuration fails.
                                        Result = gZwave.Set_Configuration(dv.zwave_nodeid, 113, 21600, NoQueue, 4)

                                        If String.IsNullOrEmpty(Result) Then Result = ""
                                        ' A failed 113 write is reported only when battery
                                        ' reporting is on. Otherwise it is ignored.
                                        If (Result.Trim <> "") And (BatteryEnabled = True) Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 3 data at 6 hour intervals - Check the log for more details.", "")
                                    End If
                                End If
                            End If
                        End If

                    ElseIf (dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 5) Then

                        ' TriSensor

                        Dim EnableBatteryReporting As Boolean = False

                        ' make sure that the TriSensor is associated with BravoBex and Group 1 sends sensor report commands to association group 1
                        Dim ConfigP101_value As Integer
                        ' Stays -1 when group 1 is not associated, so the reconfiguration test
                        ' below is then always true.
                        ConfigP101_value = -1

                        AssocWillChange = gZwave.Get_BravoBex_Association(dv, 1, NoQueue)

                        If AssocWillChange = True Then
                            gZwave.Get_Configuration_Value(dv.zwave_nodeid, 101, ConfigP101_value, NoQueue)
                        End If
                        If AssocWillChange = False Or ConfigP101_value < 1 Then

                            If (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                                WriteMon("Z-Wave", "Associating Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to BravoBex", "")
                                gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                            End If

                            EnableBatteryReporting = True

                            WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report data in Groups 1-3.", "")

                            ' Parameter 101 gets 224 and then parameter 102 gets 1. A failure at
                            ' either step leaves Result non-blank, and every later block here is
                            ' guarded by Result.Trim = "", so nothing else is written.
                            Result = gZwave.Set_Configuration(dv.zwave_nodeid, 101, 224, NoQueue, 4)

                            If String.IsNullOrEmpty(Result) Then Result = ""
                            If (Result.Trim <> "") Then
                                WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Temperature, Humidity, and Luminance data (101) in Group 1 - Check the log for more details.", "")
                            Else
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 102, 1, NoQueue, 4)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Battery Level (102) in Group 2 - Check the log for more details.", "")
                            End If

                            ' Result will be set to empty string if the configuration commands were successful
                            If Result.Trim = "" Then

                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 30 minute intervals.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                ' 1800 seconds is 30 minutes, and the 43200 written next is 12
                                ' hours, which the log calls twice a day.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 111, 1800, NoQueue, 4)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then
                                    WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 1 data at 30 minute intervals - Check the log for more details.", "")
                                Else
                                    WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Group 2 data twice a day.", "")

                                    Result = "" ' this will change to something else if the configuration fails.
                                    Result = gZwave.Set_Configuration(dv.zwave_nodeid, 112, 43200, NoQueue, 4)

                                    If String.IsNullOrEmpty(Result) Then Result = ""
                                    If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to report Battery Level twice a day - Check the log for more details.", "")
                                End If

                            End If

                            ' The remaining writes form a strict chain: parameter 2 = 1, then 4 =
                            ' 1, then 3 = 180 as 2 bytes, then 5 = 2. Each runs only if every
                            ' earlier reply was blank, so one failure stops the rest.
                            If Result.Trim = "" Then

                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to Wake-Up for 10 minutes when the batteries are inserted.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 2, 1, NoQueue, 1)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to wake up for 10 minutes when the batteries are inserted - Check the log for more details.", "")

                            End If

                            If Result.Trim = "" Then

                                ' enable motion detector.
                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to enable motion detector.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 4, 1, NoQueue, 1)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to enable the motion detector - Check the log for more details.", "")

                            End If

                            If Result.Trim = "" Then

                                ' motion detection timeout period is 3 minutes
                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") for motion detection timeout period.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 3, 180, NoQueue, 2)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") for motion detection timeout period - Check the log for more details.", "")

                            End If

                            If Result.Trim = "" Then

                                ' any changes of the binary sensor should be reported
                                WriteMon("Z-Wave", "Configuring Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to send a sensor binary report when motion is detected.", "")

                                Result = "" ' this will change to something else if the configuration fails.
                                Result = gZwave.Set_Configuration(dv.zwave_nodeid, 5, 2, NoQueue, 1)

                                If String.IsNullOrEmpty(Result) Then Result = ""
                                If (Result.Trim <> "") Then WriteMon("Z-Wave Warning", "FAILED to configure Aeon Labs device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to send a sensor binary report when motion is detected - Check the log for more details.", "")

                            End If

                        End If

                    End If

                Case 64
                    ' Requires command class &H85. Group 1 is always checked. Group 2 is checked
                    ' only when zwave_max_groups is exactly 2, so a device reporting 3 groups gets
                    ' group 1 alone.
                    If (dv.ZWave_CheckClass(&H85)) Then
                        ' association group 1
                        If (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                            WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") Group 1", "")
                            gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                        End If

                        If dv.zwave_max_groups = 2 Then
                            ' association group 2
                            If (Not gZwave.Get_BravoBex_Association(dv, 2, NoQueue)) Then
                                WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") Group 2", "")
                                gZwave.Set_Association_Add_BravoBex(dv, 2, NoQueue)
                            End If
                        End If
                    End If
                Case 59 ' Schlage
                    Dim SchlageProduct As String = ""
                    ' Decodes the product code from the device. An empty result means unknown, and
                    ' the device gets only group 1.
                    SchlageProduct = Schlage_Decode(dv, Schlage_Decode_Enum.Product)

                    If (String.IsNullOrEmpty(SchlageProduct)) Then
                        WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                        ' Exit Sub skips the second stage. The same holds for the keypad branch
                        ' below.
                        Exit Sub
                    End If

                    ' Products "cKPL" and "cKPD" get groups 1 and 2. Any other non-empty code does
                    ' nothing here and falls through to the second stage.
                    If SchlageProduct.Trim = "cKPL" Or SchlageProduct.Trim = "cKPD" Then
                        ' schlage lock/unlock - association group 2
                        ' schlage keypad/bridge
                        WriteMon("Z-Wave", "Enabling Lock and System status for Schlage device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")

                        ' set associations to get keypad notifications and failed event notifications
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                        gZwave.Set_Association_Add_BravoBex(dv, 2, NoQueue)

                        Exit Sub
                    End If

                Case 144  ' Kwikset
                    ' Applies only to type 1 with ID 1, and only when gZwave.IsRoot accepts the
                    ' node.
                    If (dv.zwave_MFG_Prod_ID = 1 And dv.zwave_MFG_Prod_Type = 1 And gZwave.IsRoot(dv)) Then

                        WriteMon("Z-Wave", "Enabling Lock status for Kwikset device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                        ' kwikset may go to sleep at times and discourage control
                        dv.zwave_pollrate = 86400    ' 24 hours
                        ' The poll timer is set 60 below the 86400 poll rate, to 86340. The same
                        ' two assignments appear in the manufacturer-265 branch.
                        dv.zwave_polltimer = dv.zwave_pollrate - 60
                    End If

                Case 265  ' Yale
                    If (gZwave.IsRoot(dv)) Then
                        WriteMon("Z-Wave", "Enabling Lock status for Yale device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                        ' Yale may go to sleep at times and discourage control
                        dv.zwave_pollrate = 86400    ' 24 hours
                        dv.zwave_polltimer = dv.zwave_pollrate - 60
                    End If

                Case 26
                    ' Only the listed product types take this path. Anything else falls to the
                    ' clsZwave scene-controller check or to the plain group 1 association.
                    If (dv.zwave_MFG_Prod_Type = &H4449 Or dv.zwave_MFG_Prod_Type = &H534C Or dv.zwave_MFG_Prod_Type = &H5354 Or dv.zwave_MFG_Prod_Type = &H5244 Or dv.zwave_MFG_Prod_Type = &H5342 Or dv.zwave_MFG_Prod_Type = &H4453 Or dv.zwave_MFG_Prod_Type = &H5353) Then
                        Dim Assoc_Group As Integer = 1

                        ' Dimmable devices use association group &HFF and all others use group 1.
                        ' The same group goes into any queued retry.
                        If dv.can_dim Then Assoc_Group = &HFF Else Assoc_Group = 1

                        If (Not gZwave.Get_BravoBex_Association(dv, Assoc_Group, NoQueue)) Then
                            WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")

                            Result = gZwave.Set_Association_Add_BravoBex(dv, Assoc_Group, NoQueue)

                            ' Only product type &H5342 gets a queued retry after a failed
                            ' association. Other types are not retried here.
                            If (Result <> "Association set successfully") And (dv.zwave_MFG_Prod_Type = &H5342) Then
                                If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                                Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                                WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET_BRAVOBEX
                                WakeupQueueItem.assoc_source = dv.zwave_nodeid
                                WakeupQueueItem.assoc_group = Assoc_Group

                                dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)
                            End If

                        End If

                    ElseIf (clsZwave.IsCooperSceneController(dv)) Then

                        ' Scene keypad
                        If (dv.misc And 4096) <> 0 Then
                            Dim res As String = ""
                            ' Buttons 1 to 5 are treated as association groups 1 to 5. Bit 64 of
                            ' gDebug turns on a trace line per button, and ZWave_DoEvents runs
                            ' before each check.
                            For SB As Integer = 1 To 5
                                If (gDebug And 64) = 64 Then fDEBUG_ZW("CHECKING " & DeviceName(dv) & " BUTTON " & SB.ToString & " FOR BRAVOBEX ASSOCIATION.")
                                ZWave_DoEvents()
                                If Not gZwave.Get_BravoBex_Association(dv, SB, NoQueue) Then
                                    WriteMon("Z-Wave", "Setting association for device " & DeviceName(dv) & ", Button " & SB.ToString & ", to BravoBex (" & gZwave.zwave1.NodeID.ToString & ").", "")
                                    res = ""
                                    res = gZwave.Set_Association_Add_BravoBex(dv, SB, NoQueue)
                                    If res.Trim <> "Association set successfully" Then WriteMon("Error", "Associating scene button to BravoBex failed - result is: " & res, "")
                                End If
                            Next
                        End If

                        ' Exit Sub runs even when bit 4096 of misc is clear and no button was
                        ' touched, so scene controllers never reach the second stage.
                        Exit Sub

                    ElseIf (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then

                        WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                    End If

                Case 1
                    ' The first two type/ID pairs are matched only so that nothing is done for
                    ' them.
                    If (dv.zwave_MFG_Prod_Type = &H444D And dv.zwave_MFG_Prod_ID = &H3036) Then
                        ' in-wall doscale switch
                    ElseIf (dv.zwave_MFG_Prod_Type = &H5250 And dv.zwave_MFG_Prod_ID = &H3030) Then
                        ' white-label doscale switch
                    ElseIf (dv.zwave_MFG_Prod_Type = &H4457 And dv.zwave_MFG_Prod_ID = &H3230) Or (dv.zwave_MFG_Prod_Type = &H4457 And dv.zwave_MFG_Prod_ID = &H3033) Or (dv.zwave_MFG_Prod_Type = &H5257 And dv.zwave_MFG_Prod_ID = &H3533) Or (dv.zwave_MFG_Prod_Type = &H4952 And dv.zwave_MFG_Prod_ID = &H3030) Or (dv.zwave_MFG_Prod_Type = &H5257 And dv.zwave_MFG_Prod_ID = &H3033) Then

                        ' An unassociated device is associated and the method returns. Only on a
                        ' call where the association already exists does the polling default below
                        ' apply.
                        If Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue) Then

                            WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")

                            gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                            Exit Sub
                        End If

                        ' A poll rate below 1 is treated as unset and replaced by 600 seconds. A
                        ' positive rate is kept.
                        If dv.zwave_pollrate < 1 Then dv.zwave_pollrate = 600   ' 10 minutes

                    End If

                Case 29, &H7E  ' Leviton
                    Dim RC As Integer
                    ' Only the high byte of the product type is compared. For example, &H0312
                    ' masks to &H0300 and matches, while &H0712 masks to &H0700 and does not.
                    RC = dv.zwave_MFG_Prod_Type And &HFF00
                    If (RC = &H100 Or RC = &H200 Or RC = &H300 Or RC = &H400 Or RC = &H500 Or RC = &H600 Or RC = &HE00 Or RC = &HF00 Or RC = &H1600 Or RC = &H1000) Then

                        If (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                            WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                            gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                            ' The method returns only after adding a missing association. An
                            ' already-associated device continues to the wall-controller check
                            ' below.
                            Exit Sub
                        End If
                    End If

                    If (clsZwave.IsLevitonWallController(dv)) Then
                        ' Wall keypad
                        If (dv.misc And 4096) <> 0 Then
                            Dim res As String = ""
                            ' One association group per button, from 1 to
                            ' ZWave_Assoc_Groups_Count. A count of 0 skips the loop entirely.
                            If dv.ZWave_Assoc_Groups_Count > 0 Then
                                For SB As Integer = 1 To dv.ZWave_Assoc_Groups_Count
                                    If Not gZwave.Get_BravoBex_Association(dv, SB, NoQueue) Then
                                        WriteMon("Z-Wave", "Setting association for device " & DeviceName(dv) & ", Button " & SB.ToString & ", to BravoBex (" & gZwave.zwave1.NodeID.ToString & ").", "")
                                        res = ""
                                        res = gZwave.Set_Association_Add_BravoBex(dv, SB, NoQueue)
                                        If res.Trim <> "Association set successfully" Then WriteMon("Error", "Associating scene button to BravoBex failed - result is: " & res, "")
                                    End If
                                Next
                            End If
                        End If

                        ' Reached for any wall controller, including one with bit 4096 of misc
                        ' clear, so these never run the second stage.
                        Exit Sub
                    End If

                Case &H2
                    ' Manufacturer 2 gets no first-stage work and jumps straight to the second
                    ' stage, which enables both the group 1 check and wake-up programming for it.
                    GoTo leave_now

                Case &H5
                    ' Types above &H4840 get group 1. Lower types only get polling. For example,
                    ' type &H4341 takes the polling path here and is then marked for wake-up
                    ' programming in the second stage.
                    If dv.zwave_MFG_Prod_Type > &H4840 Then
                        If (Not gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                            WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                            gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                            ' The method returns only after a new association. An associated
                            ' device still goes through the second stage.
                            Exit Sub
                        End If

                    Else
                        ' Earlier Intermatic devices don't support instant status
                        If dv.zwave_pollrate < 1 Then
                            WriteMon("Z-Wave", "Instant status is not supported for Intermatic Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & "), polling is being set to 10 minutes.", "")
                            dv.zwave_pollrate = 600   ' 10 minutes
                        End If
                    End If

                Case &H7A ' Merten
                    ' Only type/ID pairs 2/1, 1/2 and 1/4 are associated. The reply is not
                    ' checked.
                    If (dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 1) Or (dv.zwave_MFG_Prod_Type = 1 And dv.zwave_MFG_Prod_ID = 2) Or (dv.zwave_MFG_Prod_Type = 1 And dv.zwave_MFG_Prod_ID = 4) Then
                        WriteMon("Z-Wave", "Enabling instant status for Merten Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                    End If

                Case &H70
                    ' Only type &H102 with ID 1 is associated, without checking the reply.
                    If (dv.zwave_MFG_Prod_Type = &H102 And dv.zwave_MFG_Prod_ID = 1) Then
                        WriteMon("Z-Wave", "Enabling instant status for Homemangeables Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")
                        gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)
                    End If

            End Select
' Second stage: reached by the GoTo, by the end of the Select, or by any branch that did not Exit
' Sub.
leave_now:
            ' When True, group 1 is ensured below, with a queued retry on failure. WakeupDevice
            ' separately controls the wake-up interval step.
            Dim ReqDelay_base As Boolean
            ReqDelay_base = False

            Dim WakeupDevice As Boolean = False

            ' These flags are set purely by manufacturer and product. A device that already ran a
            ' first-stage branch can therefore have group 1 checked again here.
            Select Case dv.zwave_MFG_ID
                Case 2
                    WakeupDevice = True
                    ReqDelay_base = True
                Case 132
                    ' These three types only get wake-up programming. ReqDelay_base is already
                    ' False, so the assignment changes nothing.
                    If (dv.zwave_MFG_Prod_Type = 19 Or dv.zwave_MFG_Prod_Type = 99 Or dv.zwave_MFG_Prod_Type = 97) Then
                        WakeupDevice = True
                        ReqDelay_base = False
                    End If

                    ' Runs regardless of the two flags, for devices that this clsZwave product
                    ' check accepts and that support class &H71. Two Get_Set_Alarm_V2 calls are
                    ' sent, with arguments 8,5 and then 8,1.
                    If (clsZwave.IsFortrezZSiren(dv) AndAlso dv.ZWave_CheckClass(&H71)) Then
                        gZwave.Get_Set_Alarm_V2(dv, 8, 5, NoQueue, Nothing)
                        gZwave.Get_Set_Alarm_V2(dv, 8, 1, NoQueue, Nothing)
                    End If
                Case 30
                    WakeupDevice = True
                    ReqDelay_base = True
                Case 113
                    ' Only product ID 861 with type 2, 4 or 5 qualifies, and only for wake-up
                    ' programming.
                    If (dv.zwave_MFG_Prod_ID = 861) Then
                        If (dv.zwave_MFG_Prod_Type = 2 Or dv.zwave_MFG_Prod_Type = 4 Or dv.zwave_MFG_Prod_Type = 5) Then
                            WakeupDevice = True
                            ReqDelay_base = False
                        End If
                    End If
                Case 5
                    ' This type/ID pair gets wake-up programming without the group 1 check.
                    If (dv.zwave_MFG_Prod_Type = &H4341 And dv.zwave_MFG_Prod_ID = &H9000) Then
                        WakeupDevice = True
                    End If

                Case 96
                    ' Includes type &HB with ID 1, which the first stage deliberately skipped, so
                    ' that device still gets group 1 from this stage.
                    If ((dv.zwave_MFG_Prod_Type = &H101 Or dv.zwave_MFG_Prod_Type = &H202 Or dv.zwave_MFG_Prod_Type = &HB Or dv.zwave_MFG_Prod_Type = &H6) And dv.zwave_MFG_Prod_ID = &H1) Then
                        WakeupDevice = True
                        ReqDelay_base = True
                    End If
                Case 134
                    ' Every type 2 product of this manufacturer, including the meter and sensor
                    ' branches above, gets the group 1 check. Wake-up programming is added only
                    ' with class &H84.
                    If dv.zwave_MFG_Prod_Type = 2 Then
                        ReqDelay_base = True
                        If dv.ZWave_CheckClass(&H84) Then
                            WakeupDevice = True
                        End If
                    End If
            End Select

            ' For devices this clsZwave product check accepts, any manufacturer decision is
            ' overridden: the group 1 check is turned off and the poll rate is forced to 1800,
            ' replacing whatever was set.
            If (clsZwave.Is2GigCT100(dv)) Then
                ReqDelay_base = False
                dv.zwave_pollrate = 1800
            End If

            If (ReqDelay_base) Then

                ' The association is written only when missing. A failed write queues a retry that
                ' carries assoc_source as well as group 1.
                If Not (gZwave.Get_BravoBex_Association(dv, 1, NoQueue)) Then
                    WriteMon("Z-Wave", "Enabling instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ")", "")

                    Result = gZwave.Set_Association_Add_BravoBex(dv, 1, NoQueue)

                    If (Result <> "Association set successfully") Then
                        WriteMon("Z-Wave", "Instant status for Z-Wave device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") failed.  The command will be queued and sent when it next wakes up.", "")

                        If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                        Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                        WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.ASSOCIATION_SET_BRAVOBEX
                        WakeupQueueItem.assoc_source = dv.zwave_nodeid
                        WakeupQueueItem.assoc_group = 1

                        dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)
                    End If

                End If
            End If

            ' now check the wake-up command interval
            If WakeupDevice Then
                ' The code treats -1 as a failed read of the current interval.
                Dim WakeupInterval As Integer = gZwave.Get_WakeUp_Interval_Real(dv.zwave_nodeid, NoQueue)

                If WakeupInterval <> -1 Then
                    WriteMon("Z-Wave", "Programming device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to send wake-up notifications to BravoBex.", "")

                    ' On a successful read, the same interval is written back. A non-blank reply
                    ' queues a WAKEUP_INTERVAL item with config_value 3600 instead of the interval
                    ' that was read.
                    Result = gZwave.Set_WakeUp_Interval_Real(dv, dv.zwave_nodeid, WakeupInterval, NoQueue)

                    If (Result <> "") Then
                        If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                        Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                        WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.WAKEUP_INTERVAL
                        WakeupQueueItem.config_value = 3600

                        dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)
                    End If

                Else

                    ' When the interval could not be read, nothing is sent now: only a queued
                    ' WAKEUP_INTERVAL item with config_value 3600 is added, even though the log
                    ' line is the same as for an immediate write.
                    WriteMon("Z-Wave", "Programming device " & DeviceName(dv) & " (" & dv.zwave_nodeid.ToString & ") to send wake-up notifications to BravoBex.", "")

                    If (dv.zwave_wakeup_queue Is Nothing) Then dv.zwave_wakeup_queue = New Queue

                    Dim WakeupQueueItem As New Classes.DeviceClass.zwave_wakeup_queue_item

                    WakeupQueueItem.item_type = Classes.DeviceClass.zwave_wakeup_queue_item_types.WAKEUP_INTERVAL
                    WakeupQueueItem.config_value = 3600

                    dv.zwave_wakeup_queue.Enqueue(WakeupQueueItem)

                End If


            End If

        Catch ex As Exception
            ' The message is built inside its own Try. If building it, for example through
            ' DeviceName, throws, a shorter line without the device name is logged, so the method
            ' never throws to its caller.
            Try
                WriteMon("Error", "Exception enabling instant status for device " & DeviceName(dv) & ": " & ex.Message, "")
            Catch ex2 As Exception
                WriteMon("Error", "Exception enabling instant status: " & ex.Message, "")
            End Try
        End Try

    End Sub

End Module
