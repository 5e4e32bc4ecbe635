' Holds the state of the Z-Wave side of the scheduler and brings its interfaces up. The
' constructor wraps each private queue in a thread-safe Queue.Synchronized view, which the rest of
' the class reaches through the matching public or Friend field. Alongside these queues sit
' per-node poll arrays, worker threads, events and wait timeouts. Init reads the chosen interface
' and the timeout settings, then builds and opens the primary ZwaveAPI over USB, COM port or
' Ethernet, and on success runs InitInterface and Populate_ZWave_Classes. When the primary is up,
' Init may start the shared security API and copies each Z-Wave device's secure class list into
' the node table; it then opens any remote interfaces and finally syncs polling and nodes.
<Serializable()> _
Partial Public Class clsZwave
    Inherits MarshalByRefObject

#Region "Public Variables"
#Region "Zwave Interface"
    Public ZWC As New ZWave_Company.ZW_Company
    ''' <summary>
    ''' Wrapper over zwWakeUpQ_real built in the constructor; every enqueue and dequeue must go
    ''' through this field, because the bare Queue behind it does no locking, and the field stays
    ''' Nothing until New has run.
    ''' </summary>
    Public zwWakeUpQ As Queue
    Private zwWakeUpQ_real As New Queue
    Public zwWakeUp_Start As Date = Nothing 'Date.MinValue
    Public zwWakeUp_OK As Boolean = False
    ''' <summary>
    ''' The per-node arrays are declared with upper bound MAX_NODES + 1, so with MAX_NODES at 232
    ''' they hold indices 0 through 233 and a node ID can index them directly.
    ''' </summary>
    Private zwPollQ(MAX_NODES + 1) As Boolean
    Private zwPollTrans(MAX_NODES + 1) As DateTime
    Friend zwPollReceive(MAX_NODES + 1) As DateTime
    Friend zwCmdQ As Queue
    Private zwCmdQ_real As New Queue
    Friend zwStatPollQ As Queue
    Private zwStatPoll_Real As New Queue
    Private zwCooperIndicatorQ As Queue
    Private zwCooperIndicatorQ_Real As New Queue
    Private Const MAX_ZWAVE_COMMANDS_TO_QUEUE As Integer = 200
    Public gOurNodeID As Integer
    Public ExecThread As System.Threading.Thread
    Public PollThread As System.Threading.Thread
    ''' <summary>
    ''' Created unsignaled; each Set releases a single waiting thread, after which the event resets
    ''' itself.
    ''' </summary>
    Public PollThread_AREV As New System.Threading.AutoResetEvent(False)
    Public ZHealthThread As System.Threading.Thread
    Public zwave1 As ZwaveAPI
    Public SyncNodesStatus As String = ""
    Public LastTransfer As transfer_modes
    Public IgnoreHAIL(MAX_NODES + 1) As Boolean

    ''' <summary>
    ''' Shared, so one security API serves every instance; Init creates it only when the primary
    ''' interface came up reporting a serial API version above 2.
    ''' </summary>
    Public Shared gZWSecurity As Scheduler.ZWSecurity.ZWaveSecurityAPI
    Private AREV_NodeChangeEvent As New System.Threading.AutoResetEvent(False)
    Private NodeChangeEvent_Queue As New System.Collections.Queue
    Private NodeChangeEvent_Thread As System.Threading.Thread


#End Region
#End Region
#Region "Constants"
    ''' <summary>
    ''' Used above as the bound of the per-node arrays; constants are resolved at compile time, so
    ''' declaring it after them is allowed.
    ''' </summary>
    Const MAX_NODES As Integer = 232
    Const MAX_GROUPS As Integer = 6
#End Region
    Private Const SWITCHED_ON As Integer = &HFF
    Private Const SWITCHED_ON_FULL As Integer = &H63
    Private Const SWITCHED_OFF As Integer = 0
    Private Const TRANSMIT_COMPLETE_OK As Integer = 0
    Private Const TRANSMIT_COMPLETE_NO_ACK As Integer = 1
    Private Const TRANSMIT_COMPLETE_FAIL As Integer = 2
    Private Const TRANSMIT_TIMEOUT As Integer = 3
    Public Const DEFAULT_SEND_OPTIONS As Long = 5

    Public gNodesAddedCount As Integer
    Private gPollTimerStart As DateTime
    Public gLimitedDevices As Boolean
    Public PollingSuspended As Boolean
    Private gWaitingForResponse As Boolean
    Friend SyncingNodes As Boolean
    Public RestartingZWI As Boolean = False
    Public Optimizing As Boolean = False
    Public Replicating As Boolean = False


    ''' <summary>
    ''' These are only defaults: Init replaces all four from the Z-Wave config settings and passes
    ''' these values as the fallbacks.
    ''' </summary>
    Friend Protocol_Wait As Integer = 6000
    Friend Protocol_Wait_Secure As Integer = 8000
    Friend Response_Wait As Integer = 6000
    Friend Response_Wait_Secure As Integer = 10000

    Public gCurrentOperation As Integer

    Private ZHStatLong(255) As ZHealthStat  'This is a full time array that holds the complete topology for Zwave

    Private PollIndex As Integer

#Region "Set Lights To Level On RPIs"
    ''' <summary>
    ''' Created unsignaled; unlike the auto-reset events, it stays signaled after Set until Reset is
    ''' called.
    ''' </summary>
    Dim Set_New_Level_MRE As New Threading.ManualResetEvent(False)
    ' For cooper, setting via the thread did not work reliably for a sequence
    ' of commands, but fortunately, using the thread is necessary for x10
    Dim Set_New_Level_Thread As System.Threading.Thread
    Private SetLevelQ_real As New Queue
    Private SetLevelQ As Queue
    ''' <summary>
    ''' An upper bound of 255 gives 256 slots, enough for any byte-sized node ID.
    ''' </summary>
    Private GetAllLevels_Check(255) As DateTime
