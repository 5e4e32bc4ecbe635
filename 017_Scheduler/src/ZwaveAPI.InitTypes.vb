' Connects to a Z-Wave interface and declares the enums and data classes the rest of the partial
' class uses. Init stores the port or IP address for the chosen interface type, starts the receive
' thread, then polls every 10 ms, first for PortInitStatus to become non-empty and then for
' Initialized. InitProc queries the controller, logs the version results and sets Initialized, so
' the two methods hand off through that shared flag. Three baud-rate helpers build short command
' buffers, send them through SendToZWInterface, and run only for one exact selected-interface
' string. Option Strict Off allows the late-bound state.PortInitStatus in InitProc and the
' implicit Byte conversions in the command buffers and HomeIDString.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports Zensys.ZWave.CommandClasses

Partial Public Class ZwaveAPI
    Inherits MarshalByRefObject


    ''' <summary>
    ''' Chooses which branch of Init stores the connection settings, and gives the value written to
    ''' gInterfaceType.
    ''' </summary>
    Enum ZwaveInterfaceType As Integer
        COMPORT_USB = 1
        BOCA_ETHERNET = 2
        USB_HID = 3
        ''' <summary>
        ''' Each alias has the same value as its original, so passing Com_USB to Init takes the
        ''' COMPORT_USB branch.
        ''' </summary>
        Com_USB = COMPORT_USB : Ethernet = BOCA_ETHERNET : COM_USB_HID = USB_HID ' the names the receive loop reads (ZwaveAPI.Receive)
    End Enum


    '' General
    
    ' Receive vars

    ' Transmit vars

    Enum controller_mode_values
        ''' <summary>
        ''' CONTROLLER_SECONDARY gets 2 by following 1, and a default field of this type holds 0,
        ''' which has no name here.
        ''' </summary>
        CONTROLLER_PRIMARY = 1
        CONTROLLER_SECONDARY
    End Enum

    ''' <summary>
    ''' Returns an empty string once the wait loops end, PortInitStatus when it is set to anything
    ''' other than "ok", or a timeout message when it stays empty for 10 seconds.
    ''' </summary>
    Public Function Init(port As Integer, ipaddress As String, InterfaceType As ZwaveInterfaceType) As String

        ' Queue.Synchronized returns a thread-safe wrapper around the same underlying queue
        ' object, so items already in TransmitQReal or FramesQReal stay there.
        TransmitQ = Queue.Synchronized(TransmitQReal) 'reset queue
        FramesQ = Queue.Synchronized(FramesQReal) 'reset queue

        ' Any other InterfaceType value matches no case, so gInterfaceType keeps whatever value it
        ' had before.
        Select Case InterfaceType
            Case ZwaveInterfaceType.BOCA_ETHERNET
                gEthernetPort = port
                gIPAddress = ipaddress
                gInterfaceType = ZwaveInterfaceType.BOCA_ETHERNET
            Case ZwaveInterfaceType.COMPORT_USB
                ComPort = port
                gInterfaceType = ZwaveInterfaceType.COMPORT_USB
            Case ZwaveInterfaceType.USB_HID
                ComPort = port  'usb doesn't need port num but have to put something in
                gInterfaceType = ZwaveInterfaceType.USB_HID
        End Select

        ' These teardown calls run before ExitReceiveThread is cleared and before the new receive
        ' thread is created.
        ShutDown_ZWaveAPI()
        Reset()

        ExitReceiveThread = False
        RThread = New System.Threading.Thread(AddressOf RThreadProc)
        RThread.CurrentCulture = HSCulture
        ' The thread name is built from the start time to ten-thousandths of a second plus
        ' gFriendlyName, or "main" when gFriendlyName is empty.
        RThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Z-Wave Receive " & IIf(String.IsNullOrEmpty(gFriendlyName), "main", gFriendlyName)
        RThread.Priority = ThreadPriority.AboveNormal
        ' The new thread is registered for thread logging only when ThreadLogging is on. It is
        ' started either way.
        If ThreadLogging Then AddSystemThread(RThread)
        RThread.Start()

        ' time_past is shared by both wait loops, so their combined wait is capped at 30000 ms and
        ' not 10000 plus 30000.
        Dim time_past As Integer
        Do
            Thread.Sleep(10)
            time_past += 10
            ' Steps of 10 from 0 reach 10000 exactly, so this equality test ends the loop after
            ' about 1000 ticks of 10 ms.
            If time_past = 10000 Then
                Exit Do
            End If
            ' Each tick calls ZWave_DoEvents, after the sleep and the timeout check.
            ZWave_DoEvents()
        Loop While PortInitStatus = ""
        ' Empty here means the first loop ran out its 10000 ms without PortInitStatus being set.
        If PortInitStatus = "" Then Return "Timeout looking for Z-Wave interface."
        ' "ok" is the only status that continues to the second wait. Any other text is returned to
        ' the caller unchanged.
        If PortInitStatus <> "ok" Then Return PortInitStatus

        ' The second loop continues from where the first stopped. For example, if PortInitStatus
        ' became "ok" at 2500 ms, this loop waits up to 27500 ms more for Initialized.
        Do
            Thread.Sleep(10)
            time_past += 10
            If time_past = 30000 Then
                Exit Do
            End If
            ZWave_DoEvents()
        Loop While Initialized = False

        ' Reached both when Initialized became True and when the 30000 ms cap ended the second
        ' loop.
        Return ""
    End Function

    ''' <summary>
    ''' Reads controller information, logs the interface version, node ID, Home ID and node count,
    ''' then issues the version queries. Every path through it ends by setting Initialized to True.
    ''' </summary>
    Private Sub InitProc(state As Object)
        ' Input to HS log
        WriteMon("Z-Wave", "Getting node information from controller...", "")

        If (gDebug And 64I) = 64I Then fDEBUG_ZW("-- GetControllerInfo called from Init")
        ' GetControllerInfo is tried a second time after wait(2) before it counts as a failure.
        If GetControllerInfo() = False Then
            wait(2)
            If (gDebug And 64I) = 64I Then fDEBUG_ZW("-- GetControllerInfo called from Init")
            If GetControllerInfo() = False Then
                ' The failure text is written through late binding on the state object.
                ' Initialized is still set to True so that a waiter on that flag stops.
                state.PortInitStatus = "init failed"
                Initialized = True
                Exit Sub
            End If
        End If
        If (gDebug And 64I) = 64I Then
        End If

        WriteMon("Z-Wave", "Z-Wave Serial API version: " & SerialAPIVersion.ToString, "")
        WriteMon("Z-Wave", "Z-Wave interface node ID: " & NodeID.ToString & ", Home ID: " & HomeID, "")
        WriteMon("Z-Wave", "Found " & NodeCount.ToString & " Z-Wave nodes in interface node ID " & NodeID.ToString, "")

        ' For example, version 1 gets this warning and also the unsupported-version error below,
        ' version 2 gets only this warning, and version 3 gets neither.
        If SerialAPIVersion > 0 And SerialAPIVersion < 3 Then
            WriteMon("Important", "======================================================================================================================================================================================================================", "")
            WriteMon(" Warning ", "Your Z-Wave computer interface is not compatible with some of the latest Z-Wave devices and BravoBex may not be able to adequately manage these devices. Please visit bravobex.com to upgrade to the latest interface.", "")
            WriteMon("Important", "======================================================================================================================================================================================================================", "")
        End If

        ' Are we on a old version API?
        If SerialAPIVersion < 2 Then
            ' Version 0 is reported as a failure to communicate, not as an unsupported version.
            If SerialAPIVersion = 0 Then
                WriteMon("Error", "Could not communicate with interface " & NodeID.ToString & " to get the version.", "")
            Else
                WriteMon("Error", "Serial API version is " & SerialAPIVersion.ToString & ", which is unsupported. Node ID " & NodeID.ToString, "")
            End If
        End If
        ' Only version 4 or higher triggers the capabilities query. Lower versions go straight to
        ' the pause and the version request.
        If SerialAPIVersion >= 4 Then
            ' Getting the chip supports were we are relaying on the version number.
            FUNC_ID_SERIAL_API_GET_CAPABILITIES()
        End If
        ' Get the other version strings. 
        Thread.Sleep(1000)
        FUNC_ID_ZW_GET_VERSION()
        ' Set after FUNC_ID_ZW_GET_VERSION returns.
        Initialized = True
        Return
    End Sub

    ''' <summary>
    ''' True only when ManufacID equals the four-character string "001E" exactly, with no trimming
    ''' or case folding.
    ''' </summary>
    Public Function IsZTroller() As Boolean
        If ManufacID = "001E" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsWDStick() As Boolean
        ' A Nothing value is replaced with an empty string in the shared field itself, so later
        ' reads of gSelectedZwaveInterface also see "".
        If gSelectedZwaveInterface Is Nothing Then gSelectedZwaveInterface = ""
        ' Both sides are trimmed and lower-cased, so case and surrounding spaces in the selected
        ' name do not affect the match.
        If gSelectedZwaveInterface.Trim.ToLower = "SmartStick or WDUSB-10".Trim.ToLower Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns False without sending unless gSelectedZwaveInterface matches the interface string
    ''' exactly. This test, unlike the one in IsWDStick, does not trim or lower-case. Returns True
    ''' only after the send succeeds and the soft reset is issued.
    ''' </summary>
    Friend Function ZTroller_Set_9600_Baud() As Boolean
        If gSelectedZwaveInterface <> "BravoBex Z-Troller Serial" Then
            If (gDebug And 64I) = 64I Then fDEBUG_ZW("Baud rate change not valid for your controller.")
            Return False
        End If

        Dim Buf() As Byte

        If (gDebug And 64I) = 64I Then fDEBUG_ZW("--------------> Sending Z-Troller 9600 Baud Command")
        ReDim Buf(3)
        Try
            ' The first byte equals the buffer length, 4. The 3-byte query in
            ' ZTroller_What_Is_Baud also starts with 3.
            Buf(0) = &H4
            Buf(1) = &H0
            Buf(2) = ZW_Constants.FUNC_ID.FUNC_ID_PROPRIETARY_5
            ' The last byte is the only one that differs from the 40K command, which sends 0 here.
            Buf(3) = &H1
            ' A False return and an exception both log the same message and return False, and
            ' neither path reaches the soft reset.
            If SendToZWInterface(Buf, Buf.Length, False, 0, True) = False Then
                If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR Sending 9600 message to Z-Troller")
                WriteMon("Error", "Could not set the Z-Troller to the low baud rate.", "")
                Return False
            End If

        Catch ex As Exception

            If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR Sending 9600 message to Z-Troller")
            WriteMon("Error", "Could not set the Z-Troller to the low baud rate.", "")
            Return False
        End Try

        ' The soft reset runs only after a successful send.
        FUNC_ID_SERIAL_API_SOFT_RESET()
        Return True
    End Function

    ''' <summary>
    ''' Sends the same 4-byte command as ZTroller_Set_9600_Baud with a last byte of 0. Being a Sub,
    ''' it gives the caller no success result, and failures show only in the log.
    ''' </summary>
    Friend Sub ZTroller_Set_40K_Baud()
        If gSelectedZwaveInterface <> "BravoBex Z-Troller Serial" Then
            If (gDebug And 64I) = 64I Then fDEBUG_ZW("Baud rate change not valid for your controller.")
            Exit Sub
        End If
        Dim Buf() As Byte
        If (gDebug And 64I) = 64I Then fDEBUG_ZW("--------------> Sending Z-Troller 40K Baud Command")
        WriteMon("Z-Wave", "Resetting Z-Troller to default baud rate.", "")
        ReDim Buf(3)
        Try
            Buf(0) = &H4
            Buf(1) = &H0
            Buf(2) = ZW_Constants.FUNC_ID.FUNC_ID_PROPRIETARY_5
            Buf(3) = &H0
            If SendToZWInterface(Buf, Buf.Length, False, 0, True) = False Then
                If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR Sending 40K message to Z-Troller")
                WriteMon("Error", "Could not set the Z-Troller to the high baud rate.", "")
                Exit Sub
            End If
        Catch ex As Exception
            If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR Sending 40K message to Z-Troller")
            WriteMon("Error", "Could not set the Z-Troller to the high baud rate.", "")
            Exit Sub
        End Try
        FUNC_ID_SERIAL_API_SOFT_RESET()
    End Sub

    ''' <summary>
    ''' Sends a 3-byte request with the third SendToZWInterface argument set to True, unlike the two
    ''' set commands. It does not read any reply itself and issues no soft reset.
    ''' </summary>
    Friend Function ZTroller_What_Is_Baud() As Boolean
        If gSelectedZwaveInterface <> "BravoBex Z-Troller Serial" Then
            If (gDebug And 64I) = 64I Then fDEBUG_ZW("Baud rate change not valid for your controller.")
            Return False
        End If

        Dim Buf() As Byte

        If (gDebug And 64I) = 64I Then fDEBUG_ZW("--------------> Getting Z-Troller Z-Wave Baud Setting")
        ReDim Buf(2)
        Try
            Buf(0) = &H3
            Buf(1) = &H0
            Buf(2) = ZW_Constants.FUNC_ID.FUNC_ID_PROPRIETARY_4
            If SendToZWInterface(Buf, Buf.Length, True, 0, True) = False Then
                If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR requesting Z-Troller baud information")
                WriteMon("Warning", "Could not get Z-Troller Z-Wave baud rate information.", "")
                Return False
            End If

        Catch ex As Exception

            If (gDebug And 64I) = 64I Then fDEBUG_ZW("ERROR requesting Z-Troller baud information")
            WriteMon("Warning", "Could not get Z-Troller Z-Wave baud rate information.", "")
            Return False
        End Try
        ' True means only that the request was sent without error.
        Return True
    End Function

    ''' <summary>
    ''' Holds one report's bytes with its node, function and time of creation.
    ''' </summary>
    Private Class ReportData
        Public ReportBuffer() As Byte
        ''' <summary>
        ''' Field initializers run before the constructor body, so every new instance ends up with
        ''' Now, and Date.MinValue never remains.
        ''' </summary>
        Public ReportTime As Date = Date.MinValue
        Public ReportNode As Integer
        Public ReportFunction As Integer
        Public Sub New()
            ReportTime = Now
        End Sub
    End Class


    ''' <summary>
    ''' The first six members take the values 0 to 5 in order, and each later line adds two aliases
    ''' that share one of those values.
    ''' </summary>
    Public Enum Enum_RemoveFailedNodeResult
        ZW_NODE_OK                        ''  The node function is working properly (No action taken).
        ZW_FAILED_NODE_REMOVED            ''  The failed node has been removed from the failed nodes list. 
        ZW_FAILED_NODE_NOT_REMOVED        ''  The failed node could not be removed, and was not in the failed nodes list or the network
        ZW_FAILED_NODE_REPLACE            ''  The failed node has not been removed due to that traffic was disabled. 
        ZW_FAILED_NODE_REPLACE_DONE       ''  The failed node has been replaced by a new node in the network. 
        ZW_FAILED_NODE_REPLACE_FAILED     ''  The failed node has not been replaced. 
        ' The names the remove-failed-node callers read (clsZwave.QueuedNetwork, Web_UI_Devices.CooperSwitchLinc):
        FAILED_NODE_NOT_REMOVED__COMM_ACK_RECEIVED_WAKEUP_OR_INCLUSION = ZW_NODE_OK : REMOVE_FAILED_NODE_FAILED_NODE_NOT_FOUND = ZW_NODE_OK
        FAILED_NODE_REMOVED = ZW_FAILED_NODE_REMOVED : REMOVE_FAILED_NODE_FAILED_NODE_REMOVED = ZW_FAILED_NODE_REMOVED
        FAILED_NODE_NOT_REMOVED__CONTROLLER_NOT_PRIMARY__NODE_NOT_FOUND = ZW_FAILED_NODE_NOT_REMOVED : REMOVE_FAILED_NODE_FAILED_NODE_NOT_REMOVED = ZW_FAILED_NODE_NOT_REMOVED
        ''' <summary>
        ''' For example, both names on this line equal ZW_FAILED_NODE_REPLACE, which is 3. A Select
        ''' Case on the value cannot tell them apart, and ToString on a duplicated value may return
        ''' any of the names that share it.
        ''' </summary>
        REPLACE_FAILED_NODE__NODE_READY_TO_BE_REPLACED = ZW_FAILED_NODE_REPLACE : REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_PENDING = ZW_FAILED_NODE_REPLACE
        REPLACE_FAILED_NODE__NEW_NODE_COMPLETED_TO_IN_CLUSION = ZW_FAILED_NODE_REPLACE_DONE : REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_DONE = ZW_FAILED_NODE_REPLACE_DONE
        REPLACE_FAILED_NODE__OLD_NODE_COMPLETED_FROM_EXCLUSION = ZW_FAILED_NODE_REPLACE_FAILED : REMOVE_FAILED_NODE_PROGRESS__RECEIVED_NODERMV_FAILED = ZW_FAILED_NODE_REPLACE_FAILED
    End Enum

    ''' <summary>
    ''' All values are explicit. 0 means the removal started, and 1 to 5 are the reasons it did not.
    ''' </summary>
    Public Enum Enum_RemoveFailedNodeStatus
        ZW_NOT_PRIMARY_CONTROLLER = 1       ''  The current controllers is not a primary controller and cannot remove a node that has failed.
        ZW_NO_CALLBACK_FUNCTION = 2         ''  The remove failed node command is being sent with no callback function
        ZW_FAILED_NODE_NOT_FOUND = 3        ''  The node ID of the failed node was not found.
        ZW_FAILED_NODE_REMOVE_PROCESS_BUSY = 4  ''  The controller is busy with removing a failed node. The Process is not yet done and a new remove failed node must not be initiated.
        ZW_FAILED_NODE_REMOVE_FAIL = 5
        ZW_FAILED_NODE_REMOVE_STARTED = 0   ''  The Process of removing the failed node has been started successfully and will run in the background until it is interrupted by the controller
    End Enum


    Public Enum reset_status_values
        NOT_RESET = 0
        RESET_COMPLETE
        RESET_CANCELED
        ''' <summary>
        ''' Implicit numbering continues from here, so RESET_APPROVED is -1, while RESET_COMPLETE
        ''' and RESET_CANCELED above are 1 and 2.
        ''' </summary>
        RESET_STARTING = -2
        RESET_APPROVED
        RESET_FAILED = 3
    End Enum

    ''' <summary>
    ''' Implicit values give REPLICATION_DONE 1, REPLICATION_LEARNED 2, REPLICATION_STARTED 7 and
    ''' REPLICATION_NOT_STARTED 8.
    ''' </summary>
    Public Enum replication_status_values
        REPLICATION_ERROR = 0
        REPLICATION_DONE
        REPLICATION_LEARNED
        REPLICATION_ABORT = 6
        REPLICATION_STARTED
        REPLICATION_NOT_STARTED
        ''' <summary>
        ''' Implicit values make REPLICATION_RCV_APP_INFO 91 and REPLICATION_APP_INFO_COMPLETE 92.
        ''' </summary>
        REPLICATION_SEND_APP_INFO = 90
        REPLICATION_RCV_APP_INFO
        REPLICATION_APP_INFO_COMPLETE
        REPLICATION_APP_INFO_ERROR = 99
    End Enum

    ''' <summary>
    ''' Single-bit values can be combined with Or. The combined members are sums of the single bits,
    ''' and the enum has no Flags attribute, so ToString of an unnamed combination prints a number.
    ''' </summary>
    Public Enum transmit_options_values
        TRANSMIT_NO_OPTIONS = 0
        ''' <summary>
        ''' Both spellings equal 1, so either name can be used.
        ''' </summary>
        TRANSMT_OPTION_ACK = 1
        TRANSMIT_OPTION_ACK = 1
        TRANSMIT_OPTION_LOW_POWER = 2
        TRANSMIT_OPTION_AUTO_ROUTE = 4
        TRANSMIT_OPTION_FORCE_ROUTE = 8
        ''' <summary>
        ''' 5 is ACK (1) plus AUTO_ROUTE (4), and BRAVOBEX_OPTION_ROUTE_ACK below has the same
        ''' value.
        ''' </summary>
        DEFAULT_OPTION_ROUTE_ACK = 5
        BRAVOBEX_OPTION_ROUTE_ACK = 5
        ''' <summary>
        ''' 37 is ACK (1) plus AUTO_ROUTE (4) plus EXPLORE (32).
        ''' </summary>
        BRAVOBEX_OPTION_ROUTE_ACK_EXPLORE = 37
        TRANSMIT_OPTION_NO_ROUTE = 16
        TRANSMIT_OPTION_EXPLORE = 32
        ''' <summary>
        ''' 19 is ACK (1) plus LOW_POWER (2) plus NO_ROUTE (16).
        ''' </summary>
        DEFAULT_OPTION_REPLICATION = 19
        BRAVOBEX_OPTION_REPLICATION = 19
    End Enum

    ''' <summary>
    ''' Pairs a byte buffer with a separate count.
    ''' </summary>
    Private Class transmitq_item
        Public buf() As Byte
        Public count As Integer
    End Class

    '' Node information definitions.
    Public Structure Node_Data
        ''' <summary>
        ''' Node_Data is a value type, but a6_Classes is an array reference, so a copy of the
        ''' structure shares the same array. Reading an element of a List(Of Node_Data) returns a
        ''' copy, so field changes have to be written back as a whole element.
        ''' </summary>
        Public a00_NodeID As Byte
        Public a0_Capability As Byte
        Public a1_Security As Byte
        Public a2_Reserved As Byte
        Public a3_nodetype_Basic As Byte
        Public a4_nodetype_Generic As Byte
        Public a5_nodetype_Specific As Byte
        Public a6_Classes() As Byte
    End Structure

    Friend Class Scene_Device_Member
        Public NodeID As Integer
        Public SceneID As Integer
        Public RampRate As Integer
        Public Level As Integer
        Public Delay As Integer
        Public SceneCapable As Boolean
    End Class

    Public Enum ZW_Therm_Modes
        Off = 0
        Heat = 1
        Cool = 2
        Auto = 3
        Aux_Emerg = 4
        mResume = 5
        FanOnly = 6
        Furnace = 7
        DryAir = 8
        MoistAir = 9
        AutoChange = 10
        EnergySaveHeat = 11
        EnergySaveCool = 12
        Away = 13
    End Enum

    Public Enum ZW_Therm_Fan_Modes
        Auto = 0
        OnLow = 1
        AutoHigh = 2
        OnHigh = 3
        Not_Selected = 15
    End Enum

    Public Enum ZW_Therm_Mode_Operating
        Idle = 0
        Heating = 1
        Cooling = 2
        FanOnly = 3
        PendingHeat = 4
        PendingCool = 5
        VentEcon = 6
    End Enum

    Public Enum ZW_Therm_Fan_Operating
        Idle = 0
        RunningLow = 1
        RunningHigh = 2
    End Enum

    Public Enum ZW_Therm_Setpoint_Type
        Heating1 = 1
        Cooling1 = 2
        Furnace = 7
        DryAir = 8
        MoistAir = 9
        AutoChange = 10
    End Enum

    Public Enum ZW_Therm_Scale
        Celsius = 0
        Fahrenheit = 1
        ''' <summary>
        ''' C and F equal Celsius and Fahrenheit, 0 and 1, so a stored scale matches either name.
        ''' </summary>
        C = Celsius : F = Fahrenheit ' the names clsZwave.CooperThermostat reads
    End Enum

    Public Class CThermInfo
        Public TableIndex As Byte
        Public DeviceIndex As Byte
        Public Flags As Byte
        Public ThermModeSupport As Integer
        Public SetpointModeSupport As Integer
        Public FanModeSupport As Integer
    End Class

    Public Class CDeviceInfo
        Public Device_UI_Index As Integer
        Public Node_ID As Integer
        ''' <summary>
        ''' Name(15) declares upper bound 15, so each instance gets its own fixed 16-byte array. The
        ''' same holds for the Name fields of CEventInfo and CSceneInfo.
        ''' </summary>
        Public Name(15) As Byte
        Public Basic_Type As Integer
        Public Generic_Type As Integer
        Public Specific_Type As Integer
        Public Control_Command_Class As Integer
        Public Flags_MSB As Integer
        Public Flags_LSB As Integer
        Public Away_Time_On_Interval_1 As Integer
        Public Away_Time_On_Interval_2 As Integer
        Public Away_Time_On_Interval_3 As Integer
        Public Away_Time_On_Interval_4 As Integer
        Public Location_Index As Integer
    End Class

    Public Class CEventInfo
        Public Event_UI_Index As Integer
        Public Scene_UI_Index As Integer
        Public Event_Time_MSB As Integer
        Public Event_Time_LSB As Integer
        Public Day As Integer
        Public Type As Integer
        Public Active As Integer
        Public Name(15) As Byte
    End Class

    Public Class CSceneInfo
        Public Scene_UI_Index As Integer
        Public Scene_ID As Integer
        Public Scene_Flags As Integer
        Public Name(15) As Byte
    End Class

    Public Class CSceneDevice
        Public Scene_UI_Index As Integer
        Public Device_UI_Index As Integer
        Public Device_Value As Integer
        Public Therm_Fan_Mode As Byte
        Public Therm_Mode As Byte
        Public Therm_Size As Byte
        ''' <summary>
        ''' A new instance holds 0 here, which is Celsius, until it is set.
        ''' </summary>
        Public Therm_Scale As ZW_Therm_Scale
        Public Therm_Precision As Byte
        Public Therm_Setpoint As Integer
    End Class

    Public Enum CooperReplication_VersionEnum
        ''' <summary>
        ''' z0_Unknown is 0, so it is the value of any field of this type that has not been set.
        ''' </summary>
        z0_Unknown = 0
        z_1_1_2_or_Less = 1
        z_1_1_3_or_More = 2
    End Enum

    Public Enum Cooper_Remote_FrameType
        ''' <summary>
        ''' The members after m01_Device take the values 2 to 8 in order.
        ''' </summary>
        m01_Device = 1
        m02_Event
        m03_Scene
        m04_Scene_Device
        m05_Location_Thermostat_Query
        m06_Receiver_Reset
        m07_Location_Name
        m08_Thermostat
    End Enum

    ''' <summary>
    ''' Only GenericType and Exists notify Parent through UpdateNodeListCount. Changes to the public
    ''' fields do not.
    ''' </summary>
    Public Class NodeInfo
        Private mvarExists As Boolean
        Public Capability As Integer
        Public Security As Integer
        Public Reserved As Integer
        Public BasicType As ZW_Constants.ZW_BASIC_DEVICE_CLASS
        Private mvarGenericType As ZW_Constants.ZW_GENERIC_DEVICE_CLASS
        Public SpecificType As ZW_Constants.ZW_SPECIFIC_DEVICE_CLASS
        Public HaveClassInfo As Boolean
        Public HaveSecureClassInfo As Boolean
        Public ClassesSupported() As Types
        Public ClassesControlled() As Types
        Public ClassesSupportedSecure() As Types
        Public RemoteInterface As Integer
        Public IgnorantNonListener As Boolean
        Public LevelChangeStart As Date
        Public LevelChangeDecrease As Boolean
        Public LevelChangeStartLevel As Integer
        ''' <summary>
        ''' Starts at 1 for every new node instead of 0.
        ''' </summary>
        Public SimpleAVSeqNumber As Byte = 1
        Friend Parent As ZwaveAPI
        Public Property GenericType() As ZW_Constants.ZW_GENERIC_DEVICE_CLASS
            Get
                GenericType = mvarGenericType
            End Get
            Set(ByVal Value As ZW_Constants.ZW_GENERIC_DEVICE_CLASS)
                mvarGenericType = Value
                ' Every assignment triggers UpdateNodeListCount, even when the value is unchanged.
                ' Nothing happens while Parent is Nothing.
                If Not Parent Is Nothing Then Parent.UpdateNodeListCount()
            End Set
        End Property
        Public Property Exists() As Boolean
            Get
                Exists = mvarExists
            End Get
            Set(ByVal Value As Boolean)
                mvarExists = Value
                If Not Parent Is Nothing Then Parent.UpdateNodeListCount()
            End Set
        End Property
        ''' <summary>
        ''' Rent is passed ByRef but is only copied into Parent, so the caller's variable is never
        ''' rebound.
        ''' </summary>
        Public Sub New(ByRef Rent As ZwaveAPI)
            MyBase.New()
            Parent = Rent
        End Sub
    End Class

    Friend Class clsControllerData
        ''' <summary>
        ''' New Byte(3) gives four bytes, indexes 0 to 3, the four slots HomeIDString fills.
        ''' </summary>
        Public HomeID() As Byte = New Byte(3) {}
        Public NodeID As Byte
        Public Nodes As List(Of Node_Data) = New List(Of Node_Data)
        Public Sub New()
            If Nodes Is Nothing Then Nodes = New List(Of Node_Data)
        End Sub
        ''' <summary>
        ''' Write-only. It parses an 8-character string as four 2-character pieces into HomeID, and
        ''' there is no getter to read the text back.
        ''' </summary>
        Public WriteOnly Property HomeIDString() As String
            Set(ByVal value As String)
                Dim temp As String
                Dim lExcep As Exception
                Try
                    ' An empty, Nothing or non-8-character value returns without changing HomeID.
                    If String.IsNullOrEmpty(value) Then Exit Property
                    If value.Length <> 8 Then Exit Property

                    ' Mid is 1-based, so the starts 1, 3, 5 and 7 take characters 1-2, 3-4, 5-6
                    ' and 7-8. HomeID(0) gets the first pair.
                    temp = Mid(value, 1, 2)
                    HomeID(0) = HexToDec(temp)
                    temp = Mid(value, 3, 2)
                    HomeID(1) = HexToDec(temp)
                    temp = Mid(value, 5, 2)
                    HomeID(2) = HexToDec(temp)
                    temp = Mid(value, 7, 2)
                    HomeID(3) = HexToDec(temp)
                Catch lExcep
                    ' When a conversion throws, bytes already written keep their new values, the
                    ' rest keep their old ones, and the raw value is logged.
                    WriteMon("Error", "Exception with HomeIDString of Controller_Data, value=" & value & " : " & lExcep.Message, "")
                End Try
            End Set
        End Property
    End Class


    ''' <summary>
    ''' A field of this type that has not been set holds 0, which is Failure and not Unset.
    ''' </summary>
    Friend Enum Enum_SendData_Status As Integer
        Success = 1
        Failure = 0
        Unset = 99
    End Enum

End Class
