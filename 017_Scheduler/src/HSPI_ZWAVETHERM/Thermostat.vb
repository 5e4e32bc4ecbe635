' Wraps one Z-Wave thermostat node for the plug-in: it finds out which thermostat command classes,
' modes, fan modes and setpoint types the node supports, polls it, sends mode, fan and setpoint
' changes, parses the replies into cached values, runs trigger checks when those values change,
' and renders a status string onto the host device record dv. Commands from the Cmd*, CAPI and
' TriggerAction entry points and from Poll go through SendCMD, which builds a frame, to
' TransmitCMD, which sends it and hands any reply to ProcessCMD. ProcessCMD updates the cached
' properties and UpdateDevices renders them. They all share dv, NodeNumber, the support flag
' arrays and LastSent. The constructor must set dv and NodeNumber before the discovery routines
' run, since those routines address the node through them.
Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Imports Microsoft.VisualBasic
Namespace HSPI_ZWAVETHERM
''' <summary>
''' Derives from MarshalByRefObject, so callers in another application domain work on this one
''' instance through a proxy rather than on a copy.
''' </summary>
<Serializable()> Public Class Thermostat
    Inherits MarshalByRefObject
    Dim mvarLocation As String
    Dim mvarNumber As Integer
    ''' <summary>
    ''' Extra temperature sensors keyed by their Number as text; number 1 is the thermostat's own
    ''' reading, so added sensors are read as numbers 2 and up by NTemps, UpdateDevices and
    ''' GetSaveValues.
    ''' </summary>
    Dim mvarSensors As New Collection
    ''' <summary>
    ''' Setpoint caches, one per Z-Wave setpoint type, held in the global display scale: ProcessCMD
    ''' converts each reported value before storing it, and SendCMD converts back before
    ''' transmitting.
    ''' </summary>
    Dim mvarHeatSet As Double
    Dim mvarCoolSet, mvarGasSet, mvarDrySet, mvarWetSet, mvarAutoChgSet, mvarEnergySaverHeatSet, mvarEnergySaverCoolSet, mvarAwaySet As Double
    ''' <summary>
    ''' Scale the device last reported (C is 0, F is 1), taken from the scale bits of every
    ''' temperature and setpoint reply; SendCMD encodes outgoing setpoints in this scale.
    ''' </summary>
    Dim mvarScale As TS
    ''' <summary>
    ''' Support flags indexed by Z-Wave setpoint type 0 to 15; GetSupportedSets fills indices 1, 2
    ''' and 7 to 12, and Poll asks for each type from 1 to 13 whose flag is set.
    ''' </summary>
    Dim mvarSetpoint(15) As Boolean
    Dim mvarMode As TM
    ''' <summary>
    ''' Support flags indexed by TM value; GetSupportedModes fills 0 to 13 from two bitmask bytes,
    ''' and the CAPI lists read indices 0 to 15.
    ''' </summary>
    Dim mvarModeSupported(15) As Boolean
    ''' <summary>
    ''' Node number stored as text; NodeNumber converts it both ways, and an empty value reads back
    ''' as node 0.
    ''' </summary>
    Dim mvarAddress As String = ""
    Dim mvarFanMode As TMF
    ''' <summary>
    ''' Fan mode flags indexed by TMF value 0 to 3, filled by GetSupportedFanModes.
    ''' </summary>
    Dim mvarFanModeSupported(3) As Boolean
    Dim mvarFanOperating As TMFO
    Dim mvarTemperature As Double
    Dim mvarModeOperating As TMO
    Dim mvarHold As TMH
    Dim mvarLastStatus As String
    ''' <summary>
    ''' Raw bitmask bytes, from byte 2 of each supported-modes, fan-modes and setpoints reply
    ''' onward, kept as received; the Boolean arrays above hold the decoded bits.
    ''' </summary>
    Public SupportedModes() As Byte
    Public SupportedFanModes() As Byte
    Public SupportedSetpoints() As Byte
    ''' <summary>
    ''' Host device record this thermostat reads its Z-Wave identity from and renders to; while it
    ''' is Nothing, Name and Location give empty text and UpdateDevices and RemoveDevices do
    ''' nothing.
    ''' </summary>
    Friend dv As DeviceClass = Nothing
    ''' <summary>
    ''' Set once in the constructor from the manufacturer ID; it only picks the status image in
    ''' UpdateDevices.
    ''' </summary>
    Dim mvarStatType As StatTypes
    ''' <summary>
    ''' The frame most recently handed to TransmitCMD; ProcessCMD reads its first byte to name the
    ''' command in an error status.
    ''' </summary>
    Dim LastSent As TransmitQitem
    ''' <summary>
    ''' Capability flags behind the Supports* properties; the constructor turns on fan mode, fan
    ''' state and operating state when the node lists those classes, and the rest keep these
    ''' defaults.
    ''' </summary>
    Dim SupportsAux_ As Boolean = True
    Dim SupportsCoolSet_ As Boolean = True
    Dim SupportsDirect_ As Boolean = True
    Dim SupportsHold_ As Boolean = False
    Dim SupportsHoldOverride_ As Boolean = False
    Dim SupportsOperating_ As Boolean = False
    Dim SupportsFanMode_ As Boolean = False
    Dim SupportsFanState_ As Boolean = False
    ''' <summary>
    ''' Precision, scale and size for each setpoint type 0 to 15; when a device record is given, the
    ''' constructor puts a fresh object in all 16 slots before anything reads them.
    ''' </summary>
    Dim mvarSetpointConfig(15) As ZW_Constants.ZWSensor_PrecisionScaleSize


    ' Constructor for Thermostat
    Public Sub New(ByVal HSdv As DeviceClass, ByVal Location As String, ByVal index As Integer)
        ' With a Nothing device record the object keeps every default and does no I/O. Otherwise
        ' it reads the record's classes and manufacturer, asks the node what it supports, converts
        ' the device, renders and polls it. Most steps sit in their own Try, so a failure in one
        ' is logged or ignored and the later steps still run.
        MyBase.New()

        Dim MFG_ID As Integer
        Dim i As Integer

        Log("Entering New Thermostat", LT.Debug)

        'dv object comes from Collections. If used to create the thermostat object, it will not be null

        If HSdv Is Nothing Then

            ' Do nothing
        Else

            'This is a new object but uses an existing dv object. We need to assign all the variables first before calling routines 
            'inside the class, so they will have what they need
            Try
                ' All 16 slots are filled first, since SetpointConfig and HS read
                ' mvarSetpointConfig by index without checking for empty slots.
                For i = 0 To 15
                    mvarSetpointConfig(i) = New ZW_Constants.ZWSensor_PrecisionScaleSize
                Next
                Log("Classes: " & HSdv.zwave_classes, LT.Debug)
                Try
                    ' Warns only when the API version is 4 or newer and the record holds a single
                    ' class entry; with an older API the inner test fails and nothing is logged.
                    ' Any error in the check is ignored.
                    If Global_Vars.hsiface.ZwaveAPIVersion() < 4 Or HSdv.ZWave_Class_Array.Length = 1 Then
                        If Global_Vars.hsiface.ZwaveAPIVersion() >= 4 Then
                            Global_Vars.hsiface.WriteLog("ZWave Thermostats", "Warning, there is no class information for this thermostat, it will not operate properly until you rescan it in BravoBex.")
                        End If
                    End If
                Catch ex As Exception
                End Try

                MFG_ID = HSdv.zwave_MFG_ID
                ' The manufacturer ID only chooses the status image in UpdateDevices; IDs not
                ' listed get None and the default image.
                Select Case MFG_ID
                    Case 16
                        mvarStatType = StatTypes.RCS

                    Case 34
                        mvarStatType = StatTypes.CAM

                    Case 8
                        mvarStatType = StatTypes.WAYNE_DALTON

                    Case 5
                        mvarStatType = StatTypes.INTERMATIC

                    Case 91
                        mvarStatType = StatTypes.HAI

                    Case Else
                        mvarStatType = StatTypes.None
                End Select

                Log("Thermostat MFG: " & HSdv.zwave_MFG_ID.ToString(), LT.Debug)
                Log("Loaded ZWave information from DeviceClass", LT.Debug)
            Catch ex As Exception
                Log("Error loading ZWave information from DeviceClass: " & ex.Message, LT.Debug)
            End Try

            ' NodeNumber and dv must be set before the discovery calls below, which address the
            ' node by NodeNumber and test dv for listener status and the device checks.
            NodeNumber = HSdv.zwave_nodeid

            dv = HSdv

            ' Kept as given; the Supports* properties and Poll pass it along, but those properties
            ' ignore it.
            Number = index
            Try
                ' With no class array, or fewer than two entries, the constructor returns here:
                ' dv, NodeNumber and Number are set, but no discovery, conversion, status render
                ' or poll happens.
                If HSdv.ZWave_Class_Array Is Nothing Then
                    Log("Error, cannot load thermostat because there is no information in ZWave_Class_Array", LT.Debug)
                    Exit Sub
                End If
                If HSdv.ZWave_Class_Array.Length < 2 Then
                    Log("Error, cannot load thermostat because there is not enough information in ZWave_Class_Array", LT.Debug)
                    Exit Sub
                End If

                ' Copies the class IDs into a local array, then casts each to the command class
                ' enum and logs it.
                Dim classArray() As Integer
                ReDim classArray(HSdv.ZWave_Class_Array.Length - 1)
                Dim j As Integer
                For j = 0 To HSdv.ZWave_Class_Array.Length - 1
                    classArray(j) = HSdv.ZWave_Class_Array(j)
                Next j

                For Each cls As Integer In classArray
                    Dim CC As Zensys.ZWave.CommandClasses.Types
                    CC = CType(cls, Zensys.ZWave.CommandClasses.Types)
                    Log("Supported class found: " + CC.ToString(), LT.Debug)
                    ' Only the thermostat classes matter; each turns on its flag or runs a
                    ' discovery round trip to the node, so construction can block while waiting
                    ' for those replies.
                    Select Case CC
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatFanMode
                            Log("Supports Fan Mode", LT.Debug)

                            ' The flag is set before discovery, so it stays on even when the
                            ' supported-fan-modes request fails.
                            SupportsFanMode = True
                            GetSupportedFanModes()
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatFanState
                            Log("Supports Fan State", LT.Debug)
                            SupportsFanState = True
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatMode
                            Log("Supports Mode", LT.Debug)
                            ' Mode discovery is skipped for the special device gZwave recognises;
                            ' its mode is forced to Heat further down instead.
                            If Not gZwave.IsDanfossRETBZ(dv) Then GetSupportedModes()
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatOperatingState
                            Log("Supports Operating State", LT.Debug)
                            ' SupportsOperating ignores both arguments and sets the single shared
                            ' flag.
                            SupportsOperating(0, 0) = True
                        Case Zensys.ZWave.CommandClasses.Types.ThermostatSetpoint
                            Log("Supports Setpoint", LT.Debug)
                            ' Setpoint discovery also runs for the special device;
                            ' GetSupportedSets gives it a fixed reply instead of asking the node.
                            GetSupportedSets()
                    End Select
                Next
                Log("Classes loaded", LT.Debug)

            Catch ex As Exception
                Log("Error in New Thermostat(A): " & ex.Message, LT.Normal)
            End Try

            Try
                ' For that same special device any other cached mode is replaced by Heat; errors
                ' here are ignored.
                If gZwave.IsDanfossRETBZ(dv) Then
                    If Mode <> TM.Heat Then Mode = TM.Heat
                End If
            Catch ex As Exception

            End Try

            Try
                ' Clears bit 64 and sets bit 16 of misc, keeping all other bits; RemoveDevices
                ' sets bit 64 again. Example: misc 65 (64 + 1) becomes 17 (1 + 16).
                HSdv.misc = (HSdv.misc And (Not 64)) Or 16
                Log("Device converted successfully", LT.Debug)
            Catch ex As Exception
                Log("Error in New Thermostat(B): " & ex.Message, LT.Normal)
            End Try

            Try
                ' Renders the defaults and discovery results first; Poll renders again at its end
                ' once it has live values.
                UpdateDevices()
                Log("Devices Updated for thermostat: " & Name, LT.Normal)
            Catch ex As Exception
            End Try

            Try
                ' Reads temperature, setpoints, mode and fan state at once, so the record shows
                ' current values right after construction; errors are ignored.
                Poll()
                'Do NOT unlock the device, this would change the setpoint when adding an existing device
            Catch ex As Exception
            End Try
            Log("Exiting New Thermostat(C)", LT.Debug)

        End If

    End Sub

    ''' <summary>
    ''' Public read-only default overload: returns the stored configuration for setpoint type Index,
    ''' or Nothing when Index is outside 0 to 15.
    ''' </summary>
    Public Default ReadOnly Property SetpointConfig(ByVal Index As Integer) As ZW_Constants.ZWSensor_PrecisionScaleSize
        Get
            If Index < 0 Or Index > 15 Then Return Nothing
            Return mvarSetpointConfig(Index)
        End Get
    End Property

    ''' <summary>
    ''' Friend write-only overload taking a Byte index: splits a configuration byte into precision
    ''' (top 3 bits), scale (bits 3 and 4) and size (low 3 bits) and marks the entry as set.
    ''' Example: &amp;H42 gives precision 2, scale 0, size 2; &amp;H09 gives precision 0, scale 1,
    ''' size 1.
    ''' </summary>
    Friend Default WriteOnly Property SetpointConfig(ByVal Index As Byte) As Byte
        Set(ByVal Config As Byte)

            ' size     3 bits
            ' scale    2 bits
            ' precision 3 bits

            If Index < 0 Or Index > 15 Then Exit Property

            Dim sz As New ZW_Constants.ZWSensor_PrecisionScaleSize

            sz.Precision = Config >> 5
            sz.Scale = (Config And 24) >> 3
            sz.Size = Config And 7
            sz.HasBeenSet = True
            mvarSetpointConfig(Index) = sz
        End Set
    End Property

    ''' <summary>
    ''' Reads the name from dv; any error, such as dv being Nothing, gives empty text.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Try
                Return dv.Name
            Catch
            End Try
            Return ""
        End Get

    End Property

    ''' <summary>
    ''' Same fallback as Name: empty text when dv cannot be read. The location comes from dv, not
    ''' from a field of this class.
    ''' </summary>
    Public ReadOnly Property Location() As String
        Get
            Try
                Return dv.location
            Catch
            End Try
            Return ""
        End Get
    End Property

    Public Property Number() As Integer
        Get
            Number = mvarNumber
        End Get
        Set(ByVal Value As Integer)
            mvarNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Count of extra sensors in the collection, or 0 when the collection is Nothing.
    ''' </summary>
    Public ReadOnly Property Sensors() As Integer
        Get
            If mvarSensors Is Nothing Then
                Sensors = 0
            Else
                Sensors = mvarSensors.Count
            End If
        End Get

    End Property

    ''' <summary>
    ''' Get walks the collection for a sensor whose Number equals Index and returns Nothing when
    ''' none matches or the walk fails. Set keys the collection by Number as text and first removes
    ''' any sensor under the same key, so each number is held once; a failed add is logged and the
    ''' sensor dropped.
    ''' </summary>
    Public Property Sensor(ByVal Index As Integer) As Sensor
        Get
            Dim SL As Sensor

            Try
                For Each SL In mvarSensors
                    If SL.Number = Index Then
                        Return SL
                    End If
                Next SL

                Return Nothing

            Catch ex As Exception
                Log("Error in Get Sensor, " & ex.Message, LT.Normal)
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Sensor)
            Dim SL As Sensor

            Try
                If mvarSensors.Count = 0 Then

                    mvarSensors.Add(Value, Value.Number.ToString)
                Else
                    For Each SL In mvarSensors
                        If SL.Number = Value.Number Then
                            mvarSensors.Remove(Value.Number.ToString)
                        End If
                    Next SL

                    mvarSensors.Add(Value, Value.Number.ToString)
                End If

            Catch ex As Exception
                Log("Error in Add Sensor, " & ex.Message, LT.Normal)
            End Try
        End Set
    End Property

    Public Property Scale() As TS
        Get

            Scale = mvarScale

        End Get
        Set(ByVal Value As TS)

            mvarScale = Value

        End Set
    End Property

    Public Property HeatSet() As Double
        Get

            HeatSet = mvarHeatSet

        End Get
        Set(ByVal Value As Double)

            mvarHeatSet = Value

        End Set
    End Property

    Public Property CoolSet() As Double
        Get

            CoolSet = mvarCoolSet

        End Get
        Set(ByVal Value As Double)

            mvarCoolSet = Value

        End Set
    End Property

    Public Property GasSet() As Double
        Get

            GasSet = mvarGasSet

        End Get
        Set(ByVal Value As Double)

            mvarGasSet = Value

        End Set
    End Property

    Public Property DrySet() As Double
        Get

            DrySet = mvarDrySet

        End Get
        Set(ByVal Value As Double)

            mvarDrySet = Value

        End Set
    End Property

    Public Property WetSet() As Double
        Get

            WetSet = mvarWetSet

        End Get
        Set(ByVal Value As Double)

            mvarWetSet = Value

        End Set
    End Property

    Public Property AutoChgSet() As Double
        Get

            AutoChgSet = mvarAutoChgSet

        End Get
        Set(ByVal Value As Double)

            mvarAutoChgSet = Value

        End Set
    End Property

    Public Property EnergySaverHeatSet() As Double
        Get

            EnergySaverHeatSet = mvarEnergySaverHeatSet

        End Get
        Set(ByVal Value As Double)

            mvarEnergySaverHeatSet = Value

        End Set
    End Property

    Public Property EnergySaverCoolSet() As Double
        Get

            EnergySaverCoolSet = mvarEnergySaverCoolSet

        End Get
        Set(ByVal Value As Double)

            mvarEnergySaverCoolSet = Value

        End Set
    End Property

    Public Property AwaySet() As Double
        Get

            AwaySet = mvarAwaySet

        End Get
        Set(ByVal Value As Double)

            mvarAwaySet = Value

        End Set
    End Property

    ''' <summary>
    ''' Indexed by Z-Wave setpoint type; indices outside 0 to 15 throw.
    ''' </summary>
    Public Property SetSupported(ByVal index As Integer) As Boolean
        Get

            SetSupported = mvarSetpoint(index)

        End Get
        Set(ByVal Value As Boolean)

            mvarSetpoint(index) = Value

        End Set
    End Property

    ''' <summary>
    ''' Cached mode only; setting it sends nothing, the Cmd* methods assign it and then send the
    ''' mode set.
    ''' </summary>
    Public Property Mode() As TM
        Get


            Mode = mvarMode

        End Get
        Set(ByVal Value As TM)

            mvarMode = Value

        End Set
    End Property

    ''' <summary>
    ''' Indexed by TM value 0 to 15; other indices throw.
    ''' </summary>
    Public Property ModeSupported(ByVal idx As Integer) As Boolean
        Get

            ModeSupported = mvarModeSupported(idx)

        End Get
        Set(ByVal Value As Boolean)

            mvarModeSupported(idx) = Value

        End Set
    End Property

    ''' <summary>
    ''' Val reads leading digits and gives 0 for empty text, so a thermostat with no address reads
    ''' as node 0.
    ''' </summary>
    Public Property NodeNumber() As Integer
        Get

            Try
                NodeNumber = Val(mvarAddress)
            Catch ex As Exception
                NodeNumber = 0
            End Try

        End Get
        Set(ByVal Value As Integer)

            mvarAddress = Value.ToString

        End Set

    End Property

    Public Property FanMode() As TMF
        Get

            FanMode = mvarFanMode

        End Get
        Set(ByVal Value As TMF)

            mvarFanMode = Value


        End Set
    End Property

    ''' <summary>
    ''' Indexed by TMF value 0 to 3; other indices throw.
    ''' </summary>
    Public Property FanModeSupported(ByVal idx As Integer) As Boolean
        Get

            FanModeSupported = mvarFanModeSupported(idx)

        End Get
        Set(ByVal Value As Boolean)

            mvarFanModeSupported(idx) = Value

        End Set
    End Property

    Public Property FanOperating() As TMFO
        Get

            FanOperating = mvarFanOperating

        End Get
        Set(ByVal Value As TMFO)

            mvarFanOperating = Value


        End Set
    End Property

    ''' <summary>
    ''' Last reported room temperature in the global display scale; ProcessCMD compares each new
    ''' reading against it to decide whether triggers fire.
    ''' </summary>
    Public Property Temperature() As Double
        Get

            Temperature = mvarTemperature

        End Get
        Set(ByVal Value As Double)

            mvarTemperature = Value

        End Set
    End Property

    ''' <summary>
    ''' Last reported operating state; GetOperating treats every value except Idle as running.
    ''' </summary>
    Public Property ModeOperating() As TMO
        Get

            ModeOperating = mvarModeOperating

        End Get
        Set(ByVal Value As TMO)

            mvarModeOperating = Value

        End Set
    End Property

    Public Property Hold() As TMH
        Get

            Hold = mvarHold

        End Get
        Set(ByVal Value As TMH)

            mvarHold = Value

        End Set
    End Property

    ''' <summary>
    ''' Outcome text of the last reply ProcessCMD handled: a success message or a description of the
    ''' failed command.
    ''' </summary>
    Public Property Status() As String
        Get

            Status = mvarLastStatus

        End Get
        Set(ByVal Value As String)

            mvarLastStatus = Value

        End Set
    End Property

    ''' <summary>
    ''' Refreshes every cached value the node supports in a fixed order: temperature, then each
    ''' supported setpoint type 1 to 13, then mode, operating state, fan mode and fan state, and
    ''' finally the status string. Each get waits for its reply, which ProcessCMD parses before the
    ''' next get is sent.
    ''' </summary>
    Friend Sub Poll()

        ' Skips the poll entirely while gZwave reports replication.
        If gZwave.Replicating Then
            Exit Sub
        End If

        Try

            ' An invalid or absent node ends the poll; if the check itself throws, the poll goes
            ' on regardless.
            If ZW_Constants.InvalidNode(NodeNumber) Then Exit Sub

            If Not gZwave.zwave1.ZWNodes(NodeNumber).Exists Then Exit Sub

        Catch ex As Exception

        End Try
        Log("In Poll: Time: " & Now(), LT.Debug)

        Try


            ' The special device gZwave recognises is not polled; its heating setpoint is queued
            ' for wake-up in CmdSetHeat instead.
            If Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                Exit Sub
            End If

            ' SendCMD returns True without sending when the node lacks the multilevel sensor class
            ' or is not a listener, so only a failed temperature get stops the poll here; the log
            ' line is written for listening nodes only.
            If Not SendCMD(EVals.Temp, True) Then
                ' there was an error during the temp get, don't keep going since they may be a hardware problem
                ' that would otherwise cause a delay
                If Global_Vars.gZwave.IsListener(dv) Then Global_Vars.hsiface.WriteLog("ZWave Thermostats", "Aborting poll of this thermostat due to an error retrieving the temperature. " & dv.Name & " Node: " & NodeNumber.ToString())
                Exit Sub
            End If

            Dim j As Integer
            ' Loops by setpoint type number, the range SendCMD accepts for setpoints.
            For j = 1 To 13
                If SetSupported(j) Then SendCMD(EVals.Setpoint, True, "", j)
            Next

            If Not Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                SendCMD(EVals.ModeSet, True)
                ' The operating-state get goes out only when the flag from the constructor's class
                ' scan is on; the arguments are ignored.
                If SupportsOperating(Number, 1) Then SendCMD(EVals.ModeOperating, True)
                If SupportsFanMode Then SendCMD(EVals.FanSet, True)
                If SupportsFanState Then SendCMD(EVals.FanOperating, True)
            End If

            ' Gets do not render on their own, so the status string is updated once per poll here
            ' rather than once per reply.
            UpdateDevices()

        Catch ThreadEx As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log("Error in Poll: " & ex.Message, LT.Normal)

        End Try


    End Sub

    ' This routine is the same as Poll with the addition of a no-wait flag. it will never get queued
    Friend Sub PollNoQueue()


        ' Runs the same sequence as Poll with NoQueue on every command, so TransmitCMD uses
        ' SendRawBytesLocal rather than SendRawBytes; unlike Poll it does not first check that the
        ' node number is valid and the node exists.
        If Global_Vars.gZwave.Replicating Then
            Exit Sub
        End If
        Log("In PollNoWait: Time: " & Now(), LT.Debug)

        Try

            If Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                Exit Sub
            End If

            ' SPNum 1 is passed only to reach the NoQueue argument; SendCMD ignores it for
            ' temperature.
            If Not SendCMD(EVals.Temp, True, "", 1, True) Then
                ' there was an error during the temp get, don't keep going since they may be a hardware problem
                ' that would otherwise cause a delay
                If Global_Vars.gZwave.IsListener(dv) Then Global_Vars.hsiface.WriteLog("ZWave Thermostats", "Aborting poll of this thermostat due to and error retrieving the temperature. Node: " & NodeNumber.ToString())
                Exit Sub
            End If

            Dim j As Integer

            For j = 1 To 13
                If SetSupported(j) Then SendCMD(EVals.Setpoint, True, "", j, True)
            Next
            If Not Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                SendCMD(EVals.ModeSet, True, "", 1, True)
                If SupportsOperating(Number, 1) Then SendCMD(EVals.ModeOperating, True, "", 1, True)
                If SupportsFanMode Then SendCMD(EVals.FanSet, True, "", 1, True)
                If SupportsFanState Then SendCMD(EVals.FanOperating, True, "", 1, True)
            End If

            UpdateDevices()

        Catch ThreadEx As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log("Error in PollNoWait: " & ex.Message, LT.Normal)

        End Try
    End Sub


    ''' <summary>
    ''' Command selector for SendCMD and event type for DeviceTrigger; Hold, Cool and Heat have no
    ''' case in SendCMD, which logs them as invalid and returns False.
    ''' </summary>
    <Serializable()> Public Enum EVals
        ModeSet = 0
        ModeOperating = 1
        FanSet = 2
        FanOperating = 3
        Hold = 4
        Cool = 5
        Heat = 6
        Temp = 7
        Setpoint = 8
    End Enum

    ''' <summary>
    ''' Builds one Z-Wave frame for Command, a get when GetIsTrueSetIsFalse is True and a set
    ''' otherwise, and passes it to TransmitCMD with the reply class byte to wait for. Returns True
    ''' when the frame was sent and any reply processed; invalid input, a failed send or an error
    ''' reply gives False. Set values arrive as text: a setpoint in the global display scale, a mode
    ''' or fan mode as its number.
    ''' </summary>
    Public Function SendCMD(ByVal Command As EVals, ByVal GetIsTrueSetIsFalse As Boolean, Optional ByVal value As String = "", Optional ByVal SPNum As Integer = 1, Optional ByVal NoQueue As Boolean = False) As Boolean
        Dim Data() As Byte
        Dim S As String

        Dim TQI As New TransmitQitem

        Log("Entering SendCMD: CMD=" & Command.ToString & " G/S=" & GetIsTrueSetIsFalse.ToString & " VAL=" & value & " SPNum=" & SPNum.ToString(), LT.Debug)

        'send the command frame 

        Try
            Dim j As Integer
            Dim tval As Integer
            Dim tb As Byte

            Select Case Command
                Case EVals.Setpoint
                    ' Setpoint types outside 1 to 13 are refused before any frame is built.
                    If SPNum < 1 Or SPNum > 13 Then
                        Log("Error, SendCMD called with a SetPoint number of " & SPNum.ToString(), LT.Normal)
                        Return False
                    End If
                    If GetIsTrueSetIsFalse Then
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetpointGetFrame(SPNum)
                        ' func_ID is the class byte the reply must start with; TransmitCMD passes
                        ' it to the sender as the byte to wait for.
                        TQI.func_ID = &H43
                    Else
                        Dim dblVal As Double
                        Try
                            ' Val reads the leading number of the text, so text with no number
                            ' gives 0 rather than reaching the Catch.
                            dblVal = Val(value.Trim())
                        Catch ex As Exception
                            Log("In SendCMD, setpoint value could not be converted to a number: " & value, LT.Normal)
                            Return False
                        End Try
                        Dim DoF As Boolean = False
                        Dim sz As New ZW_Constants.ZWSensor_PrecisionScaleSize
                        ' Converts from the global display scale into the scale the device last
                        ' reported, rounded to one decimal; when the two agree the value is used
                        ' as given.
                        If Not Global_Vars.gGlobalTempScaleF And Me.Scale = TS.F Then
                            Dim msg As String = ""
                            dblVal = Math.Round(Convert_C_to_F(dblVal, msg), 1)
                        ElseIf Global_Vars.gGlobalTempScaleF And Me.Scale = TS.C Then
                            Dim msg As String = ""
                            dblVal = Math.Round(Convert_F_to_C(dblVal, msg), 1)
                        End If

                        ' Chooses between a whole number in one byte (DoF True) and a 4-byte value
                        ' with two decimals (DoF False). IDs 0, 16, 139 and every unlisted ID
                        ' choose the one-byte form; IDs 91, 34, 26 and 8 choose it only for the
                        ' product ID and type pairs shown, and other products with those IDs get
                        ' the 4-byte form.
                        Select Case dv.zwave_MFG_ID
                            Case 0
                                DoF = True
                            Case 16
                                DoF = True
                            Case 91
                                If dv.zwave_MFG_Prod_ID = 1 And dv.zwave_MFG_Prod_Type = 1 Then DoF = True
                            Case 34
                                If dv.zwave_MFG_Prod_ID = &H3030 And dv.zwave_MFG_Prod_Type = &H5454 Then DoF = True
                            Case 26
                                If dv.zwave_MFG_Prod_ID = 1 And dv.zwave_MFG_Prod_Type = &H5448 Then DoF = True
                            Case 8
                                If dv.zwave_MFG_Prod_ID = &H20 And dv.zwave_MFG_Prod_Type = 7 Then DoF = True
                            Case 139
                                DoF = True
                            Case Else
                                DoF = True
                        End Select

                        If DoF Then ' Device does NOT support or require precision-scale-size
                            ' CInt rounds half to even, so 21.5 is sent as 22 and 22.5 as 22; the
                            ' 4-byte branch sends 21.5 as 2150, bytes 00 00 08 66.
                            tval = CInt(dblVal)
                            sz.Precision = 0
                            sz.Size = 1
                        Else
                            tval = CInt(dblVal * 100)
                            sz.Precision = 2
                            sz.Size = 4
                        End If


                        'Some Horstmann devices transmitter requires precision-scale-size
                        If clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv) Then
                            ' The transmitter clsZwave recognises overrides both choices with one
                            ' decimal in two bytes: 21.5 becomes 215, bytes 00 D7.
                            tval = CInt(dblVal * 10.0)
                            sz.Precision = 1
                            sz.Size = 2
                        End If

                        ' Splits tval big-endian into Size bytes, most significant first; one byte
                        ' holds 0 to 255, and a larger value keeps only its low byte.
                        Select Case sz.Size
                            Case 1
                                ReDim Data(0)
                                Data(0) = tval And &HFF
                            Case 2
                                ReDim Data(1)
                                Data(0) = (tval And &HFF00) >> 8
                                Data(1) = tval And &HFF
                            Case 4
                                ReDim Data(3)
                                Data(0) = (tval And &HFF000000) >> 24
                                Data(1) = (tval And &HFF0000) >> 16
                                Data(2) = (tval And &HFF00) >> 8
                                Data(3) = tval And &HFF
                            Case Else ' Default to 1 Byte
                                ReDim Data(0)
                                Data(0) = tval And &HFF
                        End Select
                        ' Builds a dash-joined hex string for the debug line only; Hex$ drops
                        ' leading zeros, so bytes 00 00 08 66 print as 0-0-8-66.
                        S = ""
                        For j = 0 To Data.Length - 1

                            If j = Data.Length - 1 Then
                                S = S & Hex$(Data(j))
                            Else
                                S = S & Hex$(Data(j)) & "-"
                            End If
                        Next

                        ' Written only when the debug bit of gDebug is set.
                        If (gDebug And ZWTherm_Util.LT.Debug) = ZWTherm_Util.LT.Debug Then
                            fDEBUG_ZW("Z-Wave Thermostat - Setting setpoint " & SPNum.ToString & " to value " & dblVal.ToString & ", Converted=" & tval.ToString & ", Send as " & S & ", Scale=" & Me.Scale.ToString)
                        End If
                        ' The scale bits follow the device's reported scale, matching the
                        ' conversion above: 0 for Celsius, 1 for Fahrenheit.
                        If Me.Scale = TS.C Then
                            sz.Scale = 0
                        Else
                            sz.Scale = 1
                        End If
                        ' The frame carries the setpoint type, the configuration byte sz yields
                        ' from the precision, scale and size chosen above, and the value bytes.
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetpointSetFrame(SPNum, sz.SetpointConfigByte, Data)
                        TQI.func_ID = &H43


                    End If

                Case EVals.Temp
                    ' Temperature is read only from listening nodes that have the multilevel
                    ' sensor class; a node that has the class but is not a listener also returns
                    ' True without a send, so Poll carries on to the setpoints.
                    If dv IsNot Nothing AndAlso dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SensorMultilevel) Then
                        If gZwave.IsListener(dv) Then
                            TQI.Command = Zensys.ZWave.FrameGenerator.Zw_SensorMultilevelGetFrame
                            TQI.func_ID = &H31
                        Else
                            Return True
                        End If
                    Else
                        ' If the device doesn't support sensor type then call it supported
                        Return True
                    End If

                Case EVals.ModeSet


                    If GetIsTrueSetIsFalse Then
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatModeGetFrame
                        TQI.func_ID = &H40
                    Else
                        Try
                            ' Val does not throw on text, but a result outside 0 to 255 fails the
                            ' Byte assignment and lands in the Catch, so "300" or "-1" sends Heat
                            ' (1) instead.
                            tb = Val(value)
                        Catch ex As Exception
                            tb = TM.Heat
                        End Try
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatModeSetFrame(tb)
                        TQI.func_ID = &H40


                    End If

                Case EVals.ModeOperating
                    ' no get in a for set (one way communication for operating state)
                    TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatOperatingStateGetFrame
                    ' Operating state is always requested with a get frame, whatever
                    ' GetIsTrueSetIsFalse says; with False the frame goes out without waiting for
                    ' the reply.
                    TQI.func_ID = &H42


                Case EVals.FanSet
                    If GetIsTrueSetIsFalse Then
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeGetFrame
                        TQI.func_ID = &H44
                    Else
                        Try
                            ' Same Byte overflow fallback as the mode set, defaulting to fan mode
                            ' Auto (0).
                            tb = Val(value)
                        Catch ex As Exception
                            tb = TMF.Auto
                        End Try
                        TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSetFrame(tb)
                        TQI.func_ID = &H44

                    End If

                Case EVals.FanOperating
                    TQI.Command = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanStateGetFrame
                    ' Fan state, like operating state, is always requested with a get frame.
                    TQI.func_ID = &H45


                Case Else
                    Log("In SendCMD, invalid operation encountered: " & Command.ToString(), LT.Normal)
                    Return False
            End Select
        Catch tabEx As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log("Error in SendCMD-Selecting Commnand: " & ex.Message, LT.Normal)
        End Try

        Try

            ' A failure in the block above is only logged, so control still arrives here; with no
            ' frame built, the Length read throws and the function ends with its default False.
            TQI.Count = TQI.Command.Length
            ' Only gets wait for a reply frame; sets are sent without waiting. A set sent shows on
            ' the devices at once (the setters cached its value), not at the next poll.
            TQI.wait = GetIsTrueSetIsFalse
            If Not TransmitCMD(TQI, NoQueue) Then Return False
            If Not GetIsTrueSetIsFalse Then UpdateDevices()
            Return True

        Catch tabEx As System.Threading.ThreadAbortException
        Catch ex As Exception
            Log("Error in SendCMD: " & ex.Message, LT.Normal)
        End Try

    End Function

    ''' <summary>
    ''' Sends a prepared frame to the node, through the queued SendRawBytes or, with NoQueue,
    ''' through SendRawBytesLocal, and passes whatever reply comes back to ProcessCMD. Returns
    ''' ProcessCMD's result, or the default False when anything throws.
    ''' </summary>
    Public Function TransmitCMD(ByVal tqi As TransmitQitem, Optional ByVal NoQueue As Boolean = False) As Boolean
        ' It assumes that the setup work has been done in SendCmd
        Dim comm() As Byte
        Dim NewTQI As TransmitQitem
        Dim func_id As Byte

        Try
            comm = Nothing

            func_id = tqi.func_ID
            ' Recorded before sending, so an error reply to this frame can name the command.
            LastSent = tqi
            ' With no expected class byte given, a waiting send waits for a reply that starts with
            ' the frame's own first byte, its command class; a non-waiting send keeps 0.
            If func_id = 0 Then
                If tqi.wait Then
                    func_id = tqi.Command(0)
                End If
            End If
            Log("Sending ZWave Command: " & tqi.Command_As_String() & " to Thermostat at ZWaveID: " & NodeNumber.ToString() & ", Looking for 0x" & Hex(func_id) & "(O=0x" & Hex(tqi.func_ID) & ")", LT.Debug)
            ' Only the queued path assigns comm from a return value; the no-queue path hands comm
            ' over as the first argument, and ProcessCMD treats a Nothing reply as success.
            If NoQueue Then
                gZwave.SendRawBytesLocal(comm, NodeNumber, tqi.Command, tqi.Command.Length, tqi.wait, func_id, Nothing, clsZwave.ZWSecureTrans.Undefined)
            Else
                comm = gZwave.SendRawBytes(NodeNumber, tqi.Command, tqi.Command.Length, tqi.wait, func_id, Nothing, clsZwave.ZWSecureTrans.Undefined)

            End If

            ' NewTQI only wraps the reply so it can be formatted for the log.
            NewTQI = New TransmitQitem
            NewTQI.Command = comm
            Log("Received return: " & NewTQI.Command_As_String() & " from thermostat at ID: " & NodeNumber.ToString(), LT.Debug)
            If Not ProcessCMD(comm) Then Return False
            Return True
        Catch tabEx As System.Threading.ThreadAbortException

        Catch ex As Exception
            Log("Error in TransmitCMD, " & ex.Message, LT.Normal)

        End Try

    End Function

    ''' <summary>
    ''' Interprets one reply frame: byte 0 is the command class, byte 2 onward the data. An error
    ''' reply sets Status and returns False; otherwise Status reports success and the class byte
    ''' picks which cached value to update, running trigger checks first when the value changes. A
    ''' Nothing reply counts as success and changes nothing.
    ''' </summary>
    Public Function ProcessCMD(ByVal Command() As Byte) As Boolean
        Dim Value As Double
        Dim TQI As TransmitQitem
        Dim tint As Integer
        Dim Prop As Integer
        Dim tMode As TM
        Dim SPType As Byte
        Dim data() As Byte
        Dim sz As ZW_Constants.ZWSensor_PrecisionScaleSize
        Dim scl As Byte
        Dim valstr As String

        ProcessCMD = True
        TQI = New TransmitQitem
        TQI.Command = Command

        If Command Is Nothing Then
            ProcessCMD = True
            Exit Function
        End If

        Log("Entering ProcessCMD, CMD=" & TQI.Command_As_String(), LT.Debug)

        'check for error


        Try
            ' The reply is compared as dash-joined hex text against the fixed pattern this code
            ' treats as an error reply; with no LastSent, or one that cannot be formatted, the
            ' function returns False at once.
            If TQI.Command_As_String() = "45-52-52-4F-52" Then
                If LastSent Is Nothing Then
                    ProcessCMD = False
                    Exit Function
                End If
                If LastSent.Command_As_String Is Nothing Then
                    ProcessCMD = False
                    Exit Function

                End If
                valstr = ""

                ' Names the failed command from the class byte of the frame last sent, the same
                ' bytes SendCMD uses as func_ID.
                Select Case LastSent.Command(0)
                    Case &H31
                        valstr = "temperature"
                    Case &H40
                        valstr = "mode"
                    Case &H42
                        valstr = "operating mode"
                    Case &H44
                        valstr = "fan mode"
                    Case &H45
                        valstr = "fan operating mode"
                    Case &H43
                        valstr = "setpoint"
                    Case Else
                        valstr = "unknown (" & Hex(LastSent.Command(0)) & ")"
                End Select

                Status = "Error sending " & valstr & " command (" & LastSent.Command_As_String() & "), return was ERROR ID: " & NodeNumber.ToString()

                ' Check to see Thermostat still exists in the collection
                Try
                    Dim tnn As Integer = NodeNumber
                    Dim tdv As DeviceClass = Nothing

                    ' Looks the device record up again by node number; when it and ThermPlug both
                    ' exist, ThermPlug.CheckThermExists gets the record's ref and the function
                    ' returns False without writing the error log below.
                    Try : tdv = ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(tnn) : Catch : tdv = Nothing : End Try

                    If tdv IsNot Nothing Then
                        If ThermPlug IsNot Nothing Then
                            ThermPlug.CheckThermExists(tdv.ref)
                            ProcessCMD = False
                            Exit Function
                        End If

                    End If

                Catch
                End Try

                ' The error is logged only while gZWErrorsDisabled is off; either way the function
                ' returns False.
                If Not gZWErrorsDisabled Then
                    Log("Staus Error: " & Status, LT.Normal)
                End If

                ProcessCMD = False
                Exit Function
            Else
                ' Any reply not matching the error pattern counts as success before its content is
                ' checked.
                Status = "Last Command Successful"

            End If

        Catch ex As Exception
            Log("Error in ProcessCMD(" & Erl() & "), " & ex.Message, LT.Normal)
            ProcessCMD = False
            Exit Function
        End Try

        'select property

        Prop = Command(0)

        Log("In ProcessCMD, Property= " & Prop, LT.Debug)

        Try

            Select Case Prop

                Case &H31

                    ' Temperature reply: byte 2 must equal 1, otherwise the reply is ignored; byte
                    ' 3 carries precision, scale and size, and bytes 4 onward the value.
                    If Command(2) <> 1 Then Exit Select

                    sz = New ZW_Constants.ZWSensor_PrecisionScaleSize()
                    sz.Decode = Command(3)

                    scl = sz.Scale

                    ' Scale 0 means Celsius and anything else Fahrenheit; the device scale is
                    ' updated from every temperature reply, which also decides how SendCMD encodes
                    ' the next setpoint.
                    If scl = 0 Then
                        Scale = TS.C
                    Else
                        Scale = TS.F
                    End If

                    ' Copies bytes 4 to the end: ReDim to Length - 5 gives Length - 4 elements, so
                    ' a 6-byte reply gives two value bytes.
                    ReDim data(Command.Length - 5)
                    Array.Copy(Command, 4, data, 0, Command.Length - 4)
                    Value = ZWave_Utils.ZWave_Bytes_to_Value(data, sz.Size)
                    ' Precision moves the decimal point: raw 215 with precision 1 becomes 21.5.
                    If sz.Precision > 0 Then Value = Value / (10 ^ sz.Precision)

                    ' Converts into the global display scale, the reverse of SendCMD's conversion,
                    ' rounded to one decimal.
                    If Not Global_Vars.gGlobalTempScaleF And Me.Scale = TS.F Then
                        Dim msg As String = ""
                        Value = Math.Round(Convert_F_to_C(Value, msg), 1)
                    ElseIf Global_Vars.gGlobalTempScaleF And Me.Scale = TS.C Then
                        Dim msg As String = ""
                        Value = Math.Round(Convert_C_to_F(Value, msg), 1)
                    End If

                    ' Triggers run only when the displayed value differs from the cached one, and
                    ' before the cache is updated so Increases and Decreases compare against the
                    ' old reading. DeviceTrigger returns at once for temperature events, so the
                    ' value checks come from CheckValueTrigger, once for this thermostat's name
                    ' and once for "Any Thermostat".
                    If Temperature <> Value Then

                        ' CInt rounds the value for the event text, half to even: 21.5 gives 22.
                        DeviceTrigger(Name, EVals.Temp, "Changed to", CInt(Value).ToString())

                        CheckValueTrigger(Name, Value, TempOrSetpoint.Temp, "")

                        CheckValueTrigger("Any Thermostat", Value, TempOrSetpoint.Temp, "")

                        If Value > Temperature Then
                            DeviceTrigger(Name, EVals.Temp, "Increases")
                        ElseIf Value < Temperature Then
                            DeviceTrigger(Name, EVals.Temp, "Decreases")
                        End If

                        Temperature = Value
                    End If


                ' Mode, operating state, fan mode and fan state replies all carry their value in
                ' byte 2; each case compares it to the cache, stores it, and raises a
                ' DeviceTrigger with the enum name only when it differs.
                Case &H40
                    tint = Command(2)
                    If Mode <> tint Then
                        Mode = tint
                        DeviceTrigger(Name, EVals.ModeSet, Mode.ToString())
                    End If
                Case &H42
                    tint = Command(2)
                    If ModeOperating <> tint Then
                        ModeOperating = tint
                        DeviceTrigger(Name, EVals.ModeOperating, ModeOperating.ToString)
                    End If
                Case &H44
                    tint = Command(2)
                    If FanMode <> tint Then
                        FanMode = tint
                        DeviceTrigger(Name, EVals.FanSet, FanMode.ToString)
                    End If

                Case &H45
                    tint = Command(2)

                    If FanOperating <> tint Then
                        FanOperating = tint
                        DeviceTrigger(Name, EVals.FanOperating, FanOperating.ToString)
                    End If

                Case &H43

                    ' Setpoint reply: byte 2 is the setpoint type, byte 3 the precision, scale and
                    ' size byte, and the value starts at byte 4, most significant byte first.
                    SPType = Command(2)
                    sz = New ZW_Constants.ZWSensor_PrecisionScaleSize
                    sz.Decode = Command(3)

                    scl = sz.Scale

                    If scl = 0 Then
                        Scale = TS.C
                    Else
                        Scale = TS.F
                    End If
                    Dim dochange As Boolean = False
                    ' Reads Size bytes big-endian after checking the frame is long enough; a short
                    ' frame is logged and Value stays 0 for the steps below.
                    Select Case sz.Size
                        Case 1
                            If Command.Length < 5 Then
                                Log("In ProcessCMD, Size is 1 starting at 4(5), but length is " & Command.Length.ToString(), LT.Normal)
                            Else
                                Value = Command(4)
                            End If

                        Case 2
                            If Command.Length < 6 Then
                                Log("In ProcessCMD, Size is 2 starting at 4(5), but length is " & Command.Length.ToString(), LT.Normal)
                            Else
                                ' Example with Size 2: bytes 00 D2 give 0 shifted left 8 plus 210,
                                ' that is 210; with precision 1 that becomes 21.0 below.
                                Value = CInt(Command(4)) << 8
                                Value = Value + Command(5)
                            End If

                        Case 4
                            If Command.Length < 8 Then
                                Log("In ProcessCMD, Size is 4 starting at 4(5), but length is " & Command.Length.ToString(), LT.Normal)
                            Else
                                Value = CInt(Command(4)) << 24
                                Value = Value + (CInt(Command(5)) << 16)
                                Value = Value + (CInt(Command(6)) << 8)
                                Value = Value + Command(7)
                            End If
                        Case Else
                            ' With a size other than 1, 2 or 4, the frame length decides: 5 bytes
                            ' give one value byte, 6 give two, 8 give four; any other length
                            ' leaves Value at 0.
                            Select Case Command.Length - 5
                                Case 0
                                    Value = Command(4)
                                Case 1
                                    Value = CInt(Command(4)) << 8
                                    Value = Value + Command(5)
                                Case 3
                                    Value = CInt(Command(4)) << 24
                                    Value = Value + (CInt(Command(5)) << 16)
                                    Value = Value + (CInt(Command(6)) << 8)
                                    Value = Value + Command(7)
                            End Select

                    End Select


                    If sz.Precision > 0 Then Value = Value / (10 ^ sz.Precision)
                    ' Now check for display in C or F

                    If Not Global_Vars.gGlobalTempScaleF And Me.Scale = TS.F Then
                        Dim msg As String = ""
                        Value = Math.Round(Convert_F_to_C(Value, msg), 1)
                    ElseIf Global_Vars.gGlobalTempScaleF And Me.Scale = TS.C Then
                        Dim msg As String = ""
                        Value = Math.Round(Convert_C_to_F(Value, msg), 1)
                    End If
                    ' Compares against the cache for that setpoint type before anything is stored;
                    ' types without a case never set dochange.
                    Select Case SPType
                        Case 1
                            If Me.HeatSet() <> Value Then dochange = True
                            ' When the node has no furnace setpoint (type 7) but offers Furnace
                            ' mode, the furnace cache mirrors every heat value reported.
                            If Not SetSupported(7) And ModeSupported(7) Then Me.GasSet = Value
                        Case 2
                            If Me.CoolSet() <> Value Then dochange = True
                        Case 7
                            If Me.GasSet() <> Value Then dochange = True
                        Case 8
                            If Me.DrySet() <> Value Then dochange = True
                        Case 9
                            If Me.WetSet() <> Value Then dochange = True
                        Case 10
                            If Me.AutoChgSet() <> Value Then dochange = True
                        Case 11
                            If Me.EnergySaverHeatSet() <> Value Then dochange = True
                        Case 12
                            If Me.EnergySaverCoolSet() <> Value Then dochange = True
                        Case 13
                            If Me.AwaySet() <> Value Then dochange = True

                    End Select


                    ' DeviceTrigger returns at once for setpoint events, so changes reach triggers
                    ' through CheckValueTrigger, with the mode name matching the setpoint type:
                    ' types 1, 2 and 7 to 13 share numbers with TM, such as 1 Heat, 2 Cool and 7
                    ' Furnace.
                    If dochange Then

                        ' The setpoint type travels as one character in front of the value text.
                        DeviceTrigger(Name, EVals.Setpoint, "Changed to", Chr(SPType) & Value.ToString())
                        Dim mstr As String = ""
                        tMode = CType(SPType, TM)
                        mstr = tMode.ToString()
                        CheckValueTrigger(Name, Value, TempOrSetpoint.Setpoint, mstr)

                        CheckValueTrigger("Any Thermostat", Value, TempOrSetpoint.Setpoint, mstr)
                    End If

                    ' Stores after the triggers; types with no case here (0, 3 to 6, 14 and 15)
                    ' are parsed but not stored.
                    Select Case SPType

                        Case 1
                            Me.HeatSet = Value
                        Case 2
                            Me.CoolSet = Value
                        Case 7
                            Me.GasSet = Value
                        Case 8
                            Me.DrySet = Value
                        Case 9
                            Me.WetSet = Value
                        Case 10
                            Me.AutoChgSet = Value
                        Case 11
                            Me.EnergySaverHeatSet = Value
                        Case 12
                            Me.EnergySaverCoolSet = Value
                        Case 13
                            Me.AwaySet = Value
                    End Select

            End Select
            Log("In ProcessCMD: Value=" & Value.ToString, LT.Debug)
        Catch ex As Exception
            Log("Error in ProcessCMD, Selecting Properties, " & ex.Message, LT.Normal)
        End Try

    End Function


    ''' <summary>
    ''' One reading for the thermostat itself plus one per extra sensor; Therm is ignored.
    ''' </summary>
    Public Function NTemps(ByVal Therm As Integer) As Integer
        'Return the number of temperature readings available for a given thermostat
        'Therm is 0 based index

        NTemps = Sensors + 1

    End Function

    ''' <summary>
    ''' True only for sensor 1, the thermostat's own reading; every other number returns the default
    ''' False.
    ''' </summary>
    Public Function SupportsStat(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the specified sensor is a thermostat reading

        If Sensor = 1 Then SupportsStat = True

    End Function

    ''' <summary>
    ''' The Therm and Sensor arguments of the Supports* properties are ignored; each reads or writes
    ''' one shared flag.
    ''' </summary>
    Public Property SupportsCoolSet(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the indicated thermostat supports a coolset

        Get
            SupportsCoolSet = SupportsCoolSet_
        End Get
        Set(ByVal value As Boolean)
            SupportsCoolSet_ = value
        End Set
    End Property

    Public Property SupportsDirect(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the indicated thermostat supports direct temperature mode

        Get
            SupportsDirect = SupportsDirect_
        End Get
        Set(ByVal value As Boolean)
            SupportsDirect_ = value
        End Set
    End Property

    Public Property SupportsHold(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the indicated thermostat supports hold mode

        Get
            SupportsHold = SupportsHold_
        End Get
        Set(ByVal value As Boolean)
            SupportsHold_ = value
        End Set
    End Property

    Public Property SupportsHoldOverride(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the indicated thermostat supports hold override mode

        Get
            SupportsHoldOverride = SupportsHoldOverride_
        End Get
        Set(ByVal value As Boolean)
            SupportsHoldOverride_ = value
        End Set
    End Property

    ''' <summary>
    ''' Two setbacks with a cool setpoint, one without, and -1 when direct mode is off; with the
    ''' default flags it returns 2.
    ''' </summary>
    Public Function NumSetbacks(ByVal Therm As Integer, ByVal Sensor As Integer) As Integer

        If SupportsDirect(Therm, Sensor) Then
            If SupportsCoolSet(Therm, Sensor) Then
                Return 2
            Else
                Return 1
            End If
        Else
            Return -1
        End If

    End Function

    Public Property SupportsAux(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        'return true if the indicated thermostat supports aux mode

        Get
            SupportsAux = SupportsAux_
        End Get
        Set(ByVal value As Boolean)
            SupportsAux_ = value
        End Set
    End Property

    Public Property SupportsOperating(ByVal Therm As Integer, Optional ByVal Sensor As Integer = 1) As Boolean
        'return true if the indicated thermostat supports operating mode

        Get
            SupportsOperating = SupportsOperating_
        End Get
        Set(ByVal value As Boolean)
            SupportsOperating_ = value
        End Set
    End Property

    Public Property SupportsFanMode() As Boolean
        'return true if the indicated thermostat supports fan mode

        Get
            SupportsFanMode = SupportsFanMode_
        End Get
        Set(ByVal value As Boolean)
            SupportsFanMode_ = value
        End Set
    End Property

    Public Property SupportsFanState() As Boolean
        'return true if the indicated thermostat supports fan state
        Get
            SupportsFanState = SupportsFanState_
        End Get
        Set(ByVal value As Boolean)
            SupportsFanState_ = value

        End Set
    End Property

    ''' <summary>
    ''' Same flag as ModeSupported(Index); the CAPI lists call it for each TM index.
    ''' </summary>
    Public ReadOnly Property SupportsZWaveMode(ByVal Index As Integer) As Boolean
        'return whether the given Z-Wave mode is supported

        Get


            SupportsZWaveMode = ModeSupported(Index)

        End Get

    End Property

    ''' <summary>
    ''' Sets the heating setpoint by one of three routes tried in order: in energy-save-heat mode it
    ''' caches and sends setpoint type 11; for the special device gZwave recognises or the
    ''' transmitter clsZwave recognises it queues the value on dv's wake-up queue; otherwise it
    ''' caches HeatSet and sends type 1. Returns 0 on success, 11 or 1 when the send fails, and the
    ''' default 0 after a logged exception.
    ''' </summary>
    Public Function CmdSetHeat(ByVal Therm As Integer, ByVal Temp As Double, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.CmdHeatSet, T= " & CStr(Therm) & "Temp= " & CStr(Temp), LT.Debug)

        Dim tqi As DeviceClass.zwave_wakeup_queue_item

        Try

            ' The cached mode, not the caller, decides whether the energy-save setpoint is the one
            ' changed.
            If Mode = TM.EnergySaveHeat Then
                EnergySaverHeatSet() = Temp
                If SendCMD(EVals.Setpoint, False, CStr(EnergySaverHeatSet()), 11) Then CmdSetHeat = 0 Else CmdSetHeat = 11
            ElseIf (gZwave.IsDanfossRETBZ(dv)) Or (clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv)) Then
                'Store Danfoss setpoint in device queue. Setpoint will be sent when RET BZ wakes up.
                If dv.zwave_wakeup_queue IsNot Nothing AndAlso dv.zwave_wakeup_queue.Count > 0 Then
                    'Remove any previously queued Danfoss setpoints from queue.

                    Dim tempq As New Queue

                    'Copy queue item to temporary queue.
                    Do
                        ' Drains the whole queue: earlier items of the setpoint type are dropped
                        ' with a monitor message, every other item goes to tempq in its original
                        ' order and is put back afterwards, so only the new setpoint stays
                        ' pending.
                        tqi = CType(dv.zwave_wakeup_queue.Dequeue(), DeviceClass.zwave_wakeup_queue_item)

                        If tqi.item_type = DeviceClass.zwave_wakeup_queue_item_types.SET_DANFOSS_HORSTMANN_TEMP Then
                            If gZwave.IsDanfossRETBZ(dv) Then
                                WriteMon("Z-Wave", "A previously queued temperature setpoint for Danfoss RET BZ (" & DeviceName(dv) & ") of " & tqi.Setpoint_Temp.ToString & " has been removed as it is being replaced with a new setpoint setting.", "")
                            ElseIf clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv) Then
                                WriteMon("Z-Wave", "A previously queued temperature setpoint for Horstmann HRT4-ZW (" & DeviceName(dv) & ") of " & tqi.Setpoint_Temp.ToString & " has been removed as it is being replaced with a new setpoint setting.", "")
                            End If
                        Else
                            tempq.Enqueue(tqi)
                        End If

                    Loop While dv.zwave_wakeup_queue.Count > 0

                    'Restore queue from temporary queue.
                    If tempq.Count > 0 Then
                        Do
                            tqi = CType(tempq.Dequeue(), DeviceClass.zwave_wakeup_queue_item)
                            dv.zwave_wakeup_queue.Enqueue(tqi)
                        Loop While tempq.Count > 0
                    End If
                End If

                ' The new item holds the node id in config_number, 1 in config_value and the
                ' requested temperature; HeatSet is not changed on this route.
                tqi = New DeviceClass.zwave_wakeup_queue_item

                tqi.item_type = DeviceClass.zwave_wakeup_queue_item_types.SET_DANFOSS_HORSTMANN_TEMP
                tqi.config_value = 1
                tqi.config_number = dv.zwave_nodeid
                tqi.Setpoint_Temp = Temp

                ' Creates the queue when the record has none yet.
                If dv.zwave_wakeup_queue Is Nothing Then dv.zwave_wakeup_queue = New Queue
                dv.zwave_wakeup_queue.Enqueue(tqi)

                ' The monitor message is skipped when the NO_LOG bit of misc is set.
                If (dv.misc And dvMISC.NO_LOG) <> 0 Then
                Else
                    If gZwave.IsDanfossRETBZ(dv) Then
                        WriteMon("Z-Wave", "Temperature setpoint for Danfoss RET BZ (" & DeviceName(dv) & ") has been set to " & Temp.ToString & " and will be sent to the thermostat when it wakes up.", "")
                    ElseIf clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv) Then
                        WriteMon("Z-Wave", "Temperature setpoint for Horstmann HRT4-ZW (" & DeviceName(dv) & ") has been set to " & Temp.ToString & " and will be sent to the thermostat when it wakes up.", "")
                    End If
                End If

                Return 0
            Else
                ' Setpoint type 1 is SendCMD's default SPNum.
                HeatSet() = Temp
                If SendCMD(EVals.Setpoint, False, CStr(HeatSet())) Then CmdSetHeat = 0 Else CmdSetHeat = 1
            End If

        Catch ex As Exception

            Log("Error in Thermostat.CmdHeatSet, " & ex.Message, LT.Normal)

        End Try


    End Function

    ''' <summary>
    ''' Caches and sends the cooling setpoint, as type 12 in energy-save-cool mode and type 2
    ''' otherwise. It returns 0 in every case, whatever the send result; TempI only appears in the
    ''' log.
    ''' </summary>
    Public Function CmdSetCool(ByVal Therm As Integer, ByVal Temp As Double, Optional ByVal Partition As Integer = 1) As Integer
        Dim TempI As Integer = CInt(Temp)
        Log("In Thermostat.CmdCoolSet, T= " & CStr(Therm) & "Temp= " & CStr(Temp) & " (" & TempI.ToString & ")", LT.Debug)

        'value verification here
        Try

            If Mode = TM.EnergySaveCool Then
                EnergySaverCoolSet() = Temp
                SendCMD(EVals.Setpoint, False, CStr(EnergySaverCoolSet()), 12)
            Else
                CoolSet() = Temp
                SendCMD(EVals.Setpoint, False, CStr(CoolSet()), 2)
            End If
        Catch ex As Exception
            Log("Error in Thermostat.CmdCoolSet, " & ex.Message, LT.Normal)

        End Try


    End Function

    ''' <summary>
    ''' Caches the value under the TM member matching SPNum, rounded to a whole number, then sends
    ''' the unrounded Temp as setpoint type SPNum. Example: Temp 21.6 with SPNum 2 caches CoolSet 22
    ''' and sends 21.6 to type 2, which SendCMD then encodes for the device. Values with no case
    ''' here are still sent when they are 1 to 13.
    ''' </summary>
    Public Function CmdSetZWaveSetpoint(ByVal Therm As Integer, ByVal Temp As Double, ByVal SPNum As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Dim TempI As Integer = CInt(Temp)
        Log("In Thermostat.CmdSetZWaveSetpoint, T= " & CStr(Therm) & "Temp= " & CStr(Temp) & " (" & TempI.ToString & "), SPNum=" & SPNum.ToString(), LT.Debug)

        'value verification here
        Try
            Select Case CType(SPNum, TM)

                Case TM.AutoChangeover
                    AutoChgSet = TempI
                Case TM.Away
                    AwaySet = TempI
                Case TM.Cool
                    CoolSet = TempI
                Case TM.DryAir
                    DrySet = TempI
                Case TM.EnergySaveCool
                    EnergySaverCoolSet = TempI
                Case TM.EnergySaveHeat
                    EnergySaverHeatSet = TempI
                Case TM.Furnace
                    GasSet = TempI
                    ' When the node has no furnace setpoint but does offer Furnace mode, the value
                    ' goes to setpoint type 1; GetAnySet and ProcessCMD follow the same rule.
                    If Not SetSupported(7) And ModeSupported(7) Then SPNum = 1
                Case TM.Heat
                    HeatSet = TempI
                Case TM.MoistAir
                    WetSet = TempI
            End Select
            SendCMD(EVals.Setpoint, False, CStr(Temp), SPNum)
        Catch ex As Exception
            Log("Error in Thermostat.CmdSetZWaveSetpoint, " & ex.Message, LT.Normal)

        End Try


    End Function

    ''' <summary>
    ''' Caches the mode and sends a mode set; the Mode parameter hides the property, hence Me.Mode.
    ''' Returns 0 whatever the send result.
    ''' </summary>
    Public Function CmdSetMode(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer

        Log("In Thermostat.CMDSetMode: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)

        Me.Mode = Mode
        SendCMD(EVals.ModeSet, False, Mode.ToString)


    End Function
    ''' <summary>
    ''' Same as CmdSetMode; HS_CmdSetZWaveMode below adds the no-queue choice.
    ''' </summary>
    Public Function CmdSetZWaveMode(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.CmdSetZWaveMode: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)
        Me.Mode = Mode
        SendCMD(EVals.ModeSet, False, Mode.ToString)
    End Function

    ''' <summary>
    ''' The empty argument keeps SendCMD's default SPNum of 1 so No_Queue lands in the NoQueue slot.
    ''' </summary>
    Friend Function HS_CmdSetZWaveMode(ByVal Therm As Integer, ByVal Mode As Integer, ByVal No_Queue As Boolean, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.CmdSetZWaveMode: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)
        Me.Mode = Mode
        SendCMD(EVals.ModeSet, False, Mode.ToString, , No_Queue)
    End Function

    ''' <summary>
    ''' Caches the fan mode and sends a fan mode set; returns 0 whatever the send result.
    ''' </summary>
    Public Function CmdSetFan(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.CmdSetFan: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)

        FanMode = Mode
        SendCMD(EVals.FanSet, False, Mode.ToString)

    End Function

    Public Function CmdSetZWaveFan(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.CmdSetZWaveFan: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)

        FanMode = Mode
        SendCMD(EVals.FanSet, False, Mode.ToString)
    End Function

    ''' <summary>
    ''' No_Queue is passed as SendCMD's NoQueue, so the set goes out through SendRawBytesLocal
    ''' rather than the queue.
    ''' </summary>
    Friend Function HS_CmdSetFan(ByVal Therm As Integer, ByVal Mode As Integer, ByVal No_Queue As Boolean, Optional ByVal Partition As Integer = 1) As Integer
        Log("In Thermostat.HS_CmdSetFan: Therm=" & Therm.ToString & " Mode=" & Mode.ToString & "Mode Type=" & Mode.GetType.ToString(), LT.Debug)

        FanMode = Mode
        SendCMD(EVals.FanSet, False, Mode.ToString, , No_Queue)
    End Function

    ''' <summary>
    ''' Sends nothing to the node and logs that hold mode is not supported; returns 0.
    ''' </summary>
    Public Function CmdSetHold(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        If SupportsHold(Number, Partition) Then
        End If

        Log("Hold mode is not supported.", LT.Normal)

    End Function

    ''' <summary>
    ''' Caches Value by setpoint number and sends it unrounded. For 1 and 2 the cache follows the
    ''' current mode (the energy-save caches in energy-save modes), but the frame still goes to type
    ''' 1 or 2; type 7 is redirected to 1 as in CmdSetZWaveSetpoint. Numbers without a case are sent
    ''' but not cached.
    ''' </summary>
    Public Function CmdSetSetPoint(ByVal Therm As Integer, ByVal Value As Double, ByVal SP As Integer) As Integer

        ' Here it is best to always use real temperature value, don't round the conversion
        Try
            Select Case SP
                Case 1
                    If Mode() = TM.EnergySaveHeat Then
                        EnergySaverHeatSet() = Value
                    Else
                        HeatSet() = Value
                    End If

                Case 2
                    If Mode() = TM.EnergySaveCool Then
                        EnergySaverCoolSet() = Value
                    Else
                        CoolSet() = Value
                    End If
                Case 7
                    GasSet() = Value
                    If Not SetSupported(7) And ModeSupported(7) Then SP = 1
                Case 8
                    DrySet() = Value
                Case 9
                    WetSet() = Value
                Case 10
                    AutoChgSet() = Value
            End Select
            SendCMD(EVals.Setpoint, False, CStr(Value), SP)
        Catch ex As Exception
            Log("Err" & ex.Message, LT.Normal)

        End Try

    End Function

    ''' <summary>
    ''' Same as CmdSetSetPoint, with No_Queue passed through to SendCMD.
    ''' </summary>
    Friend Function HS_CmdSetSetPoint(ByVal Therm As Integer, ByVal Value As Double, ByVal SP As Integer, ByVal No_Queue As Boolean) As Integer

        ' Here it is best to always use real temperature value, don't round the conversion
        Try
            Select Case SP
                Case 1
                    If Mode() = TM.EnergySaveHeat Then
                        EnergySaverHeatSet() = Value
                    Else
                        HeatSet() = Value
                    End If

                Case 2
                    If Mode() = TM.EnergySaveCool Then
                        EnergySaverCoolSet() = Value
                    Else
                        CoolSet() = Value
                    End If
                Case 7
                    GasSet() = Value
                    If Not SetSupported(7) And ModeSupported(7) Then SP = 1
                Case 8
                    DrySet() = Value
                Case 9
                    WetSet() = Value
                Case 10
                    AutoChgSet() = Value
            End Select
            SendCMD(EVals.Setpoint, False, CStr(Value), SP, No_Queue)
        Catch ex As Exception
            Log("Err" & ex.Message, LT.Normal)

        End Try

    End Function

    ''' <summary>
    ''' Lists one control per supported mode, labelled by GetModeString with the TM number as value.
    ''' GetNames counts the alias names AuxEmerg and Resume too, so the loop runs 0 to 15, exactly
    ''' the bounds of mvarModeSupported. An error ends the list early.
    ''' </summary>
    Public Function GetCAPIModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Dim c As New Queue(Of CAPIControl)

        Try
            For i As Integer = 0 To [Enum].GetNames(GetType(TM)).Length - 1
                If SupportsZWaveMode(i) Then
                    Dim sc As New CAPIControl
                    sc.mvarControlType = CAPIControl.CAPIControlType.ThermMode
                    sc.mvarControlLabel = GetModeString(i)
                    sc.mvarControlValue = i
                    c.Enqueue(sc)
                End If
            Next
        Catch
        End Try

        Return c.ToArray()
    End Function

    ''' <summary>
    ''' Routes through CmdSetZWaveMode; errors are swallowed.
    ''' </summary>
    Public Sub SetCAPIMode(ByVal Mode As Integer, ByVal Therm As Integer, Optional ByVal Part As Integer = 1)
        Try
            CmdSetZWaveMode(Therm, Mode, Part)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns an empty list when the node has no fan mode class; otherwise one control per flagged
    ''' TMF value 0 to 3.
    ''' </summary>
    Public Function GetCAPIFanModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Dim c As New Queue(Of CAPIControl)


        If Not SupportsFanMode Then
            Return (c.ToArray())
        End If
        For i As Integer = 0 To [Enum].GetNames(GetType(TMF)).Length - 1
            If FanModeSupported(i) Then
                Dim sc As New CAPIControl
                sc.mvarControlType = CAPIControl.CAPIControlType.ThermFan
                sc.mvarControlLabel = DisplayFanModeString(i)
                sc.mvarControlValue = i
                c.Enqueue(sc)
            End If
        Next

        Return (c.ToArray())

    End Function

    Public Sub SetCAPIFanMode(ByVal Mode As Integer, ByVal Therm As Integer, Optional ByVal Part As Integer = 1)
        Try
            CmdSetFan(Therm, Mode, Part)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Lists modes that are supported and have a setpoint label; modes for which GetSPModeString
    ''' gives empty text are left out.
    ''' </summary>
    Public Function GetCAPISPModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Dim c As New Queue(Of CAPIControl)
        Dim tstr As String = ""

        For i As Integer = 0 To [Enum].GetNames(GetType(TM)).Length - 1
            If SupportsZWaveMode(i) Then
                tstr = GetSPModeString(i)
                If Not String.IsNullOrEmpty(tstr) Then
                    Dim sc As New CAPIControl
                    sc.mvarControlType = CAPIControl.CAPIControlType.ThermSetpoint
                    sc.mvarControlLabel = tstr
                    sc.mvarControlValue = i
                    c.Enqueue(sc)
                End If
            End If
        Next

        Return c.ToArray()
    End Function

    ''' <summary>
    ''' Mode comes first here and becomes CmdSetZWaveSetpoint's SPNum; partition 1 is always used,
    ''' whatever Part holds.
    ''' </summary>
    Public Sub SetCAPISPMode(ByVal Mode As Integer, ByVal Temp As Double, ByVal Therm As Integer, Optional ByVal Part As Integer = 1)
        Try
            CmdSetZWaveSetpoint(Therm, Temp, Mode, 1)
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetTemp(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double
        GetTemp = Temperature()

    End Function

    Public Function GetHeatSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double
        GetHeatSet = HeatSet()


    End Function

    Public Function GetCoolSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double

        GetCoolSet = CoolSet()


    End Function

    ''' <summary>
    ''' Maps a TM mode number to its cached setpoint; Furnace reads the heat cache under the same
    ''' redirect rule used when setting, and modes without a setpoint return 0.
    ''' </summary>
    Public Function GetAnySet(ByVal Therm As Integer, ByVal SPNum As Integer, Optional ByVal Partition As Integer = 1) As Double

        Select Case CType(SPNum, TM)
            Case TM.AutoChangeover
                Return AutoChgSet
            Case TM.Away
                Return AwaySet
            Case TM.Cool
                Return CoolSet
            Case TM.DryAir
                Return DrySet
            Case TM.EnergySaveCool
                Return EnergySaverCoolSet
            Case TM.EnergySaveHeat
                Return EnergySaverHeatSet
            Case TM.Furnace
                If Not SetSupported(7) And ModeSupported(7) Then Return HeatSet
                Return GasSet
            Case TM.Heat
                Return HeatSet
            Case TM.MoistAir
                Return WetSet
            Case Else
                Return 0
        End Select

    End Function

    Public Function GetModeSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer

        GetModeSet = Mode()

    End Function

    Public Function GetFanMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer

        GetFanMode = FanMode()

    End Function

    Public Function GetCurrentFan(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer

        GetCurrentFan = FanOperating()

    End Function
    Public Function GetHoldMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer

        GetHoldMode = Hold()

    End Function

    Public Function GetCurrentMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer

        GetCurrentMode = ModeOperating()

    End Function

    ''' <summary>
    ''' Any operating state other than Idle counts as running.
    ''' </summary>
    Public Function GetOperating(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Boolean

        If ModeOperating() = TMO.Idle Then
            GetOperating = False
        Else
            GetOperating = True
        End If

    End Function
    ''' <summary>
    ''' Builds the HTML status string for dv from the caches: temperature and the current mode's
    ''' setpoint, the mode, operating state, fan mode, fan state and extra sensors, wrapped in a
    ''' table with an image chosen by stat type. The host string is written only when it differs
    ''' from the current one.
    ''' </summary>
    Public Sub UpdateDevices()
        Dim i As Integer
        Dim tstr, unitstr As String
        Try


            If dv Is Nothing Then Return

            ' The unit follows the device's reported scale; when the display is Celsius and the
            ' device Fahrenheit, ProcessCMD already converted the values, so the label becomes
            ' plain C.
            unitstr = "°" & CType(Scale, TS).ToString()
            If Not Global_Vars.gGlobalTempScaleF And Me.Scale = TS.F Then unitstr = "C"
            tstr = ""

            ' Temperature appears only for nodes with the multilevel sensor class other than the
            ' transmitter clsZwave recognises; the receiver clsZwave recognises shows neither
            ' temperature nor setpoint here.
            If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SensorMultilevel) And Not clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv) Then

                tstr = "Temperature: " & CStr(Temperature()) & unitstr & "<br>Setpoint (" & Mode.ToString() & "): "
            ElseIf clsZwave.IsHorstmann_HRT4ASRZW_Receiver(dv) Then

            Else
                tstr = "Setpoint (" & Mode.ToString() & "): "
            End If

            ' This changes the cached Mode itself, not only the text, before the mode is rendered
            ' below.
            If clsZwave.IsHorstmann_HRT4ZW_Transmitter(dv) Then
                'To be compatible, we have to set the mode manually to Heat.
                Mode = TM.Heat
            End If

            If clsZwave.IsHorstmann_HRT4ASRZW_Receiver(dv) Then
                tstr &= "Mode: " & Mode.ToString & "<br>"
            Else

                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ThermostatMode) Or dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ThermostatSetpoint) Then
                    ' Shows the cached setpoint matching the current mode; Auto shows heat and
                    ' cool together, AutoChangeover has no unit, and modes without a setpoint show
                    ' fixed text.
                    Select Case Mode

                        Case TM.Away
                            tstr &= AwaySet() & unitstr
                        Case TM.Auto
                            tstr &= "Heat: " & CStr(HeatSet()) & unitstr & " Cool: " & CStr(CoolSet()) & unitstr
                        Case TM.AutoChangeover
                            tstr &= AutoChgSet()
                        Case TM.Aux
                            tstr &= "Not Applicable"
                        Case TM.Cool
                            tstr &= CoolSet() & unitstr
                        Case TM.DryAir
                            tstr &= DrySet() & unitstr
                        Case TM.FanOnly
                            tstr &= "Not Applicable"
                        Case TM.Furnace
                            tstr &= GasSet() & unitstr
                        Case TM.Heat
                            tstr &= HeatSet() & unitstr
                        Case TM.MoistAir
                            tstr &= WetSet() & unitstr
                        Case TM.Off
                            tstr &= "Not Applicable"
                        Case TM.ResumeOperation
                            tstr &= "Not Applicable"
                        Case TM.EnergySaveHeat
                            tstr &= "Energy Save Heat"
                        Case TM.EnergySaveCool
                            tstr &= "Energy Save Cool"
                    End Select
                    tstr = tstr & "<BR>Mode: " & Mode.ToString() & "<br>"

                End If
            End If

            If gZwave.IsDanfossRETBZ(dv) Then
                ' we don't get other modes than mode from the Danfoss RETBZ (only mode 1: Heat or mode 0: Off)
            Else

                ' A line appears only when the node lists the class and, for operating and fan
                ' state, the matching flag is on.
                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ThermostatOperatingState) Then
                    If SupportsOperating(0, 0) Then
                        tstr &= "Mode (Operating): " & CType(ModeOperating, TMO).ToString() & "<br>"
                    End If
                End If

                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ThermostatFanMode) Then
                    tstr &= "Fan: " & CType(FanMode, TMF).ToString() & "<br>"
                End If

                If dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.ThermostatFanState) Then
                    If SupportsFanState Then
                        tstr &= "Fan(Operating): " & CType(FanOperating, TMFO).ToString()
                    End If
                End If

            End If

            ' Extra sensors are numbered from 2, so line i reads Sensor(i + 1); a missing number
            ' gives Nothing and its line is skipped by the empty Catch.
            For i = 1 To Sensors()
                Try
                    tstr &= "<br>" & Sensor(i + 1).Name() & ": " & Sensor(i + 1).Temperature()
                Catch ex As Exception
                End Try
            Next

            ' Stat type only picks the image; types without their own case use the default image.
            Select Case mvarStatType

                Case StatTypes.RCS

                    tstr = "<table><tr><td><img src='images/BravoBex/zstat.gif' align=absmiddle></td><td>" & tstr & "</td></tr></table>"


                Case StatTypes.CAM
                    tstr = "<table><tr><td><img src='images/BravoBex/ztt000.gif' align=absmiddle></td><td>" & tstr & "</td></tr></table>"

                Case StatTypes.HAI
                    tstr = "<table><tr><td><img src='images/BravoBex/hairc80.gif' align=absmiddle></td><td>" & tstr & "</td></tr></table>"

                Case StatTypes.WAYNE_DALTON
                    tstr = "<table><tr><td><img src='images/BravoBex/zwWDTC-20.gif' align=absmiddle></td><td>" & tstr & "</td></tr></table>"

                Case Else
                    tstr = "<table><tr><td><img src='images/BravoBex/zstat.gif' align=absmiddle></td><td>" & tstr & "</td></tr></table>"

            End Select

            If Global_Vars.hsiface.DeviceString(dv.hc & dv.dc) <> tstr Then Global_Vars.hsiface.SetDeviceString(dv.hc & dv.dc, tstr, True)

        Catch ex As Exception
            Log("Error in UpdateDevices, " & ex.Message, LT.Normal)

        End Try
    End Sub

    ''' <summary>
    ''' Marks dv as removed by setting misc bit 64, the bit the constructor clears, and iomisc to
    ''' "R"; nothing is sent to the node.
    ''' </summary>
    Public Sub RemoveDevices()


        Try

            If dv Is Nothing Then Exit Sub
            dv.misc = dv.misc Or 64
            dv.iomisc = "R"

        Catch ex As Exception
            Log("Error in RemoveDevices, " & ex.Message, LT.Normal)

        End Try

    End Sub

    ''' <summary>
    ''' Asks a listening node for its supported fan modes and decodes bits 0 to 3 of reply byte 2
    ''' into mvarFanModeSupported; the reply from byte 2 onward is also kept in SupportedFanModes.
    ''' Nodes that are not listeners are not asked.
    ''' </summary>
    Private Sub GetSupportedFanModes()
        Dim config As String
        Dim ModeSupportData() As Byte = Nothing
        Dim configparam() As Byte
        Dim i, MaxCount As Integer

        Try
            If gZwave.IsListener(dv) Then


                configparam = Zensys.ZWave.FrameGenerator.Zw_ThermostatFanModeSupportedGetFrame()

                ' Waits for a reply starting with class &H44; the extra byte array is passed to
                ' the sender as given.
                ModeSupportData = gZwave.SendRawBytes(NodeNumber, configparam, configparam.Length, True, &H44, New Byte() {5}, clsZwave.ZWSecureTrans.Undefined)

            End If

            ' With no reply, the listed manufacturer, type and product combination clears every
            ' fan flag; any other node gets Auto and FanOn and the method ends.
            If ModeSupportData Is Nothing Then
                If dv.zwave_MFG_ID = &H59 And dv.zwave_MFG_Prod_Type = &H1 And dv.zwave_MFG_Prod_ID = 3 Then

                    For i = 0 To mvarFanModeSupported.Length - 1
                        mvarFanModeSupported(i) = False
                    Next

                ElseIf dv.zwave_MFG_ID = &H59 And dv.zwave_MFG_Prod_Type = &H1 And dv.zwave_MFG_Prod_ID = 3 Then
                    For i = 0 To mvarFanModeSupported.Length - 1
                        mvarFanModeSupported(i) = False
                    Next
                Else
                    mvarFanModeSupported(0) = True
                    mvarFanModeSupported(1) = True
                    Exit Sub
                End If

            End If

            config = System.Text.Encoding.Default.GetString(ModeSupportData)

            ' An empty or ERROR text reply also falls back to Auto and FanOn.
            If config = "" Or config = "ERROR" Then
                Log("Error in GetSupportedFanModes for node " & NodeNumber.ToString() & ": Return was null", LT.Normal)
                'set some sort of default here
                mvarFanModeSupported(0) = True
                mvarFanModeSupported(1) = True
                Exit Sub
            End If

            ' Keeps every byte from index 2 on, so a reply of class, command and one bitmask byte
            ' gives a one-byte SupportedFanModes.
            If ModeSupportData.Length > 2 Then
                ReDim configparam(ModeSupportData.Length - 3)
                For i = 0 To configparam.Length - 1
                    configparam(i) = ModeSupportData(i + 2)
                Next

                MaxCount = configparam.Length - 1
                ReDim SupportedFanModes(MaxCount)
                For i = 0 To MaxCount
                    SupportedFanModes(i) = configparam(i)
                Next
            End If


            ' Bit n of byte 2 marks TMF value n: a bitmask of &H03 enables Auto and FanOn only.
            If ModeSupportData(2) And 1 Then
                mvarFanModeSupported(0) = True
            Else
                mvarFanModeSupported(0) = False
            End If
            If ModeSupportData(2) And 2 Then
                mvarFanModeSupported(1) = True
            Else
                mvarFanModeSupported(1) = False
            End If
            If ModeSupportData(2) And 4 Then
                mvarFanModeSupported(2) = True
            Else
                mvarFanModeSupported(2) = False
            End If
            If ModeSupportData(2) And 8 Then
                mvarFanModeSupported(3) = True
            Else
                mvarFanModeSupported(3) = False
            End If

        Catch ex As Exception
            Log("Error in GetSupportedFanModes(" & Erl() & "): " & ex.Message, LT.Normal)

        End Try


    End Sub


    ''' <summary>
    ''' Same pattern for thermostat modes: bits 0 to 7 of reply byte 2 mark TM values 0 to 7, and
    ''' bits 0 to 5 of byte 3 mark 8 to 13. Without a usable reply Off, Heat and Cool are assumed.
    ''' </summary>
    Private Sub GetSupportedModes()
        Dim config As String
        Dim ModeSupportData() As Byte = Nothing
        Dim configparam() As Byte
        Dim MaxCount, i As Integer

        Try

            If gZwave.IsListener(dv) Then

                configparam = Zensys.ZWave.FrameGenerator.Zw_ThermostatModeSupportedGetFrame()

                ModeSupportData = gZwave.SendRawBytes(NodeNumber, configparam, configparam.Length, True, &H40, New Byte() {5}, clsZwave.ZWSecureTrans.Undefined)

            End If

            If ModeSupportData Is Nothing Then
                mvarModeSupported(0) = True
                mvarModeSupported(1) = True
                mvarModeSupported(2) = True
                Exit Sub
            End If

            config = System.Text.Encoding.Default.GetString(ModeSupportData)

            If config = "" Or config = "ERROR" Then
                Log("Error in GetSupportedModes for node " & NodeNumber.ToString() & ": Return was null", LT.Normal)
                'set some sort of default here
                mvarModeSupported(0) = True
                mvarModeSupported(1) = True
                mvarModeSupported(2) = True




                Exit Sub
            End If

            If ModeSupportData.Length > 2 Then
                ReDim configparam(ModeSupportData.Length - 3)
                For i = 0 To configparam.Length - 1
                    configparam(i) = ModeSupportData(i + 2)
                Next

                MaxCount = configparam.Length - 1
                ReDim SupportedModes(MaxCount)
                For i = 0 To MaxCount
                    SupportedModes(i) = configparam(i)
                Next
            End If


            Log("GetSupportedModes: Return was : " & config, LT.Debug)

            ' Example: bytes 2 and 3 of &H87 and &H08 enable Off, Heat, Cool, Furnace and
            ' EnergySaveHeat.
            If ModeSupportData(2) And 1 Then
                mvarModeSupported(0) = True
            Else
                mvarModeSupported(0) = False
            End If
            If ModeSupportData(2) And 2 Then
                mvarModeSupported(1) = True
            Else
                mvarModeSupported(1) = False
            End If
            If ModeSupportData(2) And 4 Then
                mvarModeSupported(2) = True
            Else
                mvarModeSupported(2) = False
            End If
            If ModeSupportData(2) And 8 Then
                mvarModeSupported(3) = True
            Else
                mvarModeSupported(3) = False
            End If
            If ModeSupportData(2) And 16 Then
                mvarModeSupported(4) = True
            Else
                mvarModeSupported(4) = False
            End If
            If ModeSupportData(2) And 32 Then
                mvarModeSupported(5) = True
            Else
                mvarModeSupported(5) = False
            End If
            If ModeSupportData(2) And 64 Then
                mvarModeSupported(6) = True
            Else
                mvarModeSupported(6) = False
            End If
            If ModeSupportData(2) And 128 Then
                mvarModeSupported(7) = True
            Else
                mvarModeSupported(7) = False
            End If

            ' Byte 3 is read without a length check; a reply shorter than four bytes throws here,
            ' the Catch logs it, and the flags already decoded stay set.
            If ModeSupportData(3) And 1 Then
                mvarModeSupported(8) = True
            Else
                mvarModeSupported(8) = False
            End If
            If ModeSupportData(3) And 2 Then
                mvarModeSupported(9) = True
            Else
                mvarModeSupported(9) = False
            End If
            If ModeSupportData(3) And 4 Then
                mvarModeSupported(10) = True
            Else
                mvarModeSupported(10) = False
            End If
            If ModeSupportData(3) And 8 Then
                Log("Energy Save Heat mode supported", LT.Debug)
                mvarModeSupported(11) = True
            Else
                mvarModeSupported(11) = False
            End If
            If ModeSupportData(3) And 16 Then
                Log("Energy Save Cool mode supported", LT.Debug)
                mvarModeSupported(12) = True
            Else
                mvarModeSupported(12) = False
            End If
            If ModeSupportData(3) And 32 Then
                Log("Away mode supported", LT.Debug)
                mvarModeSupported(13) = True
            Else
                mvarModeSupported(13) = False
            End If


        Catch ex As Exception
            Log("Error in GetSupportedModes(" & Erl() & "): " & ex.Message, LT.Normal)

        End Try

    End Sub

    ''' <summary>
    ''' Decodes which setpoint types the node offers into mvarSetpoint. Unlike the mode and fan
    ''' routines it also asks nodes that are not listeners, and it substitutes fixed replies for two
    ''' cases: the special device gZwave recognises gets bitmask &amp;H02, setpoint 1 only; the
    ''' listed manufacturer combination gets &amp;H01, which sets none of the bits tested below.
    ''' </summary>
    Private Sub GetSupportedSets()
        Dim config As String
        Dim cmdFrame() As Byte
        Dim SetpointSupportData() As Byte
        Dim configparam() As Byte
        Dim MaxCount, i As Integer

        Try


            cmdFrame = Zensys.ZWave.FrameGenerator.Zw_ThermostatSetpointSupportedGetFrame()

            If Global_Vars.gZwave.IsDanfossRETBZ(dv) Then
                SetpointSupportData = New Byte() {&H43, &H5, &H2, &H0, &H0}
            ElseIf dv.zwave_MFG_ID = &H59 And dv.zwave_MFG_Prod_Type = &H1 And dv.zwave_MFG_Prod_ID = 3 Then
                SetpointSupportData = New Byte() {&H43, &H5, &H1, &H0, &H0}
            Else
                SetpointSupportData = gZwave.SendRawBytes(NodeNumber, cmdFrame, cmdFrame.Length, True, &H43, New Byte() {5}, clsZwave.ZWSecureTrans.Undefined)
            End If

            ' No reply, or an empty or ERROR text reply, assumes setpoint types 1 and 2.
            If SetpointSupportData Is Nothing Then
                mvarSetpoint(1) = True
                mvarSetpoint(2) = True
                Exit Sub
            End If

            config = System.Text.Encoding.Default.GetString(SetpointSupportData)

            If config = "" Or config = "ERROR" Then
                Log("Error in GetSupportedSets for node " & NodeNumber.ToString() & ": Return was null", LT.Normal)
                'set some sort of default here
                mvarSetpoint(1) = True
                mvarSetpoint(2) = True
                Exit Sub
            End If

            If SetpointSupportData.Length > 2 Then
                ReDim configparam(SetpointSupportData.Length - 3)
                For i = 0 To configparam.Length - 1
                    configparam(i) = SetpointSupportData(i + 2)
                Next

                MaxCount = configparam.Length - 1
                ReDim SupportedSetpoints(MaxCount)
                For i = 0 To MaxCount
                    SupportedSetpoints(i) = configparam(i)
                Next
            End If

            Log("GetSupportedSets: Return was : " & config, LT.Debug)

            ' In byte 2, bits 1, 2 and 7 mark setpoint types 1, 2 and 7; in byte 3, bit n marks
            ' type 8 + n for n from 0 to 4. Indices 3 to 6 and 13 are not touched here. Example:
            ' &H86 and &H01 enable types 1, 2, 7 and 8.
            If SetpointSupportData(2) And 2 Then
                mvarSetpoint(1) = True
            Else
                mvarSetpoint(1) = False
            End If
            If SetpointSupportData(2) And 4 Then
                mvarSetpoint(2) = True
            Else
                mvarSetpoint(2) = False
            End If

            If SetpointSupportData(2) And 128 Then
                mvarSetpoint(7) = True
            Else
                mvarSetpoint(7) = False
            End If
            If SetpointSupportData(3) And 1 Then
                mvarSetpoint(8) = True
            Else
                mvarSetpoint(8) = False
            End If
            If SetpointSupportData(3) And 2 Then
                mvarSetpoint(9) = True
            Else
                mvarSetpoint(9) = False
            End If
            If SetpointSupportData(3) And 4 Then
                mvarSetpoint(10) = True
            Else
                mvarSetpoint(10) = False
            End If
            If SetpointSupportData(3) And 8 Then
                mvarSetpoint(11) = True
            Else
                mvarSetpoint(11) = False
            End If
            If SetpointSupportData(3) And 16 Then
                mvarSetpoint(12) = True
            Else
                mvarSetpoint(12) = False
            End If


        Catch ex As Exception
            Log("Error in GetSupportedSets(" & Erl() & "): " & ex.Message, LT.Normal)

        End Try

    End Sub

    ''' <summary>
    ''' Serialises the thermostat as tab-separated fields: name, location, number, cool and heat
    ''' setpoints, mode as a number and node number, with a trailing tab. Each extra sensor then
    ''' adds name, number, correction, average flag and type joined by "ID" and closed by
    ''' "ID_SENSOR". A sensor that fails is skipped; any other error gives empty text.
    ''' </summary>
    Public Function GetSaveValues() As String
        Dim snsr As Sensor
        Dim i As Integer

        Try

            Dim s As String = Name & vbTab & Location & vbTab & Number & vbTab & CoolSet() & vbTab & HeatSet() & vbTab & CInt(Mode()) & vbTab & NodeNumber.ToString() & vbTab
            If Sensors = 0 Then Return s
            For i = 2 To Sensors + 1
                Try
                    snsr = Me.Sensor(i)
                    s = s & snsr.Name & "ID" & snsr.Number & "ID" & snsr.Correction & "ID" & snsr.InAverage & "ID" & snsr.Type & "ID_SENSOR"
                Catch ex As Exception

                End Try

            Next i
            Return s
        Catch ex As Exception
            Global_Vars.hsiface.WriteLog("ZWave Thermostats", "Error in GetSaveValues, " & ex.Message)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Only logs the index; nothing is read from the node.
    ''' </summary>
    Public Sub GetSensorVals(ByVal index As Integer)

        Try

            Log("In GetSensorVals, index = " & index, LT.Debug)

        Catch ex As Exception
            Log("Error in GetSensorVals, " & ex.Message, LT.Normal)

        End Try

    End Sub
    ''' <summary>
    ''' Raises trigger checks for a mode or fan change. Returns at once for Setpoint and Temp
    ''' events; for the others it fills one of the nine trigger values with EvVal, leaves the rest
    ''' "*", and checks the trigger string for this thermostat and for "Any Thermostat". Mode,
    ''' operating and fan events then check both again with "Changed to any" in the same slot, four
    ''' checks in all.
    ''' </summary>
    Public Sub DeviceTrigger(ByVal Stat As String, ByVal EvType As EVals, Optional ByVal EvVal As String = "*", Optional ByVal DataVal As String = "*")

        Dim SetVal As String
        Dim ModeVal As String
        Dim OpVal As String
        Dim FanVal As String
        Dim HoldVal As String
        Dim CoolVal As String
        Dim HeatVal As String
        Dim TempVal As String
        Dim SPVal As String

        Dim ThermName As String

        If EvType = EVals.Setpoint Then
            Exit Sub
        ElseIf EvType = EVals.Temp Then
            Exit Sub
        End If

        SetVal = "*"
        ModeVal = "*"
        OpVal = "*"
        FanVal = "*"
        HoldVal = "*"
        CoolVal = "*"
        HeatVal = "*"
        TempVal = "*"
        SPVal = "*"

        Try

            ' Slots in BuildTriggerValues' argument order: ModeSet fills the first, ModeOperating
            ' the second, FanSet the third and FanOperating the fourth.
            Select Case EvType
                Case EVals.ModeSet
                    SetVal = EvVal
                Case EVals.ModeOperating
                    ModeVal = EvVal
                Case EVals.FanSet
                    OpVal = EvVal
                Case EVals.FanOperating
                    FanVal = EvVal
                Case EVals.Setpoint
                    CoolVal = EvVal
                    HoldVal = Mid(DataVal, 1, 1)
                    HeatVal = Mid(DataVal, 2)
                    Select Case Asc(HoldVal)
                        Case TM.Heat
                            HoldVal = TM.Heat.ToString()
                        Case TM.AutoChangeover
                            HoldVal = TM.AutoChangeover.ToString()
                        Case TM.MoistAir
                            HoldVal = TM.MoistAir.ToString()
                        Case TM.Cool
                            HoldVal = TM.Cool.ToString()
                        Case TM.DryAir
                            HoldVal = TM.DryAir.ToString()
                        Case TM.Furnace
                            HoldVal = TM.Furnace.ToString()
                        Case TM.Aux
                            HoldVal = TM.Aux.ToString()
                        Case TM.Away
                            HoldVal = TM.Away.ToString()
                        Case TM.EnergySaveCool
                            HoldVal = TM.EnergySaveCool.ToString()
                        Case TM.EnergySaveHeat
                            HoldVal = TM.EnergySaveHeat.ToString()
                    End Select
                Case EVals.Temp
                    TempVal = EvVal
                    SPVal = DataVal

            End Select

            ' Fields are joined with Chr(2): the plug-in name, the trigger name, the thermostat
            ' name and the packed values.
            ThermName = "ZWave Thermostats" & Chr(2) & "ZWave Thermostats Trigger" & Chr(2) & Stat & Chr(2) & BuildTriggerValues(SetVal, ModeVal, OpVal, FanVal, HoldVal, CoolVal, HeatVal, TempVal, SPVal)

            Global_Vars2.gHSPI.CheckTrigger(ThermName)

            ThermName = "ZWave Thermostats" & Chr(2) & "ZWave Thermostats Trigger" & Chr(2) & "Any Thermostat" & Chr(2) & BuildTriggerValues(SetVal, ModeVal, OpVal, FanVal, HoldVal, CoolVal, HeatVal, TempVal, SPVal)
            Global_Vars2.gHSPI.CheckTrigger(ThermName)

            If EvType = EVals.FanOperating Or EvType = EVals.FanSet Or EvType = EVals.Hold Or EvType = EVals.ModeOperating Or EvType = EVals.ModeSet Then
                Select Case (EvType)
                    Case EVals.FanOperating
                        FanVal = "Changed to any"
                    Case EVals.FanSet
                        OpVal = "Changed to any"
                    Case EVals.ModeOperating
                        ModeVal = "Changed to any"
                    Case EVals.ModeSet
                        SetVal = "Changed to any"
                End Select
                ThermName = "ZWave Thermostats" & Chr(2) & "ZWave Thermostats Trigger" & Chr(2) & Stat & Chr(2) & BuildTriggerValues(SetVal, ModeVal, OpVal, FanVal, HoldVal, CoolVal, HeatVal, TempVal, SPVal)

                Global_Vars2.gHSPI.CheckTrigger(ThermName)

                ThermName = "ZWave Thermostats" & Chr(2) & "ZWave Thermostats Trigger" & Chr(2) & "Any Thermostat" & Chr(2) & BuildTriggerValues(SetVal, ModeVal, OpVal, FanVal, HoldVal, CoolVal, HeatVal, TempVal, SPVal)
                Global_Vars2.gHSPI.CheckTrigger(ThermName)
            End If

        Catch ex As Exception
            Log("Error in DeviceTrigger, " & ex.Message, LT.Normal)

        End Try


    End Sub

    ''' <summary>
    ''' Runs an action string laid out like GetAction's output on this thermostat: field 3 is the
    ''' action, field 4 the mode, fan mode or setpoint name, field 5 the temperature. Field 2, the
    ''' thermostat name, is only logged. A valid action sends one set command and then polls to read
    ''' the result back; a missing field throws and is logged.
    ''' </summary>
    Public Sub TriggerAction(ByVal actionstr As String)

        Dim sx() As String = Split(actionstr, Chr(2))
        Dim EA As EVals
        Dim j, tint As Integer
        Dim isValid, FoundVal As Boolean
        Dim Value As String = ""
        FoundVal = False
        isValid = False

        Try


            Select Case sx(3)
                Case "Set Mode"
                    Log("Setting " & sx(2) & " mode to " & sx(4), LT.Normal)

                    EA = EVals.ModeSet
                    FoundVal = False

                    ' Display names from GetModeString are tried first; the enum names GetAction
                    ' writes are the fallback table below.
                    For j = 0 To [Enum].GetNames(GetType(TM)).Length - 1
                        If sx(4).Trim() = GetModeString(j) Then
                            FoundVal = True
                            Value = j.ToString()
                            Exit For
                        End If
                    Next


                    isValid = True

                    If Not FoundVal Then

                        Select Case sx(4)

                            Case TM.Off.ToString()
                                Value = 0
                            Case TM.Heat.ToString()
                                Value = 1
                            Case TM.Cool.ToString()
                                Value = 2
                            Case TM.Auto.ToString()
                                Value = 3
                            Case TM.Aux.ToString()
                                Value = 4
                            Case TM.ResumeOperation.ToString()
                                Value = 5
                            Case TM.FanOnly.ToString()
                                Value = 6
                            Case TM.Furnace.ToString()
                                Value = 7
                            Case TM.DryAir.ToString()
                                Value = 8
                            Case TM.MoistAir.ToString()
                                Value = 9
                            Case TM.AutoChangeover.ToString()
                                Value = 10
                            Case TM.EnergySaveHeat.ToString()
                                Value = 11
                            Case TM.EnergySaveCool.ToString()
                                Value = 12
                            Case TM.Away.ToString()
                                Value = 13
                            Case Else
                                isValid = False
                        End Select
                    End If

                Case "Set Fan Mode"
                    Log("Setting " & sx(2) & " fan to " & sx(4), LT.Normal)

                    EA = EVals.FanSet
                    FoundVal = False

                    For j = 0 To [Enum].GetNames(GetType(TMF)).Length - 1
                        If sx(4).Trim() = GetFanModeString(j) Then
                            FoundVal = True
                            Value = j.ToString()
                            Exit For
                        End If
                    Next

                    isValid = True

                    If Not FoundVal Then

                        Select Case sx(4)
                            Case TMF.Auto.ToString()
                                Value = 0
                            Case TMF.AutoHigh.ToString()
                                Value = 2
                            Case TMF.FanOn.ToString()
                                Value = 1
                            Case TMF.OnHigh.ToString()
                                Value = 3
                            Case Else
                                isValid = False
                        End Select
                    End If

                ' Example: fields "Set Setpoint", "Cool", "24" give setpoint type 2 and send "24",
                ' which SendCMD reads in the display scale.
                Case "Set Setpoint"
                    Log("Setting " & sx(2) & " " & sx(4) & " setpoint to " & sx(5), LT.Normal)

                    EA = EVals.Setpoint
                    FoundVal = False

                    For j = 0 To [Enum].GetNames(GetType(TM)).Length - 1
                        If sx(4).Trim() = GetModeString(j) Then
                            FoundVal = True
                            tint = j
                            Exit For
                        End If
                    Next

                    isValid = True

                    If Not FoundVal Then

                        Select Case sx(4)

                            Case TM.Heat.ToString()
                                tint = 1
                            Case TM.AutoChangeover.ToString()
                                tint = 10
                            Case TM.MoistAir.ToString()
                                tint = 9
                            Case TM.Cool.ToString()
                                tint = 2
                            Case TM.DryAir.ToString()
                                tint = 8
                            Case TM.Furnace.ToString()
                                tint = 7
                            Case TM.Away.ToString()
                                tint = 13
                            Case TM.EnergySaveCool.ToString()
                                tint = 12
                            Case TM.EnergySaveHeat.ToString()
                                tint = 11
                            Case Else
                                isValid = False
                        End Select
                    End If
                    Value = sx(5)
            End Select

            If isValid = True Then

                ' tint stays 0 for mode and fan actions; SendCMD ignores SPNum for those.
                SendCMD(EA, False, Value, tint)

                Poll()

            End If

        Catch ex As Exception
            Log("Error in TriggerAction, " & ex.Message, LT.Normal)
        End Try


    End Sub

    ''' <summary>
    ''' Builds the six-field action string TriggerAction and DecipherAction read: action group name,
    ''' an empty field, thermostat name, action type, the mode or fan mode as its enum name, and
    ''' Temp as text. Example: ("Hall", "Set Setpoint", 2, 24) gives the fields "ZWave Thermostats
    ''' Actions", "", "Hall", "Set Setpoint", "Cool", "24" joined by Chr(2). Other action types
    ''' leave field 4 unset.
    ''' </summary>
    Friend Function GetAction(ByVal ThermName As String, ByVal ActionType As String, ByVal Mode As Integer, Optional ByVal Temp As Double = 0) As String

        Dim Action(5) As String

        'ActionType "Set Mode", "Set Setpoint", "Set Fan Mode"
        Action(0) = "ZWave Thermostats Actions"
        Action(1) = ""

        Action(2) = ThermName
        Action(3) = ActionType

        Action(5) = Temp.ToString()
        Try
            Select Case Action(3)
                Case "Set Mode", "Set Setpoint"
                    Dim x As TM

                    x = CType(Mode, TM)
                    Action(4) = x.ToString

                Case "Set Fan Mode"
                    Dim x As TMF
                    x = CType(Mode, TMF)
                    Action(4) = x.ToString()
            End Select

            Return Join(Action, Chr(2))
        Catch ex As Exception
            Log("Error in GetAction, " & ex.Message, LT.Normal)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Reverses an action string into its ByRef arguments: the thermostat found in gStatColl by
    ''' name, the action type, the mode number and the temperature. Each early exit leaves the
    ''' arguments as the caller passed them, and a name matching no display string leaves Mode
    ''' unchanged. For Set Setpoint a missing field 5 throws inside the Try and sets Temp to -1.
    ''' </summary>
    Friend Sub DecipherAction(ByVal ActionStr As String, ByRef Therm As Thermostat, ByRef ActionType As String, ByRef Mode As Integer, ByRef Temp As Double)
        Dim ts As String
        Dim found As Boolean
        Dim st As Thermostat = Nothing

        If String.IsNullOrEmpty(ActionStr) Then
            Exit Sub
        End If

        Dim tokens As String() = Split(ActionStr, Chr(2))

        ' Make sure you have all the parts you need to decipher the action, otherwise exit going with
        ' what we already have
        If tokens.Length < 4 Then
            Exit Sub
        End If

        If String.IsNullOrEmpty(tokens(3)) Then
            Exit Sub
        End If

        If tokens(3) = "Set Setpoint" Then
            If tokens.Length < 5 Then
                Exit Sub
            End If
        End If

        If String.IsNullOrEmpty(tokens(2)) Then

            Exit Sub
        End If

        found = False
        ' The first thermostat whose Name matches wins.
        For Each st In gStatColl
            If st.Name = tokens(2) Then
                'Found object based on name in action string
                Therm = st
                found = True
                Exit For
            End If
        Next

        If Not found Then
            'Therm object was not found, didn't change anything
            Exit Sub
        End If

        ' Retrieve Device Action Type
        ActionType = tokens(3)

        Select Case ActionType

            ' Thermostat Fan Setting
            Case "Set Fan Mode"

                For i As Integer = 0 To [Enum].GetNames(GetType(TMF)).Length - 1

                    If tokens(4).Trim() = GetFanModeString(i) Then

                        ' changing fan mode settings
                        Mode = i
                        Exit For

                    End If

                Next

                ' Thermostat Mode Settings (Heat, Cool, Auto ...)
            Case "Set Mode"

                For i As Integer = 0 To [Enum].GetNames(GetType(TM)).Length - 1
                    If tokens(4).Trim() = GetModeString(i) Then
                        ' changing mode settings
                        Mode = i
                        Exit For

                    End If
                Next

                ' Thermostat Setpoints (Heat, Cool, Furnace, Dry Air, Away...
            Case "Set Setpoint"

                ' Setpoint names are matched against GetSPModeString, skipping modes that have no
                ' setpoint label.
                For i As Integer = 0 To [Enum].GetNames(GetType(TM)).Length - 1
                    ts = GetSPModeString(i)
                    If Not String.IsNullOrEmpty(ts) Then
                        If tokens(4).Trim() = ts Then
                            Mode = i
                            Exit For
                        End If
                    End If
                Next i

                Try
                    Temp = Val(tokens(5).Trim())
                Catch ex As Exception
                    Temp = -1
                End Try

        End Select

    End Sub


    ''' <summary>
    ''' Replaces control characters 1 to 31 with their number in angle brackets so frames and
    ''' separators stay readable: Chr(2) shows as &lt;2&gt; and a tab as &lt;9&gt;. Debug messages
    ''' go to a separate log type and only when gDebug allows them; other levels are always written.
    ''' Logging errors are swallowed.
    ''' </summary>
    Friend Sub Log(ByVal Msg As String, Optional ByVal type As LT = LT.Normal)

        Dim i As Integer

        Try

            For i = 1 To 31
                Msg = Replace(Msg, Chr(i), "<" & i.ToString() & ">")
            Next i

            If gDebug And type = LT.Debug Then
                Global_Vars.hsiface.WriteLog("ZWave Thermostats DEBUG", Msg)
            ElseIf Not (type = LT.Debug) Then
                Global_Vars.hsiface.WriteLog("ZWave Thermostats", Msg)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Only chooses the status image in UpdateDevices.
    ''' </summary>
    Public Enum StatTypes
        RCS = 0
        CAM = 1
        INTERMATIC = 2
        WAYNE_DALTON = 3
        HAI = 4
        None = 5
    End Enum

    ''' <summary>
    ''' Thermostat mode numbers as sent in mode frames; setpoint types reuse the same numbers for
    ''' modes that have a setpoint. AuxEmerg and Resume are aliases, so ToString on 4 or 5 may give
    ''' either name.
    ''' </summary>
    <Serializable()> Public Enum TM
        Off = 0
        Heat = 1
        Cool = 2
        Auto = 3
        Aux = 4
        ResumeOperation = 5
        FanOnly = 6
        Furnace = 7
        DryAir = 8
        MoistAir = 9
        AutoChangeover = 10
        EnergySaveHeat = 11
        EnergySaveCool = 12
        Away = 13
        AuxEmerg = Aux : [Resume] = ResumeOperation ' the names the status page and ZWTherm_Util read
    End Enum

    ''' <summary>
    ''' Fan mode numbers; bit n of the supported-fan-modes bitmask maps to value n.
    ''' </summary>
    <Serializable()> Public Enum TMF
        Auto = 0
        FanOn = 1
        AutoHigh = 2
        OnHigh = 3
    End Enum

    <Serializable()> Public Enum TMFO
        Idle = 0
        Low = 1
        High = 2
    End Enum

    <Serializable()> Public Enum TMFS
        Idle = 0
        Low = 1
        High = 2
    End Enum

    <Serializable()> Public Enum TMH
        Normal = 0
        Hold = 1
    End Enum

    ''' <summary>
    ''' Operating state numbers read from byte 2 of the operating-state reply; Heat, Cool and VentOn
    ''' are aliases.
    ''' </summary>
    <Serializable()> Public Enum TMO
        Idle = 0
        Heating = 1
        Cooling = 2
        FanOnly = 3
        PendingHeat = 4
        PendingCool = 5
        Vent = 6
        Heat = Heating : Cool = Cooling : VentOn = Vent ' the names the status page reads
    End Enum

    ''' <summary>
    ''' Matches the scale bits of the replies: 0 Celsius, 1 Fahrenheit; Fahrenheit is an alias of F.
    ''' </summary>
    <Serializable()> Public Enum TS
        F = 1
        C = 0
        Fahrenheit = F ' the name the status page reads
    End Enum

    ''' <summary>
    ''' Fan modes and fan states under the names the status page reads (same values as TMF and TMFO).
    ''' </summary>
    <Serializable()> Public Enum TFM
        Auto = TMF.Auto : [On] = TMF.FanOn : AutoHigh = TMF.AutoHigh : OnHigh = TMF.OnHigh
    End Enum

    <Serializable()> Public Enum TFS
        Idle = TMFO.Idle : OnLow = TMFO.Low : OnHigh = TMFO.High
    End Enum

    ''' <summary>
    ''' The setpoint precision/scale/size of a setpoint type (the status page reads HS(Mode)).
    ''' </summary>
    Public ReadOnly Property HS(ByVal Index As Integer) As ZW_Constants.ZWSensor_PrecisionScaleSize
        Get
            ' Resolves to the public Integer overload, so an index outside 0 to 15 gives Nothing.
            Return SetpointConfig(Index)
        End Get
    End Property

End Class
End Namespace
