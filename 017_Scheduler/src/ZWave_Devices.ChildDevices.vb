' Creates or refreshes the device records for one Z-Wave command class of a node. In child mode it
' finds or builds a child linked to the node's device. In standalone mode it writes the settings
' onto that device itself. The routine first finds or builds the child, copies the class lists and
' manufacturer fields into it, and asks the node for the class version. It then branches on the
' command class to set names, flag bits and status defaults. The alarm, sensor alarm and scene
' controller branches fan out into one child per reported alarm type or per association group, and
' the alarm branches remove the generic child afterwards. Each run ends by saving the child and
' the node device through SaveConfigItem and then calling SetLocationsList.
Option Explicit On 

Imports System
Imports System.Collections
Imports System.Threading
Imports HSUTIL_REMOTE
Imports BravoBexAPI
Imports HS2Util
Imports HSCFLUTIL
Imports System.Web
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports Zensys.ZWave
Imports Zensys.ZWave.CommandClasses
Imports Zensys.ZWave.Z
Imports Scheduler.Global_Utils
Imports Scheduler.Global_Vars
Imports Scheduler.Classes.Methods
Imports Scheduler.Global_Enums
Imports BravoBexAPI.EnumeratorsHSAPI
Imports BravoBexAPI.LogTypes
Imports ZWave_Company
Imports System.IO.Ports
Imports ccTypes = Zensys.ZWave.CommandClasses.Types