#End Region
#Region "Zigbee Scene Poll Thread"
    Private SSNR_Queue As New Queue
    Private SSNR_Thread As Threading.Thread
    Private SSNR_AutoResetEvent As New Threading.AutoResetEvent(False)
#End Region



    Private LastSceneSet As Integer
    Private LastSceneLevel As Integer

    Public RediscoverStatus As Integer

    Friend Optimize_All_Nodes_State As StateObject = Nothing
    ''' <summary>
    ''' Shared across instances, with the same 0 to 233 index range as the other per-node arrays.
    ''' </summary>
    Friend Shared zwNonListenerFail(MAX_NODES + 1) As DateTime


    Public Sub New()
        ' Each Synchronized call returns a locking wrapper around the private queue, and that
        ' wrapper is stored in the field other code uses; any thread that touches these fields
        ' must therefore start after the constructor has run, or it will find them Nothing.
        zwCmdQ = Queue.Synchronized(zwCmdQ_real)            ' thread safe queue
        zwStatPollQ = Queue.Synchronized(zwStatPoll_Real)
        zwWakeUpQ = Queue.Synchronized(zwWakeUpQ_real)
        SetLevelQ = Queue.Synchronized(SetLevelQ_real)           ' thread safe queue
        zwCooperIndicatorQ = Queue.Synchronized(zwCooperIndicatorQ_Real)
        If ZWC Is Nothing Then ZWC = New ZWave_Company.ZW_Company
    End Sub
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing 'Tell the .NET CLR that the object lives forever; until we stop it
    End Function

    ''' <summary>
    ''' Returns at once when the interface is Nothing or not yet initialized, so Init can call it
    ''' even after a failed open. An exception while building the interface's display name goes to
    ''' the monitor and, when bit 64 of gDebug is set, to the Z-Wave debug log.
    ''' </summary>
    Friend Sub Check_Set_ZTroller_Baud(ByRef ZWAPI As ZwaveAPI)
        If ZWAPI Is Nothing Then Exit Sub
        If ZWAPI.Initialized = False Then Exit Sub
        Dim szFriendlyName As String = ""
        Try
            If String.IsNullOrEmpty(ZWAPI.gFriendlyName) Then
                szFriendlyName = "Interface at Node " & ZWAPI.NodeID.ToString
            Else
                szFriendlyName = ZWAPI.gFriendlyName.Trim & " (Node: " & ZWAPI.NodeID.ToString & ")"
            End If
        Catch ex As Exception
            WriteMon("Z-Wave", "Error changing Z-Troller rate: " & ex.Message, "")
            If (gDebug And 64) = 64 Then
                fDEBUG_ZW("Failed to change Z-Troller baud rate due to exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Always returns an empty string, so callers learn of failure only from gZwaveInitialized and
    ''' the monitor log. Init itself only ever sets gZwaveInitialized to False, so the True checks
    ''' further down rely on something called on the success path having set it. When JustPrimary is
    ''' True, the interfaces in gZwaveRemoteCol are left alone.
    ''' </summary>
    Public Function Init(ByVal JustPrimary As Boolean) As String
        Dim ErrorStr As String = ""


        If String.IsNullOrEmpty(gSelectedZwaveInterface) Then Load_ZWave_Interface_Settings() ' unset: the interface from the settings ("None" when there is none)
        ' "None" means no interface: Z-Wave is marked uninitialized and Init returns before it
        ' reads timeouts, logs the banner or opens any remote interface.
        If gSelectedZwaveInterface = "None" Then
            gZwaveInitialized = False
            Return ""
        End If

        ' Val reads the leading number of the setting and yields 0 when there is none, so "7000"
        ' gives 7000, "7000x" also gives 7000, and "abc" gives 0 rather than an error; the current
        ' value is used when the setting is absent.
        Protocol_Wait = CInt(Val(GetConfigSetting("AutoHome", "Z-Wave", "Protocol_Wait", Protocol_Wait.ToString)))
        Protocol_Wait_Secure = CInt(Val(GetConfigSetting("AutoHome", "Z-Wave", "Protocol_Wait_Secure", Protocol_Wait_Secure.ToString)))
        Response_Wait = CInt(Val(GetConfigSetting("AutoHome", "Z-Wave", "Response_Wait", Response_Wait.ToString)))
        Response_Wait_Secure = CInt(Val(GetConfigSetting("AutoHome", "Z-Wave", "Response_Wait_Secure", Response_Wait_Secure.ToString)))

        WriteMon("Z-Wave", " :- :- :- :- :- :- :- :- Initializing Z-Wave Interface -: -: -: -: -: -: -: -:", "")

        ' A name that matches no Case opens nothing and leaves gZwaveInitialized as it was, so the
        ' checks below act on its earlier value.
        Select Case gSelectedZwaveInterface
            Case "SmartStick or WDUSB-10"
                WriteMon("Z-Wave", "Initializing Z-Wave Interface on USB", "")
                Try
                    zwave1 = New ZwaveAPI
                    zwave1.ZWaveInterfaceName = gSelectedZwaveInterface
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(New) Initializing Z-Wave on USB: " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try
                ' An exception here returns at once, while a returned error string falls through
                ' to the single retry below.
                Try
                    ErrorStr = zwave1.Init(0, "", ZwaveAPI.ZwaveInterfaceType.USB_HID)
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(Init) Initializing Z-Wave on USB: " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try

                If ErrorStr = "" Then
                    InitInterface()
                    Populate_ZWave_Classes()
                Else
                    WriteMon("Z-Wave Error", "(Init/Sync) Initializing Z-Wave Interface: " & ErrorStr, "")
                    WriteMon("Startup", "Initializing Z-Wave Interface on USB - 2nd Attempt", "")
                    ' Only this USB HID case gets a retry, and only one; a second error string
                    ' marks Z-Wave as not initialized.
                    Try
                        'USB is a one shot situation, we cannot really test it, so just assume it is going to work and if not we will know later
                        ErrorStr = zwave1.Init(0, "", ZwaveAPI.ZwaveInterfaceType.USB_HID)
                    Catch ex As Exception
                        WriteMon("Z-Wave Error", "(Init-2) Initializing Z-Wave on USB: " & ex.Message, "")
                        gZwaveInitialized = False
                        Return ""
                    End Try
                    If ErrorStr = "" Then
                        InitInterface()
                        Populate_ZWave_Classes()
                    Else
                        gZwaveInitialized = False
                        WriteMon("Z-Wave Error", "(Init/Sync) Initializing Z-Wave Interface: " & ErrorStr, "")
                    End If
                End If
                'COM port
            Case "BravoBex USB ZU0100-001", "Aspire RF USB Controller"
                WriteMon("Z-Wave", "Initializing Z-Wave Interface on USB", "")
                Try
                    zwave1 = New ZwaveAPI
                    zwave1.ZWaveInterfaceName = gSelectedZwaveInterface
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(New) Initializing Z-Wave on USB: " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try

                Try
                    ErrorStr = zwave1.Init(0, "", ZwaveAPI.ZwaveInterfaceType.COMPORT_USB) 'change to USB com port
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(Init) Initializing Z-Wave on USB: " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try

                ' Unlike the HID stick, these USB controllers get no second attempt; an error
                ' string goes straight to the failure branch.
                If ErrorStr = "" Then
                    InitInterface()
                    Populate_ZWave_Classes()
                Else
                    gZwaveInitialized = False
                    WriteMon("Z-WaveError", "(Init/Sync) Initializing Z-Wave Interface: " & ErrorStr, "")
                End If
            Case "COM Port", "BravoBex Z-Troller Serial", "HomePro ZCU201 on COM Port", "Aeon Labs USB Stick", _
                "Intermatic HA22 USB Stick", "TrickleStar USB Stick", "ACT HomePro ZCS Series", "Cooper Aspire RF232"
                WriteMon("Z-Wave", "Initializing Z-Wave Interface on COM port: " & gZwaveComPort & " at 115K baud.", "")
                Try
                    ' Only this branch shuts an existing zwave1 down before building a new one;
                    ' the other branches simply replace the reference.
                    If Not (zwave1 Is Nothing) Then
                        zwave1.ShutDown_ZWaveAPI()
                    End If

                    zwave1 = New ZwaveAPI
                    zwave1.ZWaveInterfaceName = gSelectedZwaveInterface
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(New) Initializing Z-Wave on COM port: " & gZwaveComPort & ", " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try
                ' An exception from Init does not return here: its message becomes ErrorStr, so
                ' the Z-Troller check still runs and the failure branch below logs the problem a
                ' second time.
                Try
                    ErrorStr = zwave1.Init(gZwaveComPort, "", ZwaveAPI.ZwaveInterfaceType.COMPORT_USB)
                Catch ex As Exception
                    gZwaveInitialized = False
                    WriteMon("Z-Wave Error", "(Init) Initializing Z-Wave on COM port: " & gZwaveComPort & ", " & ex.Message, "")
                    ErrorStr = ex.Message
                End Try
                ' Runs even when Init failed, which Check_Set_ZTroller_Baud tolerates by returning
                ' when the interface is not initialized.
                Try
                    If gSelectedZwaveInterface = "BravoBex Z-Troller Serial" Then
                        Check_Set_ZTroller_Baud(zwave1)
                    End If
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "Exception managing Z-Troller data rate settings: " & ex.Message, "")
                End Try
                If ErrorStr = "" Then
                    InitInterface()
                    Populate_ZWave_Classes()
                Else
                    gZwaveInitialized = False
                    WriteMon("Z-Wave Error", "(Init/Sync) Initializing Z-Wave Interface: " & ErrorStr, "")
                End If

            Case "Ethernet"
                WriteMon("Z-Wave", "Initializing Z-Wave Interface on Ethernet port: " & gZwaveEthernetPort & " IP Address: " & gZwaveIPAddress, "")
                Try
                    zwave1 = New ZwaveAPI
                    zwave1.ZWaveInterfaceName = gSelectedZwaveInterface
                Catch ex As Exception
                    WriteMon("Z-Wave Error", "(New) Initializing Z-Wave on Ethernet: " & ex.Message, "")
                    gZwaveInitialized = False
                    Return ""
                End Try
                ' As in the COM port case, an exception becomes ErrorStr and is handled by the
                ' failure branch instead of returning early.
                Try
                    ErrorStr = zwave1.Init(gZwaveEthernetPort, gZwaveIPAddress, ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET)
                Catch ex As Exception
                    gZwaveInitialized = False
                    WriteMon("Z-Wave Error", "(Init/Sync) Initializing Z-Wave on Ethernet: " & ex.Message, "")
                    ErrorStr = ex.Message
                End Try
                If ErrorStr = "" Then
                    InitInterface()
                    Populate_ZWave_Classes()
                Else
                    gZwaveInitialized = False
                    WriteMon("Z-Wave Error", "(Init/Sync) Initializing Z-Wave Interface on Ethernet: " & ErrorStr, "")
                End If
        End Select

        ' Security setup and the loading of secure class lists happen only for an initialized
        ' primary interface.
        If gZwaveInitialized = True Then
            ' A version of 1 or 2 leaves security unstarted, and a version of 0 or below matches
            ' neither branch, so security is tried only from version 3 upward; for example,
            ' version 4 with an unknown library still attempts it.
            If (zwave1.SerialAPIVersion > 0) And (zwave1.SerialAPIVersion < 3) Then 'We haven't got the Serial API version yet, we get it with the SerialAPIGetCaps Command

            ElseIf zwave1.SerialAPIVersion > 2 Then
                ' A failure to create the API is caught and logged as warnings, leaving
                ' gZWSecurity as it was, so the interface still counts as initialized even without
                ' security.
                If String.IsNullOrEmpty(zwave1.ZWLibrary) Then 'if we can not determine the Zlib lets start security
                    Try
                        gZWSecurity = New ZWSecurity.ZWaveSecurityAPI
                    Catch ex As Exception
                        WriteMon("Z-Wave Warning", "Z-Wave Security failed Init: " & ex.Message, "")
                        WriteMon("Z-Wave Warning", "Your Z-Wave interface library version could not be determined so BravoBex attempted to initialize security services for communication with nodes using the secure command class, but was unsuccessful.  Communication with devices using secure command classes will not be successful.", "")
                    End Try
                Else
                    ' With a known library, security starts only when
                    ' Translate_ZW_Lib_For_Security approves it; otherwise nothing is logged and
                    ' gZWSecurity is left untouched.
                    If ZwaveAPI.Translate_ZW_Lib_For_Security(zwave1.ZWLibrary) = True Then
                        Try
                            gZWSecurity = New ZWSecurity.ZWaveSecurityAPI
                            WriteMon("Z-Wave", "Z-Wave services for communications to nodes utilizing the SECURITY COMMAND CLASS were successfully started.", "")
                        Catch ex As Exception
                            WriteMon("Z-Wave Warning", "Z-Wave Security failed Init: " & ex.Message, "")
                            WriteMon("Z-Wave Warning", "Initialization of security services failed - you will not be able to communicate with Z-Wave nodes that use secure communications.", "")
                        End Try
                    End If
                End If
            End If

            Try
                ' Walks every device in the device list. A device's secure classes are copied only
                ' when its misc flags include the ZWAVE bit, its node ID passes ValidNode and its
                ' ZWave_Class_Array_Secure is non-empty, so a device with an empty array leaves
                ' that node's existing secure info as it was. Any exception ends the walk with one
                ' warning, and nodes already filled in keep their data.
                Dim DEnum As clsDeviceEnumeration = DV_Request(Global_Enums.DeviceList_Request.Get_Enumerator, "")
                Dim dv As Scheduler.Classes.DeviceClass = Nothing
                If Not DEnum Is Nothing Then
                    Do While Not DEnum.Finished
                        dv = DEnum.GetNext
                        If Not dv Is Nothing Then
                            If (dv.misc And dvMISC.ZWAVE) <> 0 Then
                                If ZW_Constants.ValidNode(dv.zwave_nodeid) Then
                                    If Not dv.ZWave_Class_Array_Secure Is Nothing Then
                                        If dv.ZWave_Class_Array_Secure.Length > 0 Then
                                            ' Written through the global gZwave instance rather
                                            ' than this object's zwave1, with HaveSecureClassInfo
                                            ' raised alongside it.
                                            gZwave.zwave1.ZWNodes(dv.zwave_nodeid).ClassesSupportedSecure = dv.ZWave_Class_Array_Secure
                                            gZwave.zwave1.ZWNodes(dv.zwave_nodeid).HaveSecureClassInfo = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                End If

            Catch ex As Exception
                WriteMon("Z-Wave", "Warning: Could not successfully load security class information from the devices.  Security operations MAY NOT succeed.", "")
            End Try
        End If
        WriteMon("Z-Wave", " -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- --", "")
        ' Remotes are opened whether or not the primary came up. Each one sits in its own Try, so
        ' a failing remote is logged and the loop moves on to the next, and a remote whose type
        ' matches no Case gets only the banner lines.
        If Not JustPrimary Then
            For Each RemoteInterface As ZwaveAPI In gZwaveRemoteCol
                If Not RemoteInterface Is Nothing Then
                    WriteMon("Z-Wave", " :- :- :- :- :- :- :- :- Initializing Remote Z-Wave Interface -: -: -: -: -: -: -: -:", "")
                    Try
                        Select Case RemoteInterface.gSelectedRemoteZwaveInterface
                            Case "BravoBex USB ZU0100-001"
                                WriteMon("Z-Wave", "Initializing remote Z-Wave interface " & RemoteInterface.gRemoteIFID.ToString & " (" & RemoteInterface.gFriendlyName & ") on USB...", "")
                                ' The remote USB case passes the remote's IP address as the second
                                ' Init argument, whereas the primary USB cases pass an empty
                                ' string.
                                ErrorStr = RemoteInterface.Init(0, RemoteInterface.gIPAddress, ZwaveAPI.ZwaveInterfaceType.COMPORT_USB) 'change to USB com port
                                ' The interface name is set only after Init returns, whereas the
                                ' primary branches set it before calling Init.
                                RemoteInterface.ZWaveInterfaceName = RemoteInterface.gSelectedRemoteZwaveInterface
                                If Not ErrorStr = "" Then
                                    WriteMon("Error", "(Remote Init) Initializing Z-Wave on USB: " & ErrorStr, "")
                                Else
                                    Populate_ZWave_Classes()
                                End If
                                'COM port
                            Case "COM Port", "BravoBex Z-Troller Serial", "HomePro ZCU201 on COM Port", "Aeon Labs USB Stick", _
                                "Intermatic HA22 USB Stick", "TrickleStar USB Stick", "ACT HomePro ZCS Series", "Cooper Aspire RF232"
                                WriteMon("Z-Wave", "Initializing remote Z-Wave interface " & RemoteInterface.gRemoteIFID.ToString & " (" & RemoteInterface.gFriendlyName & ") on COM port " & RemoteInterface.gCOMPort.ToString, "")
                                ErrorStr = RemoteInterface.Init(RemoteInterface.gCOMPort, "", ZwaveAPI.ZwaveInterfaceType.COMPORT_USB)
                                RemoteInterface.ZWaveInterfaceName = RemoteInterface.gSelectedRemoteZwaveInterface
                                If Not ErrorStr = "" Then
                                    WriteMon("Error", "(Remote Init) Initializing Z-Wave on COM port: " & RemoteInterface.gCOMPort.ToString & ", " & ErrorStr, "")
                                Else
                                    Try
                                        If RemoteInterface.gSelectedRemoteZwaveInterface = "BravoBex Z-Troller Serial" Then
                                            ' On remotes, the Z-Troller check runs only after a
                                            ' successful Init.
                                            Check_Set_ZTroller_Baud(RemoteInterface)
                                        End If
                                    Catch ex As Exception
                                        WriteMon("Z-Wave Error", "Exception managing Z-Troller data rate settings: " & ex.Message, "")
                                    End Try
                                    Populate_ZWave_Classes()
                                End If
                            Case "Ethernet"
                                WriteMon("Z-Wave", "Initializing remote Z-Wave interface " & RemoteInterface.gRemoteIFID.ToString & " (" & RemoteInterface.gFriendlyName & ") on Ethernet at " & RemoteInterface.gIPAddress, "")
                                ErrorStr = RemoteInterface.Init(RemoteInterface.gEthernetPort, RemoteInterface.gIPAddress, ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET)
                                RemoteInterface.ZWaveInterfaceName = RemoteInterface.gSelectedRemoteZwaveInterface
                                If Not ErrorStr = "" Then
                                    WriteMon("Error", "(Remote Init) Initializing Z-Wave Interface on Ethernet: " & ErrorStr, "")
                                Else
                                    Populate_ZWave_Classes()
                                End If
                        End Select
                    Catch ex As Exception
                        WriteMon("Z-Wave Error", "Initializing remote Z-Wave interface " & RemoteInterface.gRemoteIFID.ToString & " :" & ex.Message, "")
                    End Try
                    WriteMon("Z-Wave", " -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- -- --", "")
                End If
            Next
        End If

        ' Polling and the node sync start only for an initialized primary, and only after every
        ' remote has been tried, so a slow remote open delays them.
        If gZwaveInitialized = True Then
            SyncPolling()
            SyncNodes_AtStart() ' nodes without a device get one (the node sync)
        End If

        Return ""
    End Function
End Class