Partial Module ZWave_Devices

    ''' <summary>
    ''' Builds or refreshes the device for one command class of a node. When Standalone is False,
    ''' the settings go on a child device (DV2) associated with dv. When Standalone is True, no
    ''' child is made and the settings go on dv itself. Because dv is ByRef, the ALARM, SENSOR_ALARM
    ''' and SCENE_CONTROLLER_CONF cases can replace it with the node's Z-Wave parent, and the
    ''' caller's variable then points at that parent. Any exception not caught inside a case is
    ''' logged and ends the routine, so the saves at the end and SetLocationsList are then skipped.
    ''' </summary>
    Friend Sub SyncNodes_Step2_ClassSubDevices_UtilChild(ByRef dv As Classes.DeviceClass, ByVal ccType As ccTypes, ByVal NoQueue As Boolean, Optional ByVal Instance As Integer = -1, Optional ByVal Standalone As Boolean = False)
        ' ret receives the version byte from Get_CC_Version_Real before the Select Case. The ALARM
        ' case reads it again to decide whether to ask the node for its supported alarm types, so
        ' the version query must come first.
        Dim ret As Byte
        ' DV2 stays Nothing in standalone mode. Code that touches DV2 is guarded either by a Not
        ' DV2 Is Nothing test or by NewDevice, which is only True when DV2 was just built.
        Dim DV2 As Scheduler.Classes.DeviceClass = Nothing
        ' NewDevice is True only when the call is not standalone and no existing child matched the
        ' lookup. It chooses between the add-then-save path and the save-only path at the end of
        ' the routine. The scene controller case resets it to False.
        Dim NewDevice As Boolean = False
        ' NewDevString holds the code returned by GetFreeVirtualCode for each device built here.
        ' Its first character becomes hc and the rest becomes dc.
        Dim NewDevString As String = ""
        Dim ccString As String = ""

        ' dName is read from dv before any case can replace dv with its Z-Wave parent. Names built
        ' later therefore start from the original device's name. Example: dv.Name "Porch" with
        ' Instance 2 becomes "Porch", a space, ccString, then " Inst 2".
        Dim dName As String = dv.Name
        Dim DefaultName As String = ""

        ' Debug output is gated by bit 64 of gDebug. With gDebug = 65, 65 And 64 = 64 and the
        ' banner is written. With gDebug = 1 the result is 0 and nothing is written.
        If (gDebug And 64) = 64 Then
            fDEBUG_ZW("==============================================================================================================================")
        End If
        If (gDebug And 64) = 64 Then
            fDEBUG_ZW(" UtilChild called to create child of " & DeviceName(dv) & ", Node=" & dv.zwave_nodeid.ToString & ", Type=" & ccType.ToString & ", Inst=" & Instance.ToString & ", Alone=" & Standalone.ToString)
        End If
        If (gDebug And 64) = 64 Then
            fDEBUG_ZW("==============================================================================================================================")
        End If

        Try
            ' ccString is used in names and in dev_type_string in almost every case. It is
            ' computed inside the Try, so a failure here is logged by the outer handler with the
            ' class and instance.
            ccString = CleanZWCommandClass(ccType)

            '*********************************************************************************
            ' Create the adaptor devices
            '*********************************************************************************

            Dim sensor_types_alarm() As ZW_Constants.ZW_CLASS_ALARM_TYPES

            ' alarms_supported is shared by the ALARM and SENSOR_ALARM branches. Each branch fills
            ' it from its own supported-report query before decoding it.
            Dim alarms_supported() As Byte


            ' The lookup passes the node id, class and instance, and -1 for the two trailing
            ' filters. The alarm branches pass the alarm type in the first of those filters to
            ' find their per-type children instead. In standalone mode no lookup is made, so DV2
            ' stays Nothing and NewDevice stays False.
            If Not Standalone Then
                ' Is there already a child device for this one?
                DV2 = gZwave.Find_Associated_Device_by_ccType(dv.zwave_nodeid, ccType, Instance, -1, -1)

                If DV2 Is Nothing Then
                    NewDevice = True
                End If
            End If

            If NewDevice = True Then
                ' Define a new device object that will replace the parent.
                DV2 = New Classes.DeviceClass(hsiface)

                ' A new child gets a fresh ref, the parent's two locations and a free virtual
                ' code. It is not added to the device list here: that happens in the save block at
                ' the end. The add never happens if a case deletes DV2 or leaves the routine
                ' first.
                DV2.ref = GenDevRef()
                DV2.location = dv.location
                DV2.location2 = dv.location2
                NewDevString = GetFreeVirtualCode(DV2)

                ' Mid is 1-based, and Mid with only a start position returns the rest of the
                ' string. For example, a code "Q12" gives hc "Q" and dc "12".
                DV2.hc = Mid(NewDevString, 1, 1)
                DV2.dc = Mid(NewDevString, 2)

                ' Each class array is copied only when the parent reports it present. A parent
                ' without a secure list therefore leaves the child's secure list as the
                ' constructor made it.
                If dv.ZWave_Classes_Present Then DV2.ZWave_Classes_Set_Array = dv.ZWave_Class_Array
                If dv.ZWave_Secure_Classes_Present Then DV2.ZWave_Classes_Set_Array_Secure = dv.ZWave_Class_Array_Secure

                DV2.ZWave_CommandClass = ccType
                ' ZWave_SensorType -1 marks the generic child for this class. Per-type alarm
                ' children carry a real type in the same field, and the alarm branches pass that
                ' type to Find_Associated_Device_by_ccType to find them.
                DV2.ZWave_SensorType = -1

                DV2.zwave_MFG_ID = dv.zwave_MFG_ID
                DV2.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                DV2.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type

                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("==============================================================================================================================")
                End If
                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW(" Child of " & DeviceName(dv) & " Created, Ref=" & DV2.ref.ToString)
                End If
                If (gDebug And 64) = 64 Then
                    fDEBUG_ZW("==============================================================================================================================")
                End If
            Else
                ' A found child is refreshed with the parent's class lists, the command class and
                ' the manufacturer fields, just as a new one is. It keeps its own ref, codes,
                ' locations, name and sensor type.
                If Not DV2 Is Nothing Then
                    If dv.ZWave_Classes_Present Then DV2.ZWave_Classes_Set_Array = dv.ZWave_Class_Array
                    If dv.ZWave_Secure_Classes_Present Then DV2.ZWave_Classes_Set_Array_Secure = dv.ZWave_Class_Array_Secure

                    DV2.ZWave_CommandClass = ccType

                    DV2.zwave_MFG_ID = dv.zwave_MFG_ID
                    DV2.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                    DV2.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                End If
            End If

            ' Show error if there is a problem creating the device
            If (Standalone = False) And (DV2 Is Nothing) Then WriteMon("Error", "Creating new Z-Wave device, Parent=" & DeviceName(dv) & ", Child to create=" & ccType.ToString & ", Child was not created and is Nothing", "") : Exit Sub

            ' Check for custom status and create if it doesn't exist
            If Not DV2 Is Nothing Then
                ' This step is reached with DV2 set whenever Standalone is False, because the
                ' check just above exits otherwise. The custom status holder and its item
                ' collection are created only when missing, so items already held by a found child
                ' are kept here.
                If DV2.CustomStatus Is Nothing Then DV2.CustomStatus = New Classes.CustomStatus
                If DV2.CustomStatus.ItemStatus Is Nothing Then DV2.CustomStatus.ItemStatus = New Collection
            End If

            ' Associate_Devices runs on every non-standalone call, for found children as well as
            ' new ones, before any case-specific work.
            If Standalone = False Then
                ' Associate the new device with it's parent
                Associate_Devices(dv, DV2)
            End If

            If Standalone = True Then
                dv.ZWave_CommandClass = ccType

                ' A standalone thermostat node gets the fixed type string "Z-Wave Thermostat". Any
                ' other standalone node, and every child, gets "Z-Wave " followed by ccString.
                If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Then
                    dv.dev_type_string = "Z-Wave Thermostat"
                Else
                    dv.dev_type_string = "Z-Wave " & ccString
                End If
            Else
                If Not DV2 Is Nothing Then
                    DV2.dev_type_string = "Z-Wave " & ccString
                End If
            End If


            ' A standalone device always records instance 0. A child records the Instance argument
            ' exactly as passed, including the default -1 when no instance was given.
            If Standalone = True Then
                dv.ZWave_CommandClass = ccType
                dv.ZWave_CommandClass_Instance = 0
            Else
                If Not DV2 Is Nothing Then
                    DV2.ZWave_CommandClass = ccType
                    DV2.ZWave_CommandClass_Instance = Instance
                End If
            End If


            '**********************************************
            '* Get CC Version
            '**********************************************
            ret = 0
            ' The version is asked of the node device dv, never of the child. A reply of 0 or &HFF
            ' leaves the stored version unchanged. Any other value, for example 2, is stored on dv
            ' in standalone mode or on DV2 otherwise.
            ret = gZwave.Get_CC_Version_Real(dv, ccType, NoQueue)
            If ret = 0 Then
                ' Do nothing - No Version info
            ElseIf ret = &HFF Then
                ' Do nothing - No answer
            Else
                If Standalone = True Then
                    dv.ZWave_CommandClass_Version = ret
                Else
                    If Not DV2 Is Nothing Then
                        DV2.ZWave_CommandClass_Version = ret
                    End If
                End If
            End If

            ' Worked example on a child: misc 4112 (4096 + 16) Or 262144 gives 266256, and And Not
            ' 4096 then gives 262160. The 262144 bit ends up set and the 4096 bit cleared, and
            ' other bits such as 16 are kept.
            If Standalone = False Then
                If Not DV2 Is Nothing Then
                    DV2.misc = DV2.misc Or 262144
                    DV2.misc = DV2.misc And Not 4096
                End If
            End If

            '*****************************************************************************
            ' Do stuff that is unique to the command class
            '*****************************************************************************
            Select Case ccType
                ' METER_PULSE shows the naming pattern most cases repeat. An empty name becomes
                ' the default; otherwise ccString is appended, and a positive instance adds " Inst
                ' n". Only a new child receives the name. A standalone device receives it only
                ' when its name is empty, and an existing child keeps its name.
                Case ccTypes.METER_PULSE
                    DefaultName = "Meter Pulse"
                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    If NewDevice = True Then
                        DV2.Name = dName
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                        End If
                    End If

                    ' Unlike most cases, status support and the 16 bit are applied to the child
                    ' whether it is new or found, because the else branch covers every
                    ' non-standalone call.
                    If Standalone = True Then
                        dv.status_support = True
                        dv.misc = dv.misc Or 16
                    Else
                        DV2.status_support = True
                        DV2.misc = DV2.misc Or 16
                    End If


                ' The ALARM branch either builds one child per reported alarm type and removes the
                ' generic child, or falls back to a single indicator device. Which one happens
                ' depends on the version and on the supported-types report.
                Case ccTypes.ALARM  ' Alarm
                    Dim SkipAlarm As Boolean
                    SkipAlarm = False
                    ' A stored version of exactly 1 goes straight to the single-indicator path
                    ' without asking for supported types. Replies of 0 and &HFF were not stored
                    ' above, but they are still in ret, so they continue on to the query.
                    If ret = 1 Then
                        SkipAlarm = True
                    Else
                        If Instance > 0 Then
                            ' A positive instance is passed through to the query. An instance of 0
                            ' or -1 queries with -1.
                            alarms_supported = gZwave.Get_Alarm_Supported_Real(dv.zwave_nodeid, NoQueue, Instance)
                        Else
                            alarms_supported = gZwave.Get_Alarm_Supported_Real(dv.zwave_nodeid, NoQueue, -1)
                        End If

                        Dim SimpleAlarm As Boolean
                        SimpleAlarm = False

                        ' One manufacturer and product-type pair with a product id below 524, or a
                        ' node that passes the siren check on clsZwave, turns on SimpleAlarm. That
                        ' flag is passed to Handle_Alarm_Supported_Report and changes how the raw
                        ' report becomes a list of types.
                        If dv.zwave_MFG_ID = 132 And dv.zwave_MFG_Prod_Type = 531 And dv.zwave_MFG_Prod_ID < 524 Then
                            SimpleAlarm = True
                        End If
                        If clsZwave.IsFortrezZSiren(dv) = True Then
                            SimpleAlarm = True
                        End If

                        ' A result of Nothing or an empty array leads to SkipAlarm. A node with no
                        ' readable alarm types therefore gets the single indicator device instead
                        ' of per-type children.
                        sensor_types_alarm = gZwave.Handle_Alarm_Supported_Report(alarms_supported, SimpleAlarm)

                        If Not sensor_types_alarm Is Nothing Then
                            If sensor_types_alarm.Length > 0 Then
                                ' Create a child device for each alarm type supported
                                Dim AlarmParent As Classes.DeviceClass = Nothing
                                Dim AlarmTypeStr As String
                                Dim AlarmCD As Classes.DeviceClass
                                Dim NewAlarmDevice As Boolean
                                Dim AlarmCounter As Integer

                                Try
                                    ' Any exception while looking up the Z-Wave parent is treated
                                    ' as having no parent, and dv is kept as passed.
                                    AlarmParent = ZWave_Utils.Get_ZWave_Parent(dv)
                                Catch ex As Exception
                                    AlarmParent = Nothing
                                End Try

                                ' With a parent found, the passed device is first removed from the
                                ' device list and then from the saved configuration, and only
                                ' after that does dv point at the parent. Errors during the
                                ' removal are swallowed, and the swap still happens.
                                If Not AlarmParent Is Nothing Then
                                    ' Make this device the child and the alarm parent the parent
                                    Try
                                        DV_Request(DeviceList_Request.Delete_Device, dv)
                                        SaveConfigItem(DBSaveWhat.DeleteDevice, dv, False, dv.ref)
                                    Catch ex2 As Exception
                                    End Try
                                    dv = AlarmParent
                                End If

                                AlarmTypeStr = ""
                                AlarmCD = Nothing
                                NewAlarmDevice = False

                                ' The summary lists every reported type, including types whose
                                ' child creation later fails. It is written to the monitor once,
                                ' after the loop.
                                AlarmTypeStr = "Alarm Node " & dv.zwave_nodeid.ToString & " Supports " & sensor_types_alarm.Length.ToString & " Alarm Types: "

                                For AlarmCounter = 0 To (sensor_types_alarm.Length - 1)
                                    AlarmTypeStr = AlarmTypeStr & sensor_types_alarm(AlarmCounter).ToString & " "

                                    Try
                                        ' Each alarm type is handled in its own Try. A failure on
                                        ' one type is logged with that type's name, and the loop
                                        ' moves on to the next type.
                                        NewAlarmDevice = False

                                        AlarmCD = Nothing
                                        Try
                                            ' Per-type children are looked up by node, class,
                                            ' instance and alarm type. A lookup error counts as
                                            ' not found and leads to building a new device.
                                            AlarmCD = gZwave.Find_Associated_Device_by_ccType(dv.zwave_nodeid, ccType, Instance, sensor_types_alarm(AlarmCounter), -1)
                                        Catch ex As Exception
                                            AlarmCD = Nothing
                                        End Try

                                        If AlarmCD Is Nothing Then
                                            ' Define a new device object
                                            NewAlarmDevice = True
                                        End If

                                        If NewAlarmDevice = True Then
                                            ' Create new device for this alarm type
                                            AlarmCD = New Classes.DeviceClass(hsiface)
                                            ' A new child is named from dv's current name, which
                                            ' after a swap is the parent's name, followed by the
                                            ' alarm type text. A found child keeps its existing
                                            ' name.
                                            AlarmCD.Name = dv.Name & " " & Get_Alarm_Type_String(sensor_types_alarm(AlarmCounter))

                                            AlarmCD.ref = GenDevRef()
                                            AlarmCD.location = dv.location
                                            AlarmCD.location2 = dv.location2

                                            NewDevString = GetFreeVirtualCode(AlarmCD)

                                            AlarmCD.hc = Mid(NewDevString, 1, 1)
                                            AlarmCD.dc = Mid(NewDevString, 2)
                                            AlarmCD.zwave_MFG_ID = dv.zwave_MFG_ID
                                            AlarmCD.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                                            AlarmCD.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                                            AlarmCD.zwave_nodetype = dv.zwave_nodetype
                                            AlarmCD.ZWave_CommandClass = ccType
                                            AlarmCD.ZWave_CommandClass_Instance = Instance
                                            AlarmCD.ZWave_SensorType = sensor_types_alarm(AlarmCounter)

                                            ' New Method to create devices
                                            DV_Request(DeviceList_Request.Add_Device, AlarmCD)
                                        End If

                                        ' This guard runs before the shared updates below, which
                                        ' apply to new and found children alike.
                                        If AlarmCD Is Nothing Then Continue For

                                        AlarmCD.ZWave_SensorType = sensor_types_alarm(AlarmCounter)
                                        ' Every alarm child is given node id 0 and its alarm type
                                        ' on each run, whether it is new or found.
                                        AlarmCD.zwave_nodeid = 0

                                        ' Check for custom status and create if it doesn't exist
                                        AlarmCD.CustomStatus = New Classes.CustomStatus
                                        ' The custom status is replaced here without checking, so
                                        ' any items already held by a found child are dropped on
                                        ' every run.
                                        AlarmCD.CustomStatus.ItemStatus = New Collection

                                        AlarmCD.dev_type_string = "Z-Wave Alarm V2"

                                        ' Status support follows gZwave.IsListener for the node:
                                        ' True for a listening node, False otherwise.
                                        If gZwave.IsListener(dv.zwave_nodeid) Then
                                            AlarmCD.status_support = True
                                        Else
                                            AlarmCD.status_support = False
                                        End If
                                        ' Both the 16 and 262144 bits are set with Or, so bits
                                        ' already present are kept.
                                        AlarmCD.misc = AlarmCD.misc Or 16
                                        AlarmCD.misc = AlarmCD.misc Or 262144

                                        Associate_Devices(dv, AlarmCD)

                                        ' Only the non-secure class list is copied. When the child
                                        ' then reports the NODE_NAMING class, the text "119" is
                                        ' stripped from its comma list and a doubled comma is
                                        ' collapsed. Example: "32,119,128" becomes "32,,128" and
                                        ' then "32,128".
                                        AlarmCD.ZWave_Classes_Set_Array = dv.ZWave_Class_Array                 ' Copy new device class list to alarm subs
                                        If AlarmCD.ZWave_CheckClass(ccTypes.NODE_NAMING) = True Then
                                            Dim tmpStr As String
                                            tmpStr = AlarmCD.ZWave_Classes_Get_String
                                            tmpStr = tmpStr.Replace("119", "")
                                            tmpStr = tmpStr.Replace(",,", ",")
                                            AlarmCD.ZWave_Classes_Set_String = tmpStr
                                        End If

                                        Dim tmpstring As String
                                        ' Location rules run in this order for parent and child.
                                        ' An empty location takes the configured default, which
                                        ' falls back to "Z-Wave Interface". An empty location2
                                        ' becomes "Z-Wave" only when bUseLocation2 is set. A
                                        ' location of "?" also takes the default. Finally the
                                        ' child is forced to the parent's values.
                                        tmpstring = GetConfigSetting("AutoHome", "Settings", "DefaultLocation", "Z-Wave Interface")
                                        If String.IsNullOrEmpty(dv.location) = True Then

                                            ' Set the location for the parent device
                                            dv.location = tmpstring

                                        End If

                                        If String.IsNullOrEmpty(dv.location2) = True And bUseLocation2 = True Then

                                            ' Set the LOCATION2 for the parent device as the same as LOCATION
                                            dv.location2 = "Z-Wave"

                                        End If


                                        If String.IsNullOrEmpty(AlarmCD.location) = True Then

                                            ' Set the location for the child device
                                            AlarmCD.location = tmpstring

                                        End If

                                        If String.IsNullOrEmpty(AlarmCD.location2) = True And bUseLocation2 = True Then

                                            ' Set the LOCATION2 for the child device as the same as LOCATION
                                            AlarmCD.location2 = "Z-Wave"

                                        End If


                                        ' The "?" test runs after the empty test, so it catches
                                        ' the placeholder that the empty test let through.
                                        ' Example: a child location "?" takes the default and is
                                        ' then overwritten by a parent location "Garage" just
                                        ' below.
                                        If dv.location.Trim = "?" Then dv.location = tmpstring
                                        If AlarmCD.location.Trim = "?" Then AlarmCD.location = tmpstring

                                        ' The child always ends up matching the parent. A monitor
                                        ' line is written only when the two differed after
                                        ' trimming.
                                        If AlarmCD.location.Trim <> dv.location.Trim Then
                                            WriteMon("Z-Wave", "Changing " & DeviceName(AlarmCD) & " location to match the parent device location of " & dv.location, "")
                                            AlarmCD.location = dv.location
                                        End If
                                        If AlarmCD.location2.Trim <> dv.location2.Trim Then
                                            WriteMon("Z-Wave", "Changing " & DeviceName(AlarmCD) & " location2 to match the parent device location2 of " & dv.location2, "")
                                            AlarmCD.location2 = dv.location2
                                        End If

                                        ' When the node reports the battery class, each alarm
                                        ' child gets poll rate and poll timer 0. Otherwise the
                                        ' polling values are left as they were.
                                        If dv.ZWave_CheckClass(ccTypes.BATTERY) = True Then
                                            AlarmCD.zwave_pollrate = 0
                                            AlarmCD.zwave_polltimer = 0
                                        End If

                                        ' Each child is saved inside the loop, so children handled
                                        ' before a failing type remain saved.
                                        SaveConfigItem(DBSaveWhat.Devices, AlarmCD, False, AlarmCD.ref)

                                    Catch ex As Exception
                                        WriteMon("Error", "Exception creating Alarm device for type " & sensor_types_alarm(AlarmCounter).ToString & ": " & ex.Message, "")
                                        If (gDebug And 64) = 64 Then
                                            fDEBUG_ZW("Exception creating Alarm device (Node=" & dv.zwave_nodeid.ToString & ") for type " & sensor_types_alarm(AlarmCounter).ToString & ": " & ex.Message)
                                        End If
                                    End Try
                                Next

                                WriteMon("Z-Wave", AlarmTypeStr, "")

                                ' Update the current device as the master device.
                                '  Set the name for the master device
                                If dName = "" Then
                                    ' Master naming follows the usual pattern. A new child
                                    ' receives the name and the 16 bit. A standalone device
                                    ' receives the bit, and receives the name only if it had none.
                                    dName = DefaultName
                                Else
                                    dName = dName & " " & ccString
                                End If

                                If Instance > 0 Then
                                    dName = dName & " Inst " & Instance.ToString
                                End If

                                If NewDevice = True Then
                                    DV2.Name = dName
                                    DV2.misc = DV2.misc Or 16
                                Else
                                    If Standalone = True Then
                                        If dv.Name = "" Then
                                            dv.Name = dName
                                        End If
                                        dv.misc = dv.misc Or 16
                                    End If
                                End If

                                ' Once the per-type children exist, the generic child is removed:
                                ' first from the saved configuration, then from the device list.
                                ' DV2 is then set to Nothing so the final save block skips it. If
                                ' either call throws, DV2 stays set and is saved at the end. In
                                ' standalone mode DV2 is already Nothing.
                                If Not DV2 Is Nothing Then
                                    Try
                                        SaveConfigItem(DBSaveWhat.DeleteDevice, DV2, False, DV2.ref)
                                        DV_Request(DeviceList_Request.Delete_Device, DV2)
                                        DV2 = Nothing
                                    Catch ex As Exception
                                        ' Do nothing, wasnt saved (NewDevice)
                                    End Try
                                End If
                            Else
                                SkipAlarm = True
                            End If

                        Else
                            SkipAlarm = True
                        End If
                    End If

                    ' This single-indicator path is taken for a version-1 reply, or when no alarm
                    ' types came back from the report.
                    If SkipAlarm = True Then

                        ' Set the name for the child device
                        DefaultName = "Z-Wave Alarm V1 Indicator"
                        If dName = "" Then
                            dName = DefaultName
                        Else
                            dName = dName & " " & ccString
                        End If

                        If Instance > 0 Then
                            dName = dName & " Inst " & Instance.ToString
                        End If

                        ' A new child gets status support False, while a standalone device gets
                        ' True. Both have the 256 bit cleared and the 16 bit set. Both also get
                        ' status 3 with value 0 and the text "No Alarms" set through their hc and
                        ' dc codes. A found child is left as it is.
                        If NewDevice = True Then
                            DV2.Name = dName
                            DV2.misc = DV2.misc And Not 256
                            DV2.misc = DV2.misc Or 16
                            DV2.status_support = False
                            SetDeviceStatus(DV2.hc, DV2.dc, 3, 0)
                            SetDevString(DV2.hc, DV2.dc, "No Alarms", True)
                        Else
                            If Standalone = True Then
                                If dv.Name = "" Then
                                    dv.Name = dName
                                End If
                                dv.misc = dv.misc And Not 256
                                dv.misc = dv.misc Or 16
                                dv.status_support = True
                                SetDeviceStatus(dv.hc, dv.dc, 3, 0)
                                SetDevString(dv.hc, dv.dc, "No Alarms", True)
                            End If
                        End If
                    End If

                ' APPLICATION_STATUS mirrors the single-indicator alarm handling, with its own
                ' default name and the text "No Status".
                Case ccTypes.APPLICATION_STATUS
                    ' Set the name for the child device
                    DefaultName = "Z-Wave Application Status"
                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.misc = DV2.misc And Not 256
                        DV2.misc = DV2.misc Or 16
                        DV2.status_support = False
                        SetDeviceStatus(DV2.hc, DV2.dc, 3, 0)
                        SetDevString(DV2.hc, DV2.dc, "No Status", True)
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                            dv.misc = dv.misc And Not 256
                            dv.misc = dv.misc Or 16
                            dv.status_support = True
                            SetDeviceStatus(dv.hc, dv.dc, 3, 0)
                            SetDevString(dv.hc, dv.dc, "No Status", True)
                        End If
                    End If

                ' METER leaves the routine at once. Neither the child nor dv is saved, and
                ' SetLocationsList is not called. Only the setup done before the Select Case has
                ' run, including Associate_Devices.
                Case ccTypes.METER
                    Exit Sub

                Case ccTypes.BASIC_WINDOW_COVERING
                    DefaultName = "Z-Wave Window Covering"
                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    ' Window covering sets the 256 bit, clears the 16 bit and turns status support
                    ' on. This applies to a new child or a standalone device only; a found child
                    ' is left unchanged.
                    If NewDevice = True Then
                        DV2.Name = dName

                        DV2.misc = DV2.misc Or 256
                        DV2.misc = DV2.misc And Not 16
                        DV2.status_support = True
                    Else
                        If Standalone = True Then
                            ' Set the name for the parent device
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If

                            dv.misc = dv.misc Or 256
                            dv.misc = dv.misc And Not 16
                            dv.status_support = True
                        End If
                    End If

                ' BATTERY follows the METER_PULSE pattern. The status support flag and the 16 bit
                ' go on the child whether it is new or found.
                Case ccTypes.BATTERY
                    DefaultName = "Battery Level"
                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    If NewDevice = True Then
                        DV2.Name = dName
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                        End If
                    End If

                    If Standalone = True Then

                        dv.status_support = True
                        dv.misc = dv.misc Or 16
                    Else
                        DV2.status_support = True

                        DV2.misc = DV2.misc Or 16
                    End If

                Case ccTypes.CONTROLLER_REPLICATION    ' Controller Replication (not supported for use) - used to designate the master of the database , Generic Controller
                    Dim SkipReplication As Boolean

                    Dim ZWapi As ZwaveAPI


                    ' Check A/V Remote Integration Code
                    For Each ZWapi In gZwaveRemoteCol
                        ' Any remote interface entry whose NodeID matches renames dv and skips the
                        ' controller defaults. The loop has no exit, so when several entries
                        ' match, the last one names the device. SkipReplication starts False
                        ' because a local Boolean defaults to False.
                        If ZWapi.NodeID = dv.zwave_nodeid Then
                            dv.Name = "Remote Computer Interface " & ZWapi.gRemoteIFID.ToString
                            SkipReplication = True
                        End If
                    Next

                    If SkipReplication Then
                    Else
                        ' The default name depends on the generic node type: generic controller,
                        ' static controller, or plain "Controller" for any other type.
                        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_GENERIC_CONTROLLER Then
                            DefaultName = "Generic Controller"
                        ElseIf dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_STATIC_CONTROLLER Then
                            DefaultName = "Static Controller"
                        Else
                            DefaultName = "Controller"
                        End If

                        ' Controller settings always go on dv, even when a child exists. dv is
                        ' renamed only if its name is empty, and both the 4096 and 16 bits are
                        ' set. The 4096 bit was cleared earlier on the child only.
                        If String.IsNullOrEmpty(dName) = True Then dName = DefaultName

                        If String.IsNullOrEmpty(dv.Name) = True Then dv.Name = dName
                        dv.misc = dv.misc Or 4096 Or 16

                        SetDevString(dv.hc, dv.dc, "No Status", False)
                    End If

                Case ccTypes.DOOR_LOCK                 ' Door Lock - latch and motor to call open/close and their states
                    DefaultName = "Z-Wave Door Lock"
                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    ' Door lock empties the value list, sets the 256 bit, clears the 16 bit and
                    ' turns status support on. This applies to a new child or a standalone device;
                    ' a found child is untouched.
                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.misc = DV2.misc Or 256
                        DV2.misc = DV2.misc And Not 16
                        DV2.values = ""
                        DV2.status_support = True
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                            dv.misc = dv.misc Or 256
                            dv.misc = dv.misc And Not 16
                            dv.values = ""
                            dv.status_support = True
                        End If
                    End If


                Case ccTypes.SCENE_CONTROLLER_CONF          ' Scene Controller Configuration
                    ' Only nodes that pass one of the three model checks on clsZwave get button
                    ' children. For any other node this case does nothing, and the generic child
                    ' is still saved at the end.
                    If clsZwave.IsCooperSceneController(dv) Or clsZwave.IsLevitonWallController(dv) Or clsZwave.IsACTSceneController(dv) Then
                        Dim AssocGroups As Integer
                        AssocGroups = 0

                        ' The group count comes from the reported limits when they were fetched
                        ' and are positive; otherwise it comes from zwave_max_groups. Example:
                        ' limits fetched with a count of 3 give 3 buttons. Limits not fetched with
                        ' max groups 4 give 4 buttons.
                        If dv.ZWave_Got_Assoc_Group_Limits = True And dv.ZWave_Assoc_Groups_Count > 0 Then
                            AssocGroups = dv.ZWave_Assoc_Groups_Count

                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Association groups for " & DeviceName(dv) & " is set to " & AssocGroups.ToString & " from the groups count.")
                            End If
                        Else
                            AssocGroups = dv.zwave_max_groups

                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Association groups for " & DeviceName(dv) & " is set to " & AssocGroups.ToString & " from the MAX groups count.")
                            End If
                        End If

                        ' One product-type value combined with product id 0 overrides either
                        ' source and sets exactly 5 groups.
                        If dv.zwave_MFG_Prod_Type = 22349 And dv.zwave_MFG_Prod_ID = 0 Then
                            AssocGroups = 5

                            If (gDebug And 64) = 64 Then
                                fDEBUG_ZW("Association groups for " & DeviceName(dv) & " is set to " & AssocGroups.ToString & " from the COOPER manufacturer information.")
                            End If
                        End If

                        ' Set the polltimer and pollrate to 0
                        dv.zwave_polltimer = 0
                        ' Polling and the scene button number are cleared on dv before any swap.
                        ' When a parent is found, these settings therefore land on the device that
                        ' is about to be removed.
                        dv.zwave_pollrate = 0

                        dv.zwave_scene_button = 0

                        DefaultName = "Scene Controller"

                        Dim ATCD As Classes.DeviceClass

                        Dim ImParent As Classes.DeviceClass = Nothing
                        Try
                            ImParent = ZWave_Utils.Get_ZWave_Parent(dv)
                        Catch ex As Exception
                            ImParent = Nothing
                        End Try

                        ' This is the same parent swap as in the alarm branches. The passed device
                        ' is removed from the device list and from the saved configuration, and dv
                        ' then refers to the parent for every button child.
                        If Not ImParent Is Nothing Then
                            ' Make this device the child and the scene controller parent the parent
                            Try
                                DV_Request(DeviceList_Request.Delete_Device, dv)
                                SaveConfigItem(DBSaveWhat.DeleteDevice, dv, False, dv.ref)
                            Catch ex As Exception
                            End Try
                            dv = ImParent
                        End If

                        Dim ExistingATDevice As Boolean
                        ExistingATDevice = False


                        ' Buttons are numbered from 1 to the group count. A count of 0 or less
                        ' skips the loop, so no buttons are made.
                        For AssocCounter As Integer = 1 To AssocGroups
                            ExistingATDevice = False

                            ' Buttons are found by node and group number. ExistingATDevice is set
                            ' True when none was found, and True leads to building a new button
                            ' device.
                            ATCD = gZwave.Find_Associated_Button_Device(dv.zwave_nodeid, AssocCounter)

                            If ATCD Is Nothing Then
                                ' Define a new device object
                                ExistingATDevice = True
                            End If

                            If ExistingATDevice = True Then
                                ' Create new device for this button
                                ATCD = New Classes.DeviceClass(hsiface)
                                ' A new button is named from dv's name, then " Button ", then the
                                ' group number. For example, a parent "Hall" gives "Hall Button
                                ' 2".
                                ATCD.Name = dv.Name & " Button " & AssocCounter.ToString

                                ATCD.ref = GenDevRef()
                                ATCD.location = dv.location
                                ATCD.location2 = dv.location2

                                NewDevString = GetFreeVirtualCode(ATCD)

                                ATCD.hc = Mid(NewDevString, 1, 1)
                                ATCD.dc = Mid(NewDevString, 2)

                                ' New Method to create devices
                                DV_Request(DeviceList_Request.Add_Device, ATCD)
                            End If

                            If ATCD Is Nothing Then Continue For

                            ' These updates apply to new and found buttons alike. Each gets node
                            ' id 0 and a fresh custom status, which discards any existing items.
                            ' Each also gets the type "Scene Controller Button", status support
                            ' and the 262144 bit.
                            ATCD.zwave_nodeid = 0

                            ' Check for custom status and create if it doesn't exist
                            ATCD.CustomStatus = New Classes.CustomStatus
                            ATCD.CustomStatus.ItemStatus = New Collection

                            ATCD.dev_type_string = DefaultName & " Button"

                            ATCD.status_support = True
                            ATCD.misc = ATCD.misc Or 262144

                            Associate_Devices(dv, ATCD)

                            ' The button number equals the loop counter, and so does the
                            ' association group string set further down. Button 3 therefore stands
                            ' for group 3, while max groups is pinned at 1.
                            ATCD.zwave_scene_button = AssocCounter

                            ATCD.ZWave_CommandClass = ccTypes.SCENE_CONTROLLER_CONF
                            ' After the class list is copied, the "119" strip is applied to the
                            ' secure string when the class also appears in the secure list.
                            ' Otherwise it is applied to the plain string.
                            ATCD.ZWave_Classes_Set_Array = dv.ZWave_Class_Array         ' Copy new device class list to button subs
                            If ATCD.ZWave_CheckClass(ccTypes.NODE_NAMING) = True Then
                                If ATCD.ZWave_CheckClass_Secure(ccTypes.NODE_NAMING) = True Then
                                    Dim tmpStr As String
                                    tmpStr = ATCD.ZWave_Classes_Get_String_Secure
                                    tmpStr = tmpStr.Replace("119", "")
                                    tmpStr = tmpStr.Replace(",,", ",")
                                    ATCD.ZWave_Classes_Set_String_Secure = tmpStr
                                Else
                                    Dim tmpStr As String
                                    tmpStr = ATCD.ZWave_Classes_Get_String
                                    tmpStr = tmpStr.Replace("119", "")
                                    tmpStr = tmpStr.Replace(",,", ",")
                                    ATCD.ZWave_Classes_Set_String = tmpStr
                                End If
                            End If
                            ATCD.zwave_max_groups = 1

                            Dim tmpstring As String
                            ' The location rules match the alarm branch: default for an empty
                            ' location, "Z-Wave" for an empty location2 when bUseLocation2 is set,
                            ' default for "?", then the child is forced to the parent's values.
                            tmpstring = GetConfigSetting("AutoHome", "Settings", "DefaultLocation", "Z-Wave Interface")

                            If String.IsNullOrEmpty(dv.location) = True Then
                                ' Set the location for the parent device

                                dv.location = tmpstring
                            End If

                            If String.IsNullOrEmpty(dv.location2) = True And bUseLocation2 = True Then
                                ' Set the LOCATION2 for the parent device as the same as LOCATION
                                dv.location2 = "Z-Wave"
                            End If


                            If String.IsNullOrEmpty(ATCD.location) = True Then
                                ' Set the location for the child device

                                ATCD.location = tmpstring
                            End If

                            If String.IsNullOrEmpty(ATCD.location2) = True And bUseLocation2 = True Then
                                ' Set the LOCATION2 for the child device as the same as LOCATION
                                ATCD.location2 = "Z-Wave"
                            End If


                            If dv.location.Trim = "?" Then dv.location = tmpstring
                            If ATCD.location.Trim = "?" Then ATCD.location = tmpstring

                            If ATCD.location.Trim <> dv.location.Trim Then
                                WriteMon("Z-Wave", "Changing " & DeviceName(ATCD) & " location to match the parent device location of " & dv.location, "")
                                ATCD.location = dv.location
                            End If
                            If ATCD.location2.Trim <> dv.location2.Trim Then
                                WriteMon("Z-Wave", "Changing " & DeviceName(ATCD) & " location2 to match the parent device location2 of " & dv.location2, "")
                                ATCD.location2 = dv.location2
                            End If

                            ATCD.ZWave_Assoc_Groups_SET_String = AssocCounter.ToString
                            ATCD.ZWave_Got_Assoc_Group_Limits = True
                            ATCD.zwave_MFG_ID = dv.zwave_MFG_ID
                            ATCD.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                            ATCD.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                            ATCD.zwave_nodetype = dv.zwave_nodetype

                            ' Set the polltimer and pollrate to 0
                            ATCD.zwave_pollrate = 0
                            ' Buttons always get poll rate and timer 0. Unlike the alarm children,
                            ' this does not depend on the battery class.
                            ATCD.zwave_polltimer = 0

                            ' Each button is saved inside the loop. A thrown exception here leaves
                            ' the loop and is caught by the outer handler, so later buttons and
                            ' the final saves are skipped.
                            SaveConfigItem(DBSaveWhat.Devices, ATCD, False, ATCD.ref)
                        Next

                        ' Scene controller info is loaded for dv only after every button exists
                        ' and has been saved.
                        gZwave.LoadSceneControllerInfo(dv, True, 0)

                        ' With NewDevice False, a freshly built generic child takes the save-only
                        ' path at the end, so it is saved without an Add_Device request. Unlike in
                        ' the alarm branches, it is not deleted.
                        NewDevice = False

                    End If


                ' The SENSOR_ALARM branch has no version gate. The supported report is always
                ' requested, using the instance when it is positive and -1 otherwise.
                Case ccTypes.SENSOR_ALARM ' Alarm Sensor
                    Dim sensor_types_start() As ZW_Constants.ZW_CLASS_SENSOR_ALARM_TYPES

                    If Instance > 0 Then
                        alarms_supported = gZwave.Get_SensorAlarm_Supported_Real(dv.zwave_nodeid, NoQueue, Instance)
                    Else
                        alarms_supported = gZwave.Get_SensorAlarm_Supported_Real(dv.zwave_nodeid, NoQueue, -1)
                    End If

                    sensor_types_start = gZwave.Handle_SensorAlarm_Supported_Report(alarms_supported)

                    ' A result of Nothing or an empty array skips the per-type children, but the
                    ' naming and the removal of DV2 further down still run.
                    If sensor_types_start Is Nothing Then
                    Else
                        If sensor_types_start.Length > 0 Then
                            ' Create a child device for each alarm type supported
                            Dim SensorAlarmParent As Classes.DeviceClass = Nothing
                            Dim AlarmTypeStr As String
                            Dim AlarmSensorCD As Classes.DeviceClass
                            Dim NewAlarmDevice As Boolean
                            Dim AlarmCounter As Integer

                            Try
                                SensorAlarmParent = ZWave_Utils.Get_ZWave_Parent(dv)
                            Catch ex As Exception
                                SensorAlarmParent = Nothing
                            End Try

                            ' With a Z-Wave parent found, the passed device is removed from the
                            ' device list and the saved configuration. dv then points at the
                            ' parent; removal errors are ignored.
                            If Not SensorAlarmParent Is Nothing Then
                                ' Make this device the child and the alarm parent the parent
                                Try
                                    DV_Request(DeviceList_Request.Delete_Device, dv)
                                    SaveConfigItem(DBSaveWhat.DeleteDevice, dv, False, dv.ref)
                                Catch ex2 As Exception
                                End Try
                                dv = SensorAlarmParent
                            End If

                            AlarmTypeStr = ""
                            AlarmSensorCD = Nothing
                            NewAlarmDevice = False

                            AlarmTypeStr = "Alarm Sensor Node " & dv.zwave_nodeid.ToString & " Supports " & sensor_types_start.Length.ToString & " Alarm Types: "

                            For AlarmCounter = 0 To (sensor_types_start.Length - 1)
                                AlarmTypeStr = AlarmTypeStr & sensor_types_start(AlarmCounter).ToString & " "

                                Try
                                    NewAlarmDevice = False

                                    AlarmSensorCD = Nothing
                                    Try
                                        ' Sensor alarm children are looked up by node, class,
                                        ' instance and sensor type. A lookup error is treated as
                                        ' not found.
                                        AlarmSensorCD = gZwave.Find_Associated_Device_by_ccType(dv.zwave_nodeid, ccType, Instance, sensor_types_start(AlarmCounter), -1)
                                    Catch ex As Exception
                                        AlarmSensorCD = Nothing
                                    End Try

                                    If AlarmSensorCD Is Nothing Then
                                        ' Define a new device object
                                        NewAlarmDevice = True
                                    End If

                                    If NewAlarmDevice = True Then
                                        ' Create new device for this alarm type
                                        AlarmSensorCD = New Classes.DeviceClass(hsiface)
                                        ' A new child is named from dv's current name plus the
                                        ' sensor alarm type text. A found child keeps its name.
                                        AlarmSensorCD.Name = dv.Name & " " & Get_Alarm_Sensor_Type_String(sensor_types_start(AlarmCounter))

                                        AlarmSensorCD.ref = GenDevRef()
                                        AlarmSensorCD.location = dv.location
                                        AlarmSensorCD.location2 = dv.location2

                                        NewDevString = GetFreeVirtualCode(AlarmSensorCD)

                                        AlarmSensorCD.hc = Mid(NewDevString, 1, 1)
                                        AlarmSensorCD.dc = Mid(NewDevString, 2)
                                        AlarmSensorCD.zwave_MFG_ID = dv.zwave_MFG_ID
                                        AlarmSensorCD.zwave_MFG_Prod_ID = dv.zwave_MFG_Prod_ID
                                        AlarmSensorCD.zwave_MFG_Prod_Type = dv.zwave_MFG_Prod_Type
                                        AlarmSensorCD.zwave_nodetype = dv.zwave_nodetype
                                        AlarmSensorCD.ZWave_CommandClass = ccType
                                        AlarmSensorCD.ZWave_CommandClass_Instance = Instance
                                        AlarmSensorCD.ZWave_SensorType = sensor_types_start(AlarmCounter)

                                        ' New Method to create devices
                                        DV_Request(DeviceList_Request.Add_Device, AlarmSensorCD)
                                    End If

                                    If AlarmSensorCD Is Nothing Then Continue For

                                    AlarmSensorCD.ZWave_SensorType = sensor_types_start(AlarmCounter)
                                    AlarmSensorCD.zwave_nodeid = 0

                                    ' Check for custom status and create if it doesn't exist
                                    AlarmSensorCD.CustomStatus = New Classes.CustomStatus
                                    AlarmSensorCD.CustomStatus.ItemStatus = New Collection

                                    AlarmSensorCD.dev_type_string = "Z-Wave Alarm Sensor"

                                    ' Unlike the alarm children, status support here is always
                                    ' True and the 16 bit is not set. Only the 262144 bit is
                                    ' added.
                                    AlarmSensorCD.status_support = True
                                    AlarmSensorCD.misc = AlarmSensorCD.misc Or 262144

                                    Associate_Devices(dv, AlarmSensorCD)

                                    AlarmSensorCD.ZWave_Classes_Set_Array = dv.ZWave_Class_Array                 ' Copy new device class list to alarm subs
                                    If AlarmSensorCD.ZWave_CheckClass(ccTypes.NODE_NAMING) = True Then
                                        Dim tmpStr As String
                                        tmpStr = AlarmSensorCD.ZWave_Classes_Get_String
                                        tmpStr = tmpStr.Replace("119", "")
                                        tmpStr = tmpStr.Replace(",,", ",")
                                        AlarmSensorCD.ZWave_Classes_Set_String = tmpStr
                                    End If

                                    Dim tmpstring As String
                                    tmpstring = GetConfigSetting("AutoHome", "Settings", "DefaultLocation", "Z-Wave Interface")
                                    If String.IsNullOrEmpty(dv.location) = True Then

                                        ' Set the location for the parent device
                                        dv.location = tmpstring

                                    End If

                                    If String.IsNullOrEmpty(dv.location2) = True And bUseLocation2 = True Then

                                        ' Set the LOCATION2 for the parent device as the same as LOCATION
                                        dv.location2 = "Z-Wave"

                                    End If


                                    If String.IsNullOrEmpty(AlarmSensorCD.location) = True Then

                                        ' Set the location for the child device
                                        AlarmSensorCD.location = tmpstring

                                    End If

                                    If String.IsNullOrEmpty(AlarmSensorCD.location2) = True And bUseLocation2 = True Then

                                        ' Set the LOCATION2 for the child device as the same as LOCATION
                                        AlarmSensorCD.location2 = "Z-Wave"

                                    End If


                                    If dv.location.Trim = "?" Then dv.location = tmpstring
                                    If AlarmSensorCD.location.Trim = "?" Then AlarmSensorCD.location = tmpstring

                                    If AlarmSensorCD.location.Trim <> dv.location.Trim Then
                                        WriteMon("Z-Wave", "Changing " & DeviceName(AlarmSensorCD) & " location to match the parent device location of " & dv.location, "")
                                        AlarmSensorCD.location = dv.location
                                    End If
                                    If AlarmSensorCD.location2.Trim <> dv.location2.Trim Then
                                        WriteMon("Z-Wave", "Changing " & DeviceName(AlarmSensorCD) & " location2 to match the parent device location2 of " & dv.location2, "")
                                        AlarmSensorCD.location2 = dv.location2
                                    End If

                                    If dv.ZWave_CheckClass(ccTypes.BATTERY) = True Then
                                        AlarmSensorCD.zwave_pollrate = 0
                                        AlarmSensorCD.zwave_polltimer = 0
                                    End If

                                    ' Each sensor child is saved inside its own Try. A failure is
                                    ' logged with the sensor type, and the loop continues.
                                    SaveConfigItem(DBSaveWhat.Devices, AlarmSensorCD, False, AlarmSensorCD.ref)

                                Catch ex As Exception
                                    WriteMon("Error", "Exception creating Sensor Alarm device for sensor type " & sensor_types_start(AlarmCounter).ToString & ": " & ex.Message, "")
                                    If (gDebug And 64) = 64 Then
                                        fDEBUG_ZW("Exception creating Sensor Alarm device (Node=" & dv.zwave_nodeid.ToString & ") for sensor type " & sensor_types_start(AlarmCounter).ToString & ": " & ex.Message)
                                    End If
                                End Try
                            Next

                            WriteMon("Z-Wave", AlarmTypeStr, "")
                        End If
                    End If

                    ' Set the name for the master device
                    If dName = "" Then
                        ' Master naming follows the usual pattern and is applied to a new child or
                        ' to a nameless standalone device, which also gets the 16 bit.
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.misc = DV2.misc Or 16
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                            dv.misc = dv.misc Or 16
                        End If
                    End If

                    ' The generic child is removed here whether or not any sensor types were
                    ' reported. A non-standalone call therefore keeps only the per-type children,
                    ' if any were made.
                    If Not DV2 Is Nothing Then
                        Try
                            SaveConfigItem(DBSaveWhat.DeleteDevice, DV2, False, DV2.ref)
                            DV_Request(DeviceList_Request.Delete_Device, DV2)
                            DV2 = Nothing
                        Catch ex As Exception
                            ' Do nothing, wasnt saved (NewDevice)
                        End Try
                    End If

                Case ccTypes.SENSOR_BINARY

                    Dim tDevName As String

                    ' tDevName keeps the name without ccString, so the model-specific names below
                    ' replace the default pattern rather than extending it. Example: dv.Name
                    ' "Hall" with the first triple gives "Hall Z-Wave Door/Window Sensor".
                    tDevName = dName

                    DefaultName = "Z-Wave " & ccString

                    ' Set the name for the child device
                    If dName = "" Then dName = DefaultName Else dName = dName & " " & ccString

                    ' Each branch matches the manufacturer id, product type and product id. The
                    ' freeze/water branch matches one of three product types with any product id.
                    ' The first match wins.
                    If dv.zwave_MFG_ID = 96 And dv.zwave_MFG_Prod_Type = 514 And dv.zwave_MFG_Prod_ID = 1 Then
                        dName = tDevName & " Z-Wave Door/Window Sensor"
                    ElseIf dv.zwave_MFG_ID = 112 And dv.zwave_MFG_Prod_Type = 258 And dv.zwave_MFG_Prod_ID = 1 Then
                        dName = tDevName & " Z-Wave Door/Window Sensor"
                    ElseIf dv.zwave_MFG_ID = 134 And dv.zwave_MFG_Prod_Type = 2 And dv.zwave_MFG_Prod_ID = 3 Then
                        dName = tDevName & " Z-Wave Door/Window Sensor"
                    ElseIf dv.zwave_MFG_ID = 132 And (dv.zwave_MFG_Prod_Type = 19 Or dv.zwave_MFG_Prod_Type = 99 Or dv.zwave_MFG_Prod_Type = 97) Then
                        dName = tDevName & " Z-Wave Freeze/Water Alarm"
                    ElseIf dv.zwave_MFG_ID = 1 And dv.zwave_MFG_Prod_ID = 12336 And dv.zwave_MFG_Prod_Type = 18770 Then
                        dName = tDevName & " Motion Detector"
                    ElseIf dv.zwave_MFG_ID = 30 And dv.zwave_MFG_Prod_ID = 2 And dv.zwave_MFG_Prod_Type = 2 Then
                        dName = tDevName & " Motion Detector"
                    End If

                    ' The instance suffix is added after any model override, so it appears on both
                    ' default and model-specific names.
                    If Instance > 0 Then dName = dName & " Inst " & Instance.ToString
                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.status_support = True
                        DV2.values = ""
                        DV2.graphics = ""
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then dv.Name = dName
                            dv.status_support = True
                            dv.values = ""
                            dv.graphics = ""
                        End If
                    End If
                    ' The value and status calls use dv's codes in every mode. When a child
                    ' exists, they act on the node device, not on DV2.
                    SetDevValue(dv.hc, dv.dc, -1, False)

                    SetDeviceStatus(dv.hc, dv.dc, 17, -1)

                Case ccTypes.SIMPLE_AV_CONTROL
                    ' The default name here is ccString itself, so a device with an empty name
                    ' ends up named with just the class text.
                    DefaultName = ccString

                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    ' A new child always queries the supported AV codes and waits for the answer.
                    ' A standalone device queries only when ZWave_Support_String is empty, so one
                    ' that already holds the list is not asked again. A failed query only writes a
                    ' warning.
                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.misc = DV2.misc And Not 16

                        DV2.status_support = False

                        WriteMon("Z-Wave", "Retrieving the list of AV Control codes supported by " & DeviceName(DV2) & ". Please wait.", "")

                        ' Get Status support values
                        If gZwave.Get_SimpleAVControl(DV2, clsZwave.eWaitOrNot.Wait, Instance, NoQueue) = False Then
                            WriteMon("Z-Wave Warning", "Failed to get the list of AV control codes for device " & DeviceName(DV2) & ".  The device may not function properly.", "")
                        End If
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If

                            dv.misc = dv.misc And Not 16
                            dv.status_support = False


                            If dv.ZWave_Support_String = "" Then
                                WriteMon("Z-Wave", "Retrieving the list of AV Control codes supported by " & DeviceName(dv) & ". Please wait.", "")

                                ' Get Status support values
                                If gZwave.Get_SimpleAVControl(dv, clsZwave.eWaitOrNot.Wait, Instance, NoQueue) = False Then
                                    WriteMon("Z-Wave Warning", "Failed to get the list of AV control codes for device " & DeviceName(dv) & ".  The device may not function properly.", "")
                                End If
                            End If
                        End If
                    End If


                ' A node with the remote switch generic type gets the remote default name. Every
                ' other node type gets the plain binary switch name.
                Case ccTypes.SWITCH_BINARY
                    ' Set the name for the child device
                    If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH Then
                        DefaultName = "Z-Wave Remote Binary Switch"
                    Else
                        DefaultName = "Z-Wave Binary Switch"
                    End If

                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    ' A binary switch has can_dim False and the 256 bit set. Its value list is
                    ' emptied before Default_VSVG_Pairs runs on the same device.
                    If NewDevice = True Then
                        DV2.Name = dName
                        DV2.can_dim = False
                        DV2.misc = DV2.misc And Not 16
                        DV2.misc = DV2.misc Or 256
                        DV2.values = ""
                        Device_Code.Default_VSVG_Pairs(DV2)
                        DV2.status_support = True
                    Else
                        If Standalone = True Then
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                            dv.can_dim = False
                            dv.misc = dv.misc And Not 16
                            dv.misc = dv.misc Or 256
                            dv.values = ""
                            Device_Code.Default_VSVG_Pairs(dv)
                            dv.status_support = True
                        End If
                    End If

                Case ccTypes.SWITCH_MULTILEVEL
                    ' Set the name for the child device
                    If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_REMOTE_SWITCH Then
                        ' A remote switch matching one manufacturer and product-type pair gets the
                        ' wireless remote name. Other remote switches get the generic remote
                        ' dimmer name.
                        If dv.zwave_MFG_ID = 26 And dv.zwave_MFG_Prod_Type = 21314 Then
                            DefaultName = "Z-Wave Wireless Remote Dimmer Switch"
                        Else
                            DefaultName = "Z-Wave Remote Dimmer Switch"
                        End If
                    Else
                        DefaultName = "Z-Wave Dimmer Switch"
                    End If


                    If dName = "" Then
                        dName = DefaultName
                    Else
                        dName = dName & " " & ccString
                    End If

                    If Instance > 0 Then
                        dName = dName & " Inst " & Instance.ToString
                    End If

                    ' A multilevel switch clears the 16 bit, sets can_dim True and calls
                    ' Default_VSVG_Pairs with True. Unlike the binary switch, the 256 bit and the
                    ' value list are not touched.
                    If NewDevice = True Then
                        DV2.misc = DV2.misc And Not 16
                        DV2.Name = dName
                        DV2.can_dim = True
                        Device_Code.Default_VSVG_Pairs(DV2, True)
                        DV2.status_support = True
                    Else
                        If Standalone = True Then
                            dv.misc = dv.misc And Not 16
                            If dv.Name = "" Then
                                dv.Name = dName
                            End If
                            dv.can_dim = True
                            Device_Code.Default_VSVG_Pairs(dv, True)
                            dv.status_support = True
                        End If
                    End If

                Case ccTypes.CLIMATE_CONTROL_SCHEDULE
                    Dim SkipScheduler As Boolean

                    ' SkipScheduler starts True. Only nodes that report the battery class and pass
                    ' the radiator check on gZwave clear it.
                    SkipScheduler = True

                    If dv.ZWave_CheckClass(ccTypes.BATTERY) = True Then
                        If gZwave.IsDanfossRadiator(dv) = True Then
                            SkipScheduler = False

                            DefaultName = "Radiator Thermostat"
                            ' The value list and the 256 bit, and below the zeroed polling, are
                            ' applied to DV2 whenever it exists, new or found, before the usual
                            ' naming runs.
                            If Not DV2 Is Nothing Then
                                DV2.values = ""
                                DV2.misc = DV2.misc Or 256
                            End If

                            If String.IsNullOrEmpty(DefaultName) = True Then DefaultName = ccString

                            If dName = "" Then
                                dName = DefaultName
                            Else
                                dName = dName & " " & ccString
                            End If

                            If Instance > 0 Then
                                dName = dName & " Inst " & Instance.ToString
                            End If

                            ' Set the polltimer and pollrate to 0
                            If Not DV2 Is Nothing Then
                                DV2.zwave_pollrate = 0
                                DV2.zwave_polltimer = 0
                            End If

                            If NewDevice = True Then
                                DV2.Name = dName
                                DV2.status_support = True
                                DV2.values = ""
                                DV2.graphics = ""
                            Else
                                If Standalone = True Then
                                    If String.IsNullOrEmpty(dv.Name) = True Then dv.Name = dName
                                    dv.status_support = True
                                    dv.values = ""
                                    dv.graphics = ""
                                End If
                            End If
                        End If
                    End If

                    ' Nodes that are not handled only get three warning lines. The child, if any,
                    ' is still saved at the end.
                    If SkipScheduler = True Then
                        WriteMon("Z-Wave Warning", "!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", "")
                        WriteMon("Z-Wave Warning", "The climate control schedule command class is not fully supported for the device at node " & dv.zwave_nodeid.ToString & ".  Please contact BravoBex Technologies.", "")
                        WriteMon("Z-Wave Warning", "!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!", "")
                    End If


                Case ccTypes.THERMOSTAT_MODE
                    ' THERMOSTAT_MODE changes only a standalone device, setting the 16 bit and
                    ' clearing can_dim.
                    If Standalone = True Then
                        dv.misc = dv.misc Or 16
                        dv.can_dim = False
                    End If

                Case Else
                    ' Not Implemented
                    ' Set the name for the child device
                    DefaultName = "Unknown"

                    ' For any other class, a standalone device gets the name "Unknown" if its name
                    ' is empty, the 16 bit, and can_dim False. A child gets nothing here beyond
                    ' the setup done before the Select Case.
                    If dName = "" Then
                        dName = DefaultName
                    End If

                    If Standalone = True Then

                        If dv.Name = "" Then
                            dv.Name = dName
                        End If

                        dv.misc = dv.misc Or 16
                        dv.can_dim = False
                    End If

            End Select

            ' A new child is first added through DV_Request and then saved, each in its own Try,
            ' so a failed add still attempts the save. A found child is only saved. Cases that set
            ' DV2 to Nothing skip this block.
            If Not DV2 Is Nothing Then
                If NewDevice = True Then
                    Try
                        ' Save the child devices
                        DV_Request(DeviceList_Request.Add_Device, DV2)
                    Catch ex As Exception
                        WriteMon("Error", "Exception saving new device " & DeviceName(DV2) & ": " & ex.Message, "")
                    End Try

                    Try
                        ' Save the child devices
                        SaveConfigItem(DBSaveWhat.Devices, DV2, False, DV2.ref)
                    Catch ex As Exception
                        WriteMon("Error", "Exception saving device(new) " & DeviceName(DV2) & ": " & ex.Message, "")
                    End Try
                Else
                    Try
                        ' Save the child devices
                        SaveConfigItem(DBSaveWhat.Devices, DV2, False, DV2.ref)
                    Catch ex As Exception
                        WriteMon("Error", "Exception saving device " & DeviceName(DV2) & ": " & ex.Message, "")
                    End Try
                End If
            End If

            ' dv is saved even when a case swapped it for the Z-Wave parent. Errors from this save
            ' are ignored.
            Try
                ' Save the parent device
                SaveConfigItem(DBSaveWhat.Devices, dv, False, dv.ref)
            Catch ex As Exception
                ' Do nothing here
            End Try

            ' SetLocationsList runs only after the saves. It is skipped when METER exits early or
            ' when the outer handler catches an exception.
            SetLocationsList()

        Catch ex1 As Exception
            ' The outer handler logs the class and instance. Any save not yet reached when the
            ' exception occurred is skipped.
            WriteMon("Error", "Exception creating Z-Wave child device, Type=" & ccType.ToString & ", Inst=" & Instance.ToString & ": " & ex1.Message, "")
        End Try

    End Sub

End Module
