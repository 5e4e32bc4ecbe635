' Plugin entry object the host calls to run Z-Wave thermostats. InitIO registers the web pages and
' the configuration-change callback, loads temperature limits and flags from the INI file, and
' starts ConvertDevices on a background thread to build gStatColl from the host's thermostat
' devices. After that, HSEvent and CheckThermExists push device references into a queue that
' HandleDeviceAddedDeleted drains under StatLock, adding and removing Thermostat objects so the
' collection follows the host's device list. The Cmd and Get members find a thermostat by its
' Number through StatObj, forward the call to it, and notify another plugin through PokeHSTouch
' after changes. The Condition members describe and evaluate event conditions against the same
' collection, and GenPage, BuildPage and PagePut serve the settings page and save it through
' SaveAllValues. InitIO must run first, because GenPage reads DevThread and the other members rely
' on gStatColl.
Option Strict Off
Option Explicit On
Imports Scheduler.Classes
Imports System.Threading
Imports System.Text

Namespace HSPI_ZWAVETHERM
''' <summary>
''' Inheriting MarshalByRefObject lets the host call this object by reference across an
''' application-domain boundary, so calls reach this one instance and its fields rather than a copy.
''' </summary>
<Serializable()> Public Class HSPI
    Inherits MarshalByRefObject

    '
    '  Declaration Section
    '

    ' Public variables required by HomeSeer
    Public link, linktext As String

    ''' <summary>
    ''' Set together with link and linktext in InitIO to describe the configuration page that
    ''' GenPage and PagePut serve; the status page texts are set on sp instead.
    ''' </summary>
    Public page_title As String

    Private Const mvarVersion As String = "2.5.0.53"    'Interface version

    'miscellaneous varibles
    Dim lPairs As Integer 'pairs returned from a config web page
    ''' <summary>
    ''' PagePut fills tPair and lPairs through GetFormData and reads only entries 0 to lPairs-1;
    ''' both are class fields, so each post overwrites what the previous one left.
    ''' </summary>
    Dim tPair() As pair 'holds name-value 'pairs returned from a config web page

    Dim RThread As Thread 'thread to poll any thermostats that have not been polled in a while
    ''' <summary>
    ''' Runs ConvertDevices and is started once from InitIO; GenPage reads its ThreadState to tell
    ''' whether the thermostat list is still being built, and ShutdownIO aborts it.
    ''' </summary>
    Dim DevThread As Thread
    ''' <summary>
    ''' Set to True whenever HandleDeviceAddedDeleted creates a new thermostat.
    ''' </summary>
    Dim ForcePollNow As Boolean
    ''' <summary>
    ''' Device references waiting to be checked by HandleDeviceAddedDeleted. The non-generic Queue
    ''' holds Objects, so Dequeue results are converted back to Integer on assignment; every enqueue
    ''' in this class happens under StatLock.
    ''' </summary>
    Dim DeviceAddedDeletedColl As New Queue
    Dim HDAD_Thread As Thread
    ''' <summary>
    ''' Guards DeviceAddedDeletedColl and changes to gStatColl for HSEvent, CheckThermExists,
    ''' HandleDeviceAddedDeleted and ConvertDevices. SyncLock is re-entrant for the thread that
    ''' already holds it, so HSEvent and CheckThermExists can hold it and then call
    ''' HandleDeviceAddedDeleted, which takes it again, without deadlocking.
    ''' </summary>
    Private ReadOnly StatLock As New Object

    ''' <summary>
    ''' Cached late-bound plugin object that PokeHSTouch notifies. It stays Nothing until a lookup
    ''' succeeds and is reset to Nothing whenever a call on it throws, so the next poke looks it up
    ''' again.
    ''' </summary>
    Dim HSTouch As Object = Nothing
    ''' <summary>
    ''' Host devices that pass the thermostat filter in HSThermCount; that function replaces the
    ''' list with a new one on every call, so the contents reflect only the latest enumeration.
    ''' </summary>
    Friend HSTherms As New List(Of DeviceClass)

    ''' <summary>
    ''' This method supports HS2 in the plugin install/update screens.
    ''' </summary>
    Public Function name() As String
        Return "ZWave Thermostats"
    End Function

    Public Function Capabilities() As Integer
        'let HomeSeer know which events this plugin will handle
        Return 16 + 4

    End Function

    'Return version of the Plug-In
    Public ReadOnly Property Version() As String
        Get
            Version = mvarVersion
        End Get
    End Property

    Public Sub RegisterCallback(ByRef frm As Object)
        Try
            Dim a As Object = hsiface
        Catch ex As Exception

        End Try
    End Sub

    Public Function AccessLevel() As Integer
        Return 1
    End Function

    Public Function SupportsHS2() As Boolean
        Return True
    End Function
    Public Function InterfaceStatus() As Integer
        ' Reports the status InitIO stored: ERR_NONE when all three setup blocks ran without an
        ' exception, ERR_INIT otherwise.
        Return gInterfaceStatus
    End Function

    Public Function HSCOMPort() As Boolean
        'return true if this plugin uses the HS-specified com port
        Return False
    End Function

    'Initialize Input/Output variables and start up thread
    Public Sub InitIO(ByVal port As Long)

        ' gIOEnabled is set at the end of InitIO and cleared first in ShutdownIO, so a second
        ' InitIO call is ignored until ShutdownIO has run.
        If (gIOEnabled) Then Exit Sub      ' make sure we do this only once

        ' Collects the messages of exceptions from the three independent Try blocks below. A
        ' failure in one block does not stop the next from running, and a non-empty msg changes
        ' only the reported status.
        Dim msg As String = ""
        Log("Entering InitIO", LT.Debug)

        Try

            link = "ZWStat_config"
            linktext = "ZWave Thermostats Configuration"
            page_title = "ZWave Thermostats Configuration"
            ' The configuration link uses the link, linktext and page_title of this instance, so
            ' those are assigned first; the status link is then described on sp with PlugRef
            ' pointing back here.
            hsiface.RegisterConfigLink(Me, "ZWave Thermostats")
            sp.link = "ZWStat_status"
            sp.linktext = "ZWave Thermostats Status"
            sp.page_title = "ZWave Thermostats Status"
            sp.PlugRef = Me
            hsiface.RegisterLinkEx(sp, "ZWave Thermostats")
            Log("Web Pages registered Successfully", LT.Debug)
            ' Subscribing to event type 32 makes the host call HSEvent with the
            ' configuration-change parameters that its Case 32 branch handles.
            hsiface.RegisterEventCB(32, Me) ' configuration change events

        Catch ex As Exception
            msg &= ex.Message
        End Try

        Try
            ' The INI values are strings, converted implicitly under Option Strict Off when
            ' assigned through the Integer properties below, which write the ZWTherm_Util fields.
            ' The defaults are 40 to 90 for Fahrenheit and 5 to 32 for Celsius. A non-numeric
            ' entry throws, and every later setting in this block then keeps its previous value.
            gAbsMinTempF = hsiface.GetINISetting("Settings", "gAbsMinTempF", "40", "ZWave Thermostats.ini")
            gAbsMaxTempF = hsiface.GetINISetting("Settings", "gAbsMaxTempF", "90", "ZWave Thermostats.ini")
            gAbsMinTempC = hsiface.GetINISetting("Settings", "gAbsMinTempC", "5", "ZWave Thermostats.ini")
            gAbsMaxTempC = hsiface.GetINISetting("Settings", "gAbsMaxTempC", "32", "ZWave Thermostats.ini")
            ' CBool accepts the text True or False that SaveAllValues writes, so the default
            ' strings match the stored format.
            gDebug = CBool(hsiface.GetINISetting("Settings", "gDebug", "False", "ZWave Thermostats.ini"))
            gZWErrorsDisabled = CBool(hsiface.GetINISetting("Settings", "gZWErrorsDisabled", "True", "ZWave Thermostats.ini"))

            Log("Loaded Thermostat Data Successfully", LT.Debug)
        Catch ex As Exception
            msg &= ex.Message
        End Try

        Try
            ' gStatColl is a 1-based VB Collection, emptied here before ConvertDevices refills it
            ' on DevThread; code elsewhere indexes it from 1 to Count.
            gStatColl = New Microsoft.VisualBasic.Collection
            ' ConvertDevices runs in the background and InitIO returns without waiting, so
            ' gStatColl can be empty or partly filled just after startup; GenPage shows a wait
            ' page until this thread has stopped.
            DevThread = New Thread(AddressOf ConvertDevices)
            DevThread.Start()
            Log("Starting Thermostat Collection Initialization", LT.Debug)
        Catch ex As Exception
            msg &= ex.Message
        End Try

        If msg = "" Then
            gInterfaceStatus = interface_status_values.ERR_NONE
        Else
            Log("Error in InitIO: " & msg, LT.Normal)
            gInterfaceStatus = interface_status_values.ERR_INIT
        End If
        ' Set even when msg is non-empty, so a failed startup still counts as initialised and
        ' HSEvent will process events.
        gIOEnabled = True
    End Sub

    Public Sub ShutdownIO()

        ' Cleared first so that HSEvent stops accepting events while the threads are being
        ' aborted.
        gIOEnabled = False

        Try
            ' Thread.Abort raises ThreadAbortException inside the running thread; ConvertDevices
            ' and HSThermCount catch it, so an abort during conversion ends without logging an
            ' error.
            If Not RThread Is Nothing Then RThread.Abort()
            If Not DevThread Is Nothing Then DevThread.Abort()
            ' Settings are written before gStatColl is dropped. Any exception here, including one
            ' from the aborts, skips the remaining steps silently.
            SaveAllValues()
            gStatColl = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Entry point for host events. parms(0) carries the event type; for type 32 with parms(1)
    ''' equal to 0, parms(3) carries the device reference that is queued and checked. A reference of
    ''' 0, or one that does not convert to Integer, ends the call, and negative references are
    ''' ignored.
    ''' </summary>
    Public Sub HSEvent(ByVal parms() As Object)

        If Not (gIOEnabled) Then Exit Sub

        Dim tEvent As Integer

        Dim Selected As Boolean = True
        If parms Is Nothing Then Exit Sub
        If parms.Length < 1 Then Exit Sub
        Dim ch As Integer

        Try
            Try
                ' Debug dump of every parameter. Concatenating a value that cannot become a string
                ' throws, and the inner Catch absorbs it so event handling continues.
                For ch = 0 To parms.Length - 1
                    Log("HS Event Debug : P" & ch & " = " & parms(ch), LT.Debug)
                Next

            Catch ex As Exception

            End Try

            Try
                ' If parms(0) does not convert, tEvent stays 0 and matches no Case, so the event
                ' is dropped.
                tEvent = CInt(parms(0))
            Catch ex As Exception
            End Try
            Dim DevRef As Integer
            Select Case tEvent
                Case 32 ' configuration change
                    ' parms(1) is compared late-bound; if parms has fewer than two entries, the
                    ' index error lands in the outer Catch and is logged.
                    If (parms(1) = 0) Then
                        Try
                            DevRef = CInt(parms(3))
                            If DevRef = 0 Then Exit Sub
                        Catch ex As Exception
                            Log("Error processing HSEvent data, exiting HSEvent", LT.Debug)
                            Exit Sub
                        End Try
                        If (DevRef > 0) Then
                            Try
                                ' The reference is queued and handled while StatLock is held. If
                                ' HandleDeviceAddedDeleted reports False, it is tried once more
                                ' after wait(2), still inside the lock, so other callers of
                                ' StatLock wait for both attempts; the second result is not
                                ' checked.
                                SyncLock StatLock
                                DeviceAddedDeletedColl.Enqueue(DevRef)
                                If Not HandleDeviceAddedDeleted() Then
                                    wait(2)
                                    HandleDeviceAddedDeleted()
                                End If
                                End SyncLock
                            Catch ex As Exception
                            End Try
                        End If
                    End If

            End Select

        Catch ex As Exception
            Log("Error in HSEvent: " & ex.Message, LT.Debug)
        End Try

    End Sub

    ''' <summary>
    ''' Queues one device reference and runs the same check as HSEvent under StatLock, but without
    ''' the retry; the Boolean result is discarded.
    ''' </summary>
    Public Sub CheckThermExists(ByVal dvRef As Integer)

        SyncLock StatLock
            DeviceAddedDeletedColl.Enqueue(dvRef)
            HandleDeviceAddedDeleted()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Parameterless wrapper that runs HandleDeviceAddedDeleted and swallows any exception,
    ''' matching the shape of a ThreadStart-style call.
    ''' </summary>
    Private Sub HandleDeviceAddedDeleted_Proc()
        Try
            HandleDeviceAddedDeleted()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Drains DeviceAddedDeletedColl and reconciles gStatColl with the host. It first appends the
    ''' reference of every existing thermostat, so each call revalidates all of them as well as the
    ''' newly queued ones: with thermostats on refs 10 and 11 and HSEvent having queued 25, the
    ''' order is 25, 10, 11. For each reference it scans thermostats for ones to remove, then looks
    ''' the reference up among host devices and creates a thermostat if the device qualifies and no
    ''' thermostat shares its ref or node. Returns True once the queue is drained, False if an
    ''' exception escaped.
    ''' </summary>
    Private Function HandleDeviceAddedDeleted() As Boolean
        Dim dv As DeviceClass = Nothing
        SyncLock StatLock
        Try

            ' Both containers are created on demand, so this can run after ShutdownIO has set
            ' gStatColl to Nothing.
            If DeviceAddedDeletedColl Is Nothing Then DeviceAddedDeletedColl = New Queue
            If gStatColl Is Nothing Then gStatColl = New Microsoft.VisualBasic.Collection

            Dim DevRef As Integer
            Dim s As Thermostat = Nothing
            Dim iD As Integer
            If gStatColl.Count > 0 Then
                For i As Integer = 1 To gStatColl.Count
                    s = CType(gStatColl.Item(i), Thermostat)

                    If Not s Is Nothing Then
                        Try
                            ' s.dv.ref throws when s.dv is Nothing; that thermostat is then not
                            ' queued for revalidation here, though the inner scan below can still
                            ' remove it.
                            DeviceAddedDeletedColl.Enqueue(s.dv.ref)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If

            While DeviceAddedDeletedColl.Count > 0
                DevRef = DeviceAddedDeletedColl.Dequeue()
                If gStatColl.Count > 0 Then
                    For iD = 1 To gStatColl.Count
                        s = CType(gStatColl.Item(iD), Thermostat)
                        If Not s Is Nothing Then
                            Try
                                'see if a thermostat that has been added to the config no longer has a corresponding 
                                'HomeSeer device
                                If s.dv Is Nothing And Not hsiface.AppStarting(False) Then
                                    Log("Removing Thermostat because device was deleted from HomeSeer: Node " & s.NodeNumber.ToString, LT.Normal)
                                    ' After RemoveThermostat the collection has shrunk and numbers
                                    ' have shifted, so Continue While abandons this For loop and
                                    ' the add check for the current reference and moves on to the
                                    ' next queued one.
                                    RemoveThermostat(s.Number)
                                    Continue While

                                End If

                                Try
                                    ' A node that no longer exists in the gZwave node table
                                    ' removes the thermostat; any exception from this lookup is
                                    ' swallowed and the check is skipped.
                                    If Not gZwave.zwave1.ZWNodes(s.NodeNumber).Exists Then
                                        Log("Removing Thermostat because the Node ID no longer exists in the network: Node " & s.NodeNumber.ToString, LT.Normal)
                                        RemoveThermostat(s.Number)
                                        Continue While
                                    End If
                                Catch ex As Exception

                                End Try

                                'See if a HomeSeer Device has been renamed...
                                If s.dv.ref = DevRef Then
                                    'This devivce was possibly renamed

                                    'Skipped if the Thermostat has already indicated that it has been deleted
                                    If Not s.dv Is Nothing Then
                                        'Skipped if the Thermostat node number has been changed
                                        If ZW_Constants.InvalidNode(s.dv.zwave_nodeid) Then
                                            Log("Removing Thermostat because the Node ID in HomeSeer is invalid: Node " & s.NodeNumber.ToString, LT.Normal)
                                            RemoveThermostat(s.Number)
                                            Continue While
                                        End If
                                    End If

                                    ' For the thermostat whose device ref equals the queued one,
                                    ' the device is fetched afresh from the host; a failed or
                                    ' empty lookup is treated as a deletion.
                                    dv = Nothing
                                    Try
                                        dv = hsiface.GetDeviceByRef(DevRef)
                                    Catch ex As Exception
                                        dv = Nothing
                                    End Try
                                    If dv Is Nothing Then
                                        ' s.dv is cleared before removal so the thermostat no
                                        ' longer points at the deleted device.
                                        s.dv = Nothing
                                        Log("Removing Thermostat because device was deleted from HomeSeer: Node " & s.NodeNumber.ToString, LT.Normal)
                                        RemoveThermostat(s.Number)
                                        Continue While
                                    End If
                                    ' The device still exists, so processing of this reference
                                    ' stops here; when the device is found, a reference that
                                    ' belongs to an existing thermostat skips the add path below.
                                    If Not s.dv Is Nothing Then
                                        Continue While
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                    Next
                End If
                ' Host devices are looked up by the key K followed by the reference, for example
                ' K25 for ref 25; a failed lookup leaves dv as Nothing and nothing is added.
                dv = Nothing
                Try
                    dv = CType(Global_Lists.DeviceListSL.Item("K" & DevRef.ToString), DeviceClass)
                Catch ex As Exception
                    dv = Nothing
                End Try
                If Not dv Is Nothing Then
                    If (dv.misc And 4096) <> 0 Then ' thermostat flag
                        ' A device qualifies when its generic type is thermostat or its command
                        ' class is the thermostat mode class; Or evaluates both operands.
                        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Or _
                            dv.ZWave_CommandClass = Zensys.ZWave.CommandClasses.Types.THERMOSTATMODE Then

                            ' Devices flagged by the gZwave exclusion check called here are
                            ' skipped and never become thermostats on this path.
                            If gZwave.IsDanfossANYTHING(dv) Then
                                Continue While
                            End If

                            If dv.zwave_nodeid > 0 Then
                                'This is a thermostat with a valid Node ID
                                Dim ThermExists As Boolean = False
                                ' A thermostat counts as already present when it has the same
                                ' device ref or the same node id, so a second device on a node
                                ' that already has a thermostat, for example another device on
                                ' node 7, is not added again.
                                If gStatColl.Count > 0 Then
                                    For iD = 1 To gStatColl.Count
                                        s = CType(gStatColl.Item(iD), Thermostat)
                                        If Not s Is Nothing Then
                                            If s.dv.ref = dv.ref Then
                                                ThermExists = True
                                                Exit For
                                            ElseIf s.dv.zwave_nodeid = dv.zwave_nodeid Then
                                                ThermExists = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                If Not ThermExists Then 'The thermostat was not yet added to our configuration
                                    Log("Found Thermostat: " & dv.Name, LT.Debug)
                                    Dim ThermIndex As Integer
                                    ' NextThermIndex returns 0 when it fails, and nothing is
                                    ' created in that case.
                                    ThermIndex = NextThermIndex()
                                    Dim location As String
                                    If ThermIndex > 0 Then
                                        ' The location falls back from location to location2 to an
                                        ' empty string; an exception while reading them keeps
                                        ' whatever value had been reached.
                                        location = ""
                                        Try
                                            location = dv.location
                                            If location Is Nothing Then location = dv.location2
                                            If location Is Nothing Then location = ""
                                        Catch ex As Exception

                                        End Try
                                        CreateThermostat(ThermIndex, location, dv)
                                        ForcePollNow = True
                                    End If
                                End If

                            End If
                        End If

                    End If
                End If

            End While
            ' Leaves the queue empty for the next call.
            DeviceAddedDeletedColl.Clear()
            Return True
        Catch ex As Exception
            ' When an exception escapes, references already dequeued are lost, but any still in
            ' the queue stay there and are processed by the next call; HSEvent responds to this
            ' False by retrying once.
            Return False
        End Try
        End SyncLock
    End Function

    'Called when this device is controlled by the local web interface
    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Integer, ByVal value As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal voice_command As String, ByVal host As String)
    End Sub
    Public Sub ButtonPress(ByVal button_name As String)
    End Sub
    ''' <summary>
    ''' The module's ActionTrigger object (ZWTherm_Util.ActionTrigger) that the forwards below call;
    ''' without it the name would bind to the ActionTrigger class itself.
    ''' </summary>
    Private ReadOnly Property ActionTrigger() As HSPI_ZWAVETHERM.ActionTrigger
        Get
            Return ZWTherm_Util.ActionTrigger
        End Get
    End Property

    ''' <summary>
    ''' This and the action and trigger members below forward unchanged to the ActionTrigger object
    ''' returned by the property above.
    ''' </summary>
    Public Function SupportsActionUI() As Boolean
        Return ActionTrigger.SupportsActionUI
    End Function

    Public Function ActionUI(ByVal action_str As String) As String
        Return ActionTrigger.ActionUI(action_str)
    End Function
    Public Sub TriggerAction(ByVal actionstr As String)
        ActionTrigger.TriggerAction(actionstr)
    End Sub
    Public Function ActionUIFormat(ByVal action As String) As String

        Return ActionTrigger.ActionUIFormat(action)

    End Function


    Public Function ValidateActionUI(ByVal actionstr As String) As String
        Return ActionTrigger.ValidateActionUI(actionstr)
    End Function
    Public Function ValidateTriggerUI(ByVal trigstr As String) As String
        Return ActionTrigger.ValidateTriggerUI(trigstr)
    End Function
    Public Function SupportsTriggerUI() As Boolean
        Return ActionTrigger.SupportsTriggerUI
    End Function

    Public Function TriggerUI(ByVal trig_str As String) As String
        Return ActionTrigger.TriggerUI(trig_str)
    End Function

    Public Function TriggerUIFormat(ByVal trig As String) As String
        Return ActionTrigger.TriggerUIFormat(trig)
    End Function

    ''' <summary>
    ''' Returning True tells the host to use ConditionUI, ConditionUIFormat and ConditionCheck below
    ''' for event conditions.
    ''' </summary>
    Public Function SupportsConditionUI() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Values run from 1 to 17 in declaration order. Each name, with underscores replaced by
    ''' spaces, is the condition label that ConditionUI emits and ConditionCheck matches against
    ''' stored text, so renaming or reordering members changes which stored conditions still match.
    ''' </summary>
    Enum ConditionTypes
        Temperature_Is_At_LeastF = 1
        Temperature_Is_At_MostF
        Mode_Is
        Mode_Operating_Is
        Fan_Mode_Is
        Fan_Operating_Is
        Hold_Is
        Heat_Setpoint_Is_At_LeastF
        Heat_Setpoint_Is_At_MostF
        Cool_Setpoint_Is_At_LeastF
        Cool_Setpoint_Is_At_MostF
        Temperature_Is_At_LeastC
        Temperature_Is_At_MostC
        Heat_Setpoint_Is_At_LeastC
        Heat_Setpoint_Is_At_MostC
        Cool_Setpoint_Is_At_LeastC
        Cool_Setpoint_Is_At_MostC
    End Enum

    ''' <summary>
    ''' ConditionUI passes Thermostat.TS values to TemperatureValues, not values of this nested
    ''' enum.
    ''' </summary>
    Public Enum TS
        F = 1
        C = 0
    End Enum
    ''' <summary>
    ''' Builds the editor description for condition ID as tab-separated fields, with rows separated
    ''' by vbCr. The first row holds the label, the value 1, an empty field, the prompt Thermostat:
    ''' and each named thermostat; the second row holds the prompt for the chosen condition and its
    ''' choices. For ID 3 the first field is Mode Is and the second-row prompt is Mode is:. IDs
    ''' outside 1 to 17, and any exception, give an empty string.
    ''' </summary>
    Public Function ConditionUI(ByVal ID As Integer) As String
        Dim code As String = ""
        Try

            Dim temp As String = ""
            ' Assigning an Integer to the enum does not check the range, so unknown IDs are caught
            ' by Case Else below rather than by this Try.
            Dim ConTypes As ConditionTypes = ID

            Try
                ConTypes = ID
            Catch ex As Exception

                code = ""
                Return code
            End Try

            code = Replace(ConTypes.ToString, "_", " ") & vbTab & _
                            CStr(1) & vbTab & _
                            temp & vbTab & "Thermostat:"

            ' The loop is bounded by gStats and indexes gStatColl late-bound from 1; thermostats
            ' with an empty name are left out of the list.
            For i As Integer = 1 To gStats
                If gStatColl(i).Name <> "" Then
                    code = code & vbTab & gStatColl(i).name
                End If
            Next

            code = code & vbCr & vbTab & vbTab

            Select Case ID

                Case ConditionTypes.Temperature_Is_At_LeastF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Temperature (F) is at Least:" & _
                        TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab
                Case ConditionTypes.Temperature_Is_At_MostF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Temperature (F) is at Most:" & _
                       TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab

                Case ConditionTypes.Temperature_Is_At_LeastC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Temperature (C) is at Least:" & _
                           TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab
                Case ConditionTypes.Temperature_Is_At_MostC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Temperature (C) is at Most:" & _
                       TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab

                Case ConditionTypes.Mode_Is
                    code = code & CStr(1) & vbTab & temp & vbTab & "Mode is:"
                    ' Every index from 0 to the number of Thermostat.TM names minus one is shown
                    ' through GetModeString; the operating and fan lists below follow the same
                    ' pattern with their own enums.
                    For i2 As Integer = 0 To [Enum].GetNames(GetType(Thermostat.TM)).Length - 1
                        code = code & vbTab & GetModeString(i2)
                    Next
                    code = code & vbCr & vbTab & vbTab
                Case ConditionTypes.Mode_Operating_Is
                    code = code & CStr(1) & vbTab & temp & vbTab & "Mode(operating) is:"
                    For i2 As Integer = 0 To [Enum].GetNames(GetType(Thermostat.TMO)).Length - 1
                        code = code & vbTab & GetModeOperatingString(i2)
                    Next
                    code = code & vbCr & vbTab & vbTab
                Case ConditionTypes.Fan_Mode_Is
                    code = code & CStr(1) & vbTab & temp & vbTab & "Fan Mode is:"
                    For i2 As Integer = 0 To [Enum].GetNames(GetType(Thermostat.TMF)).Length - 1
                        code = code & vbTab & GetFanModeString(i2)
                    Next
                    code = code & vbCr & vbTab & vbTab

                Case ConditionTypes.Fan_Operating_Is
                    code = code & CStr(1) & vbTab & temp & vbTab & "Fan(operating) is:"
                    For i2 As Integer = 0 To [Enum].GetNames(GetType(Thermostat.TMFO)).Length - 1
                        code = code & vbTab & GetFanModeOperatingString(i2)
                    Next
                    code = code & vbCr & vbTab & vbTab
                Case ConditionTypes.Hold_Is
                    code = code & CStr(1) & vbTab & temp & vbTab & "Hold is:"
                    Dim lbound As Integer = 0
                    ' Hold values are walked as enum values from 0 upward. An enum value with no
                    ' named member gives its number from ToString, and those numeric strings are
                    ' skipped, so only named hold states are listed.
                    Dim ubound As Thermostat.TMH = [Enum].GetNames(GetType(Thermostat.TMH)).Length() - 1
                    Dim i2 As Thermostat.TMH

                    For i2 = lbound To ubound
                        If i2.ToString <> "" And Not IsNumeric(i2.ToString) Then code = code & vbTab & i2.ToString

                    Next
                    code = code & vbCr & vbTab & vbTab

                Case ConditionTypes.Heat_Setpoint_Is_At_LeastF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Heat setpoint (F) is at least:" & _
                    TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab
                Case ConditionTypes.Heat_Setpoint_Is_At_MostF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Heat setpoint (F) is at most:" & _
                    TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab
                Case ConditionTypes.Cool_Setpoint_Is_At_LeastF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Cool setpoint (F) is at least:" & _
                    TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab
                Case ConditionTypes.Cool_Setpoint_Is_At_MostF
                    code = code & CStr(1) & vbTab & temp & vbTab & "Cool setpoint (F) is at most:" & _
                    TemperatureValues(Thermostat.TS.F) & vbCr & vbTab & vbTab

                Case ConditionTypes.Heat_Setpoint_Is_At_LeastC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Heat setpoint (C) is at least:" & _
                    TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab
                Case ConditionTypes.Heat_Setpoint_Is_At_MostC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Heat setpoint (C) is at most:" & _
                    TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab
                Case ConditionTypes.Cool_Setpoint_Is_At_LeastC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Cool setpoint (C) is at least:" & _
                    TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab
                Case ConditionTypes.Cool_Setpoint_Is_At_MostC
                    code = code & CStr(1) & vbTab & temp & vbTab & "Cool setpoint (C) is at most:" & _
                    TemperatureValues(Thermostat.TS.C) & vbCr & vbTab & vbTab


                ' Unknown condition IDs produce an empty string.
                Case Else

                    code = ""
                    Return code
            End Select

            Return code
        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in ConditionUI: " & ex.Message)
            code = ""
        End Try
        Return code
    End Function

    ''' <summary>
    ''' Splits the stored condition on Chr(2) and uses element 2 as the thermostat name, element 1
    ''' as the label and element 3 as the value. For parts x, Mode Is, Upstairs, Heat the result is
    ''' ZWave Thermostats Condition: Upstairs Mode Is Heat. Fewer than four parts raise an index
    ''' error, and the error text is returned instead.
    ''' </summary>
    Public Function ConditionUIFormat(ByVal Cond As String) As String
        Try
            Dim results As String
            Dim data1() As String

            data1 = Split(Cond, Chr(2))

            results = "ZWave Thermostats" & " Condition: " & _
                data1(2) & " " & data1(1) & " " & data1(3)

            Return results
        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in ConditionUIFormat: " & ex.Message)
            Return "Error in ConditionUIFormat: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Finds the thermostat whose Name equals element 2, then the condition whose label equals
    ''' element 1, and compares the thermostat's current value with element 3. Numeric conditions
    ''' use CDbl of element 3: Temperature Is At LeastF with 70 is True when Temperature is 72. Each
    ''' F and C variant compares the same stored property against the number without conversion. A
    ''' missing thermostat, no matching label, a false comparison or any exception gives False.
    ''' </summary>
    Public Function ConditionCheck(ByVal Cond As String) As Boolean
        Try
            Dim ConType As ConditionTypes
            Dim data() As String = Split(Cond, Chr(2))
            Dim s As Thermostat = Nothing
            For i As Integer = 1 To gStats
                If gStatColl(i).Name = data(2) Then
                    s = CType(gStatColl.Item(i), Thermostat)
                    Exit For
                End If
            Next
            If s Is Nothing Then
                hsiface.WriteLog("ZWave Thermostats", "Error, could not find thermostat: " & data(2))
                Return False
            End If
            ' The loop covers every enum value from the first member to the last; a comparison
            ' that fails does not return, so the loop runs out and False follows.
            For ConType = ConditionTypes.Temperature_Is_At_LeastF To ConditionTypes.Cool_Setpoint_Is_At_MostC
                If Replace(ConType.ToString, "_", " ") = data(1) Then

                    Select Case ConType 'search for the condition
                        Case ConditionTypes.Cool_Setpoint_Is_At_LeastF
                            If s.CoolSet >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Cool_Setpoint_Is_At_MostF
                            If s.CoolSet <= CDbl(data(3)) Then
                                Return True
                            End If

                        Case ConditionTypes.Cool_Setpoint_Is_At_LeastC
                            If s.CoolSet >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Cool_Setpoint_Is_At_MostC
                            If s.CoolSet <= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Fan_Mode_Is
                            ' Mode-style conditions compare the ToString of the thermostat's value
                            ' with the stored text.
                            If s.FanMode.ToString = data(3) Then
                                Return True
                            End If
                        Case ConditionTypes.Fan_Operating_Is
                            If s.FanOperating.ToString = data(3) Then
                                Return True
                            End If
                        Case ConditionTypes.Heat_Setpoint_Is_At_LeastF
                            If s.HeatSet >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Heat_Setpoint_Is_At_MostF
                            If s.HeatSet <= CDbl(data(3)) Then
                                Return True
                            End If

                        Case ConditionTypes.Heat_Setpoint_Is_At_LeastC
                            If s.HeatSet >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Heat_Setpoint_Is_At_MostC
                            If s.HeatSet <= CDbl(data(3)) Then
                                Return True
                            End If


                        Case ConditionTypes.Hold_Is
                            If s.Hold.ToString = data(3) Then
                                Return True
                            End If
                        Case ConditionTypes.Mode_Is
                            If s.Mode.ToString = data(3) Then
                                Return True
                            End If
                        Case ConditionTypes.Mode_Operating_Is
                            If s.ModeOperating.ToString = data(3) Then
                                Return True
                            End If
                        Case ConditionTypes.Temperature_Is_At_LeastF
                            If s.Temperature >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Temperature_Is_At_MostF
                            If s.Temperature <= CDbl(data(3)) Then
                                Return True
                            End If

                        Case ConditionTypes.Temperature_Is_At_LeastC
                            If s.Temperature >= CDbl(data(3)) Then
                                Return True
                            End If
                        Case ConditionTypes.Temperature_Is_At_MostC
                            If s.Temperature <= CDbl(data(3)) Then
                                Return True
                            End If

                    End Select
                End If


            Next

            Return False
        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in ConditionCheck: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Count of the thermostat collection. On an exception, such as gStatColl being Nothing after
    ''' ShutdownIO, the error is logged and the Integer default 0 is returned.
    ''' </summary>
    Public Function NThermostats() As Integer
        Try
            Return gStatColl.Count
        Catch ex As Exception
            Log("Error in HSPI.NThermostats, " & ex.Message, LT.Normal)
        End Try
    End Function
    ''' <summary>
    ''' The wrappers from here on resolve the thermostat with StatObj, which matches on the Number
    ''' field and returns Nothing when none matches. The member call on Nothing then throws, the
    ''' Catch logs it, and the function returns its type's default: 0, False, 0.0, or Nothing for
    ''' arrays and CAPI lists.
    ''' </summary>
    Public Function NTemps(ByVal Therm As Integer) As Integer
        Try
            Return StatObj(Therm).NTemps(Therm)
        Catch ex As Exception
            Log("Error in HSPI.NTemps, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportsStat(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsStat(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsStat, " & ex.Message, LT.Normal)
        End Try
    End Function

    Public Function SupportsCoolSet(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsCoolSet(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupposrtsCoolSet, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportsDirect(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsDirect(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsDirect, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportsHold(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsHold(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsHold, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportsHoldOverride(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsHoldOverride(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsHoldOverride, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function NumSetbacks(ByVal Therm As Integer, ByVal Sensor As Integer) As Integer
        Try
            Return StatObj(Therm).NumSetbacks(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.NumSetBacks, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportsAux(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsAux(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsAux, " & ex.Message, LT.Normal)
        End Try
    End Function

    Public Function SupportsOperating(ByVal Therm As Integer, ByVal Sensor As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsOperating(Therm, Sensor)
        Catch ex As Exception
            Log("Error in HSPI.SupportsOperating, " & ex.Message, LT.Normal)
        End Try
    End Function
    ''' <summary>
    ''' Only the mode is passed on; StatObj has already selected the thermostat.
    ''' </summary>
    Public Function SupportsZWaveMode(ByVal Therm As Integer, ByVal Mode As Integer) As Boolean
        Try
            Return StatObj(Therm).SupportsZWaveMode(Mode)
        Catch ex As Exception
            Log("Error in HSPI.SupportsZWaveMode, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function SupportedModes(ByVal Therm As Integer) As Byte()
        Try
            Return StatObj(Therm).SupportedModes

        Catch ex As Exception
            Log("Error in HSPI.SupportedModes, " & ex.Message, LT.Normal)
        End Try
        Return Nothing
    End Function
    Public Function SupportedFanModes(ByVal Therm As Integer) As Byte()
        Try
            Return StatObj(Therm).SupportedFanModes
        Catch ex As Exception
            Log("Error in HSPI.SupportedFanModes, " & ex.Message, LT.Normal)
        End Try
        Return Nothing
    End Function
    Public Function SupportedSetpoints(ByVal Therm As Integer) As Byte()
        Try
            Return StatObj(Therm).SupportedSetpoints
        Catch ex As Exception
            Log("Error in HSPI.SupportedSetpoints, " & ex.Message, LT.Normal)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' PokeHSTouch runs only when the forward succeeded, because it sits inside the Try; the other
    ''' Cmd wrappers follow the same order.
    ''' </summary>
    Public Function CmdSetHeat(ByVal Therm As Integer, ByVal Temp As Double, Optional ByVal Partition As Integer = 1) As Integer
        Log("In HSPI.CmdHeatSet, T= " & Therm & "Temp= " & Temp, LT.Debug)
        Try
            CmdSetHeat = StatObj(Therm).CmdSetHeat(Therm, Temp, Partition)
            PokeHSTouch()
        Catch ex As Exception
            Log("Error in HSPI.CmdHEatSet, " & ex.Message, LT.Normal)
        End Try
    End Function
    ''' <summary>
    ''' Forwards to CmdSetSetPoint on the thermostat, like CmdSetSetPoint below, but logs the call
    ''' first and pokes only after a successful forward.
    ''' </summary>
    Public Function CmdCAPISetSetPoint(ByVal Therm As Integer, ByVal Temp As Double, ByVal SPMode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Log("In HSPI.CmdCAPISetSetPoint, T= " & Therm & ", Temp= " & Temp & ", SP=" & SPMode.ToString, LT.Debug)
        Try
            Dim tVal As Integer = StatObj(Therm).CmdSetSetPoint(Therm, Temp, SPMode)
            PokeHSTouch()
            Return tVal
        Catch ex As Exception
            Log("Error in HSPI.CmdCAPISetSetPoint, " & ex.Message, LT.Normal)
        End Try
    End Function


    Public Function CmdSetCool(ByVal Therm As Integer, ByVal Temp As Double, Optional ByVal Partition As Integer = 1) As Integer
        Try
            CmdSetCool = StatObj(Therm).CmdSetCool(Therm, Temp, Partition)
            PokeHSTouch()
        Catch ex As Exception
            Log("Error in HSPI.CmdSetCool, " & ex.Message, LT.Normal)
        End Try
    End Function

    ''' <summary>
    ''' Mode values 4 and 7 are swapped before forwarding, so 4 becomes 7 and 7 becomes 4, while all
    ''' other values pass unchanged; GetModeSet maps a stored 7 back to 4.
    ''' </summary>
    Public Function CmdSetMode(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            If Mode = 4 Then 'Emergency Heat For 3 Mode Model
                Mode = 7
            ElseIf Mode = 7 Then 'Emergency Heat For MHS/2 Mode Model
                Mode = 4
            End If
            Dim val As Integer = StatObj(Therm).CmdSetMode(Therm, Mode, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdSetMode, " & ex.Message, LT.Normal)
        End Try
    End Function

    ''' <summary>
    ''' CmdCAPISetMode and CmdSetZWaveMode both forward to CmdSetZWaveMode without the 4 and 7 swap
    ''' that CmdSetMode applies.
    ''' </summary>
    Public Function CmdCAPISetMode(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim val As Integer = StatObj(Therm).CmdSetZWaveMode(Therm, Mode, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdCAPISetMode, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function CmdSetZWaveMode(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim val As Integer = StatObj(Therm).CmdSetZWaveMode(Therm, Mode, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdSetZWaveMode, " & ex.Message, LT.Normal)
        End Try
    End Function

    ''' <summary>
    ''' Friend variants for callers inside the plugin pass No_Queue through to the thermostat.
    ''' </summary>
    Friend Function HS_CmdSetZWaveMode(ByVal Therm As Integer, ByVal Mode As Integer, ByVal No_Queue As Boolean, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim val As Integer = StatObj(Therm).HS_CmdSetZWaveMode(Therm, Mode, No_Queue, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdSetZWaveMode, " & ex.Message, LT.Normal)
        End Try
    End Function

    Public Function CmdSetFan(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim tVal As Integer = StatObj(Therm).CmdSetFan(Therm, Mode, Partition)
            PokeHSTouch()
            Return tVal
        Catch ex As Exception
            Log("Error in HSPI.CmdSetFan, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function CmdCAPISetFan(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim val As Integer = StatObj(Therm).CmdSetZWaveFan(Therm, Mode, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdCAPISetFan, " & ex.Message, LT.Normal)
        End Try
    End Function
    Friend Function HS_CmdSetFan(ByVal Therm As Integer, ByVal Mode As Integer, ByVal No_Queue As Boolean, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim val As Integer = StatObj(Therm).HS_CmdSetFan(Therm, Mode, No_Queue, Partition)
            PokeHSTouch()
            Return val
        Catch ex As Exception
            Log("Error in HSPI.CmdSetFan, " & ex.Message, LT.Normal)
        End Try
    End Function
    Public Function CmdSetHold(ByVal Therm As Integer, ByVal Mode As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim tVal As Integer = StatObj(Therm).CmdSetHold(Therm, Mode, Partition)
            PokeHSTouch()
            Return tVal
        Catch ex As Exception
            Log("Error in HSPI.CmdSetHold, " & ex.Message, LT.Normal)
        End Try
    End Function


    ''' <summary>
    ''' Notifies the cached plugin first. If that call throws, the cache is cleared and the plugin
    ''' is looked up by the first name and then, if absent, by the second; a plugin found this way
    ''' is cached and notified. All calls are late-bound under Option Strict Off, and every
    ''' exception is swallowed, so a notification problem never reaches the caller.
    ''' </summary>
    Private Sub PokeHSTouch()
        Try
            If Not HSTouch Is Nothing Then
                Try
                    HSTouch.ThermostatChanged()
                    ' A successful call on the cached object ends here and skips the lookups.
                    Exit Sub
                Catch ex As Exception
                    HSTouch = Nothing
                End Try
            End If
            Dim plugin As Object = Nothing
            Try
                plugin = hsiface.Plugin("HSTouch Server")
            Catch ex As Exception
                plugin = Nothing
            End Try
            If plugin Is Nothing Then
                Try
                    plugin = hsiface.Plugin("HSTouch Server Unlimited")
                Catch ex As Exception
                    plugin = Nothing
                End Try
            End If
            If Not plugin Is Nothing Then
                HSTouch = plugin
                plugin.ThermostatChanged()

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other Cmd wrappers, PokeHSTouch sits after the Try here, so it runs even when the
    ''' forward threw; the result is then 0.
    ''' </summary>
    Public Function CmdSetSetPoint(ByVal Therm As Integer, ByVal Value As Double, ByVal SP As Integer) As Integer
        Try
            CmdSetSetPoint = StatObj(Therm).CmdSetSetPoint(Therm, Value, SP)

        Catch ex As Exception
            Log("Error in HSPI.CmdSetSet, " & ex.Message, LT.Normal)
        End Try
        PokeHSTouch()
    End Function

    Friend Function HS_CmdSetSetPoint(ByVal Therm As Integer, ByVal Value As Double, ByVal SP As Integer, ByVal No_Queue As Boolean) As Integer
        Try
            HS_CmdSetSetPoint = StatObj(Therm).HS_CmdSetSetPoint(Therm, Value, SP, No_Queue)

        Catch ex As Exception
            Log("Error in HSPI.CmdSetSet, " & ex.Message, LT.Normal)
        End Try
        PokeHSTouch()
    End Function

    ''' <summary>
    ''' Returns the Number of the first thermostat on node ZWNode. An invalid node, an empty
    ''' collection and no match all give 0, because Exit Function and Return Nothing both yield the
    ''' Integer default.
    ''' </summary>
    Public Function GetThermByAddress(ByVal ZWNode As Integer) As Integer

        If ZW_Constants.InvalidNode(ZWNode) Then Exit Function
        If gStatColl.Count < 1 Then Return Nothing

        For Each Stat As Thermostat In gStatColl
            If Not Stat Is Nothing Then
                If Stat.NodeNumber = ZWNode Then
                    Return Stat.Number
                End If
            End If
        Next

        Return 0
    End Function
    Public ReadOnly Property SupportsCAPI() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Function GetCAPIModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Try
            Return StatObj(Therm).GetCAPIModes(Therm, Part)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPIModes, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
        Return Nothing
    End Function
    Public Function GetCAPIFanModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Try
            Return StatObj(Therm).GetCAPIFanModes(Therm, Part)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPIFanModes, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
        Return Nothing
    End Function
    Public Function GetCAPISPModes(ByVal Therm As Integer, Optional ByVal Part As Integer = 1) As CAPIControl()
        Try
            Return StatObj(Therm).GetCAPISPModes(Therm, Part)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPISPModes, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
        Return Nothing
    End Function
    Public Function GetTemp(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double
        Try
            Return StatObj(Therm).GetTemp(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetTemp, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetHeatSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double
        Try
            Return StatObj(Therm).GetHeatSet(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetHeatSet, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCoolSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Double
        Try
            Return StatObj(Therm).GetCoolSet(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCoolSet, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCAPISetpoint(ByVal Therm As Integer, ByVal SPNum As Integer, Optional ByVal Partition As Integer = 1) As Double
        Try
            Return StatObj(Therm).GetAnySet(Therm, SPNum, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPISetpoint, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    ''' <summary>
    ''' Maps the stored mode for callers of this older entry point: 7 returns 4, 10 returns 3, and
    ''' 4, 5, 6, 8 and 9 return -1; other values pass unchanged, so 1 returns 1. GetCAPIModeSet
    ''' below returns the stored value without this mapping.
    ''' </summary>
    Public Function GetModeSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim iVal As Integer = StatObj(Therm).GetModeSet(Therm, Partition)
            If iVal = 7 Then
                Return 4
            ElseIf iVal = 10 Then
                Return 3
            ElseIf iVal = 9 Then
                Return -1
            ElseIf iVal = 8 Then
                Return -1
            ElseIf iVal = 6 Then
                Return -1
            ElseIf iVal = 5 Then
                Return -1
            ElseIf iVal = 4 Then
                Return -1
            Else
                Return iVal
            End If
        Catch ex As Exception
            Log("Error in HSPI.GetModeSet, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCAPIModeSet(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetModeSet(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetZWaveModeSet, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    ''' <summary>
    ''' Stored fan values above 2 are shifted down by 2, so 3 returns 1 and 4 returns 2, while 0 to
    ''' 2 pass unchanged; GetCAPIFanMode returns the stored value.
    ''' </summary>
    Public Function GetFanMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim tVal As Integer = StatObj(Therm).GetFanMode(Therm, Partition)
            If tVal > 2 Then
                Return tVal - 2
            Else
                Return tVal
            End If
        Catch ex As Exception
            Log("Error in HSPI.GetFanMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCAPIFanMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetFanMode(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPIFanMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function

    ''' <summary>
    ''' Same shift as GetFanMode, applied to the current fan state, so a stored 3 returns 1.
    ''' </summary>
    Public Function GetCurrentFan(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Dim tVal As Integer = StatObj(Therm).GetCurrentFan(Therm, Partition)
            If tVal > 2 Then
                Return tVal - 2
            Else
                Return tVal
            End If


        Catch ex As Exception
            Log("Error in HSPI.GetFanMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCAPICurrentFan(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetCurrentFan(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPICurrentFan, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function

    Public Function GetHoldMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetHoldMode(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetHoldMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCurrentMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetCurrentMode(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCurrentMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetCAPICurrentMode(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Integer
        Try
            Return StatObj(Therm).GetCurrentMode(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetCAPICurrentMode, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function
    Public Function GetOperating(ByVal Therm As Integer, Optional ByVal Partition As Integer = 1) As Boolean
        Try
            Return StatObj(Therm).GetOperating(Therm, Partition)
        Catch ex As Exception
            Log("Error in HSPI.GetOperating, " & ex.Message & " Plugins may be out of sync, restart HomeSeer", LT.Normal)
        End Try
    End Function


    ''' <summary>
    ''' Returns gStats, the same bound that ConditionUI and ConditionCheck loop over, rather than
    ''' gStatColl.Count.
    ''' </summary>
    Public ReadOnly Property StatCount() As Integer
        Get
            Return gStats
        End Get
    End Property

    ''' <summary>
    ''' These properties wrap the ZWTherm_Util fields. Inside this class the unqualified names in
    ''' InitIO and SaveAllValues bind to the properties, so reads and writes there pass through to
    ''' the module fields.
    ''' </summary>
    Public Property gAbsMinTempF() As Integer
        Get
            Return ZWTherm_Util.gAbsMinTempF
        End Get
        Set(ByVal Value As Integer)
            ZWTherm_Util.gAbsMinTempF = Value
        End Set
    End Property
    Public Property gAbsMaxTempF() As Integer
        Get
            Return ZWTherm_Util.gAbsMaxTempF

        End Get
        Set(ByVal Value As Integer)
            ZWTherm_Util.gAbsMaxTempF = Value
        End Set
    End Property
    Public Property gAbsMinTempC() As Integer
        Get
            Return ZWTherm_Util.gAbsMinTempC

        End Get
        Set(ByVal Value As Integer)
            ZWTherm_Util.gAbsMinTempC = Value
        End Set
    End Property
    Public Property gAbsMaxTempC() As Integer
        Get
            Return ZWTherm_Util.gAbsMaxTempC
        End Get
        Set(ByVal Value As Integer)
            ZWTherm_Util.gAbsMaxTempC = Value
        End Set
    End Property
    Public Property gDebug() As Boolean
        Get
            Return ZWTherm_Util.gDebug
        End Get
        Set(ByVal Value As Boolean)
            ZWTherm_Util.gDebug = Value
        End Set
    End Property
    Public Property gZWErrorsDisabled() As Boolean
        Get
            Return ZWTherm_Util.gZWErrorsDisabled
        End Get
        Set(ByVal Value As Boolean)
            ZWTherm_Util.gZWErrorsDisabled = Value
        End Set
    End Property


    ''' <summary>
    ''' Finds a thermostat by its Number field, not its position: after RemoveThermostat removes
    ''' number 2 from 1, 2, 3, the former 3 is renumbered 2 and sits at position 2. Indexing is
    ''' late-bound. Returns Nothing when no thermostat matches or when the collection is Nothing.
    ''' </summary>
    Public Function StatObj(ByVal index As Integer) As Thermostat
        Try

            For c As Integer = 1 To gStatColl.Count
                If gStatColl(c).Number = index Then
                    Return gStatColl(c)
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Log("Error in StatObj: " & ex.Message, LT.Normal)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' A missing thermostat makes Name throw, and the error text is returned in place of a name.
    ''' </summary>
    Public Function StatName(ByVal index As Integer) As String
        Try
            Log("Entering/Exiting StatName: " & index, LT.Debug)
            Return StatObj(index).Name
        Catch ex As Exception
            Log("Error in StatName, " & ex.Message, LT.Normal)
            Return "Error in StatName, " & ex.Message
        End Try

    End Function
    Public Function ThermName(ByVal index As Integer) As String
        Return StatName(index)
    End Function

    ''' <summary>
    ''' ThermLoc and ThermAddress have no Try, so an unknown index raises the NullReferenceException
    ''' to the caller.
    ''' </summary>
    Public Function ThermLoc(ByVal index As Integer) As String
        Return StatObj(index).Location
    End Function

    Public Function ThermAddress(ByVal index As Integer) As String
        Return StatObj(index).NodeNumber.ToString
    End Function
    ''' <summary>
    ''' Rebuilds HSTherms from a fresh host enumeration and returns its count. A device is kept when
    ''' its misc flag 4096 is set, it is of the thermostat generic type or supports the setpoint
    ''' command class, both gZwave exclusion checks return False, and its node id is valid. These
    ''' criteria differ from the ones HandleDeviceAddedDeleted applies before creating a thermostat.
    ''' On an exception, the count of devices gathered so far is returned.
    ''' </summary>
    Friend Function HSThermCount() As Integer
        Try
            HSTherms = New List(Of DeviceClass)
            Dim de As clsDeviceEnumeration
            ' Asks for a device enumerator once a second until one is returned; the loop has no
            ' limit.
            Do
                de = CType(DV_Request(DeviceList_Request.Get_Enumerator, ""), clsDeviceEnumeration)
                If de Is Nothing Then
                    System.Threading.Thread.Sleep(1000)
                Else
                    Exit Do
                End If
            Loop

            Dim dv As DeviceClass
            Dim IsFinished As Boolean = False
            While Not de.Finished
                dv = de.GetNext
                If Not dv Is Nothing Then
                    If (dv.misc And 4096) <> 0 Then ' thermostat flag
                        If dv.zwave_nodetype = ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT Or _
                            dv.ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.THERMOSTATSETPOINT) Then
                            If gZwave.IsDanfossRadiator(dv) Then
                                Continue While
                            End If
                            If gZwave.IsDanfossRXZ(dv) Then
                                Continue While
                            End If
                            ' A flagged device with an invalid node id is not collected; its
                            ' iomisc is set to X and gSaveConfigPending is raised so the change
                            ' gets stored.
                            If ZW_Constants.InvalidNode(dv.zwave_nodeid) Then
                                IsFinished = True
                                dv.iomisc = "X"
                            Else
                                HSTherms.Add(dv)
                            End If
                        End If
                    End If
                End If
            End While
            If IsFinished Then
                gSaveConfigPending = True
            End If


        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            Log("Error(A) in ConvertDevices, " & ex.Message, LT.Normal)

        End Try
        Return HSTherms.Count
    End Function
    ''' <summary>
    ''' Returns the lowest thermostat number from 1 upward that no thermostat holds, searching up to
    ''' the host thermostat count from HSThermCount. With a count of 3 and thermostats numbered 1
    ''' and 3 it returns 2; with 1, 2 and 3 taken it returns 4. A count below 1 returns 1, and any
    ''' exception returns 0, which callers treat as no slot. As a side effect, each existing
    ''' thermostat's device iomisc is rewritten to its Number when the two differ.
    ''' </summary>
    Friend Function NextThermIndex() As Integer

        ' Indexes run from 0 to 100; a count above 100 raises an index error, which yields 0.
        Dim ThermIndexes(100) As Boolean
        Dim ThermNum As Integer
        Try

            Dim ThermCount As Integer = HSThermCount()
            Dim ThermIndex As Integer
            If ThermCount < 1 Or HSTherms Is Nothing Then
                Return 1
            End If

            Dim TStat As Thermostat = Nothing

            For ThermIndex = 1 To ThermCount
                TStat = Nothing
                Try
                    TStat = StatObj(ThermIndex)
                Catch ex As Exception
                    TStat = Nothing
                End Try
                If Not TStat Is Nothing Then
                    ThermIndexes(ThermIndex) = True
                    If Not TStat.dv Is Nothing Then
                        ThermNum = 0
                        Try
                            ' iomisc holds the thermostat number as text. A value that does not
                            ' parse counts as 0 and is rewritten, and gSaveConfigPending records
                            ' that device data changed.
                            ThermNum = CInt(TStat.dv.iomisc.Trim)
                        Catch ex As Exception
                            ThermNum = 0
                        End Try
                        If ThermNum <> ThermIndex Then
                            Try
                                TStat.dv.iomisc = ThermIndex.ToString
                                gSaveConfigPending = True
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
            Next

            For ThermIndex = 1 To ThermCount
                If Not ThermIndexes(ThermIndex) Then
                    Return ThermIndex
                End If
            Next

            Return ThermCount + 1
        Catch ex As Exception
            Log("Error getting next thermostat index: " & ex.Message, LT.Normal)
            Return 0

        End Try


    End Function
    ''' <summary>
    ''' Runs on DevThread after InitIO. It waits while the host is starting, polling every 100 ms
    ''' and pumping ZWave_DoEvents, and returns early, leaving gStatColl empty, if the gZwave node
    ''' table is not available. Under StatLock it gathers host thermostats with HSThermCount. Each
    ''' device keeps its stored number from iomisc when that number is valid and unused; the
    ''' remaining devices get new numbers from NextThermIndex in a second pass.
    ''' </summary>
    Public Sub ConvertDevices()
        Dim n As Integer = 0
        While hsiface.AppStarting(False)
            Thread.Sleep(100)
            ZWave_DoEvents()
        End While
        Log("Entering ConvertDevices", LT.Debug)

        If gZwave Is Nothing Then Log("Exiting ConvertDevices", LT.Debug) : Exit Sub
        If gZwave.zwave1 Is Nothing Then Log("Exiting ConvertDevices", LT.Debug) : Exit Sub
        If gZwave.zwave1.ZWNodes Is Nothing Then Log("Exiting ConvertDevices", LT.Debug) : Exit Sub
        SyncLock StatLock
        Dim ct As Integer
        Try
            ct = HSThermCount()
        Catch ex As System.Threading.ThreadAbortException

        Catch ex As Exception
            Log("Error(A) in ConvertDevices, " & ex.Message, LT.Normal)

        End Try


        ' Indexes run from 0 to 50, which is why stored numbers must be below 51.
        Dim ThermsUsed(50) As Boolean
        Dim MissingTherms As New List(Of DeviceClass)
        Try
            If HSTherms Is Nothing OrElse HSTherms.Count >= 1 Then

                Dim Thermostat As DeviceClass
                Dim ThermNum As Integer
                Dim location As String

                For Each Thermostat In HSTherms
                    If Thermostat Is Nothing Then Continue For

                    Log("Found Thermostat: " & Thermostat.Name, LT.Debug)
                    n += 1
                    location = ""
                    Try
                        location = Thermostat.location
                        If location Is Nothing Then location = Thermostat.location2
                        If location Is Nothing Then location = ""
                    Catch ex As Exception
                    End Try
                    Try
                        ' iomisc holds the number assigned earlier; text that does not convert
                        ' becomes 0 and sends the device to the second pass.
                        ThermNum = CInt(Thermostat.iomisc)
                    Catch ex As Exception
                        ThermNum = 0
                    End Try

                    ' Example with three devices whose iomisc reads 1, 1 and 7: the first keeps 1.
                    ' The second is a duplicate and the third exceeds the count of 3, so both go
                    ' to MissingTherms, where NextThermIndex then hands out 2 and 3.
                    If ThermNum > 0 AndAlso ThermNum < 51 AndAlso ThermNum <= HSTherms.Count AndAlso Not ThermsUsed(ThermNum) Then
                        ThermsUsed(ThermNum) = True
                        CreateThermostat(ThermNum, location, Thermostat)
                    Else
                        MissingTherms.Add(Thermostat)

                    End If
                Next

                If Not MissingTherms Is Nothing AndAlso MissingTherms.Count > 0 Then
                    Dim NewLocation As String = ""
                    For Each Thermostat In MissingTherms
                        If Thermostat Is Nothing Then Continue For
                        ' NextThermIndex re-enumerates host devices on each call and finds the
                        ' thermostats created so far through StatObj, so each successful creation
                        ' takes its number out of the search; 0 means it failed, and the device is
                        ' skipped.
                        Dim NewThermNum As Integer = NextThermIndex()
                        If NewThermNum < 1 Then Continue For
                        NewLocation = Thermostat.location
                        If NewLocation Is Nothing Then NewLocation = Thermostat.location2
                        If NewLocation Is Nothing Then NewLocation = ""
                        CreateThermostat(NewThermNum, NewLocation, Thermostat)
                        ThermsUsed(NewThermNum) = True
                    Next
                End If
            End If
            ' The count logged is gStats, not the number of devices seen here.
            Log(gStats & " Thermostats converted Successfully.", LT.Normal)
            Log("Exiting ConvertDevices", LT.Debug)

        Catch ex As System.Threading.ThreadAbortException
            ' here just because we had to cancel the thread 
            ' clean up resources, etc. if needed and quit

        Catch ex As Exception
            Log("Error in ConvertDevices, " & ex.Message, LT.Normal)
        End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Adds a thermostat at number ThermNum unless one with that number already exists, in which
    ''' case nothing changes. The number is written to Device.iomisc right after construction,
    ''' before the checks. If the new object has no device or its node id is invalid, ThermNum is
    ''' lowered by 1 (not below 0) and, being ByRef, the caller sees the lower value; the thermostat
    ''' is not added. An accepted thermostat takes the global temperature scale before being
    ''' appended to gStatColl.
    ''' </summary>
    Public Sub CreateThermostat(ByRef ThermNum As Integer, ByVal Location As String, ByRef Device As Scheduler.Classes.DeviceClass)
        Try
            Log("Entering CreateThermostat", LT.Debug)
            Dim t As Thermostat
            t = StatObj(ThermNum)
            If t Is Nothing Then
                Log("Adding Thermostat at index: " & ThermNum, LT.Debug)

                t = New Thermostat(Device, Location, ThermNum)
                Device.iomisc = ThermNum.ToString

                If t.dv Is Nothing Then
                    ' 9/12/06 modified from continue loop so that the thermostat count doesn't increase when the device not added to the web interface
                    ThermNum -= 1
                    If ThermNum < 0 Then ThermNum = 0
                    Log("Warning, could not add thermostat as the device object was nothing.", LT.Debug)
                    Exit Sub
                End If


                If ZW_Constants.InvalidNode(t.dv.zwave_nodeid) Then
                    ThermNum -= 1
                    If ThermNum < 0 Then ThermNum = 0
                    Log("Warning, could not add thermostat as the thermostat node ID is not valid.", LT.Debug)
                    Exit Sub
                End If

                If gGlobalTempScaleF = True Then
                    t.Scale = Thermostat.TS.F
                Else
                    t.Scale = Thermostat.TS.C
                End If
                gStatColl.Add(t)
            Else

            End If
        Catch ex As Exception
            Log("Error in CreateThermostat:  Therm =" & ThermNum & "GC= " & gStatColl.Count & ex.Message, LT.Normal)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the thermostat with number therm after letting it remove its devices, then lowers by
    ''' 1 the Number of every thermostat above it, closing the gap: from 1, 2, 3, removing 2 leaves
    ''' 1 and 2. Device iomisc values are not touched here; NextThermIndex later rewrites them to
    ''' match.
    ''' </summary>
    Public Sub RemoveThermostat(ByVal therm As Integer)
        Log("Entering RemoveThermostat, therm=" & therm, LT.Debug)
        Try
            Dim c As Integer
            For c = 1 To gStatColl.Count
                Try
                    If gStatColl(c).number = therm Then
                        gStatColl(c).RemoveDevices()
                        ' Exit For is needed because the loop end was fixed at the starting Count;
                        ' continuing after Remove would index past the end of the shortened
                        ' collection.
                        gStatColl.Remove(c)
                        Exit For
                    End If
                Catch ex As Exception
                End Try

            Next c
        Catch ex As Exception
            Log("Error in RemoveThermostat (1) " & ex.Message, LT.Normal)
        End Try
        Try
            Dim c As Integer
            For c = 1 To gStatColl.Count
                If gStatColl(c).number > therm Then
                    Dim ttherm As Object
                    ttherm = gStatColl(c)
                    ttherm.number -= 1
                End If
            Next c
        Catch ex As Exception
            Log("Error in RemoveThermostat (2) " & ex.Message, LT.Normal)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the six settings through the class properties, using the same INI file and keys that
    ''' InitIO reads; a key renamed on one side would no longer be found on the other.
    ''' </summary>
    Sub SaveAllValues()
        Try
            hsiface.SaveINISetting("Settings", "gAbsMinTempF", gAbsMinTempF.ToString, "ZWave Thermostats.ini")
            hsiface.SaveINISetting("Settings", "gAbsMaxTempF", gAbsMaxTempF.ToString, "ZWave Thermostats.ini")
            hsiface.SaveINISetting("Settings", "gAbsMinTempC", gAbsMinTempC.ToString, "ZWave Thermostats.ini")
            hsiface.SaveINISetting("Settings", "gAbsMaxTempC", gAbsMaxTempC.ToString, "ZWave Thermostats.ini")
            hsiface.SaveINISetting("Settings", "gDebug", gDebug.ToString, "ZWave Thermostats.ini")
            hsiface.SaveINISetting("Settings", "gZWErrorsDisabled", gZWErrorsDisabled.ToString, "ZWave Thermostats.ini")

        Catch ex As Exception
            Log("Error In SaveAllValues, " & ex.Message, LT.Normal)
        End Try
    End Sub

    'Generates the HTML for the pages.  
    Public Function GenPage(Optional ByVal lnk As String = "") As String
        ' While DevThread has not stopped, the thermostats are still being converted, and a
        ' complete HTTP response with a wait message is returned. Once it has stopped, only the
        ' page body from BuildPage is returned, without a header.
        If DevThread.ThreadState <> Threading.ThreadState.Stopped Then
            Dim stb As New StringBuilder
            Dim sbPage As New StringBuilder

            Try

                ' Build the html to display on the browser page.
                sbPage.Append("<HEAD>" & vbCrLf)
                sbPage.Append("</HEAD>" & vbCrLf)

                sbPage.Append("<body>" & vbCrLf)
                sbPage.Append("<B><BR><BR>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Thermostats Have not been Fully Loaded.  Please try again in a few minutes.</B>")
                sbPage.Append("</Body>")

                stb.Append("HTTP/1.0 200 OK" & vbCrLf)
                stb.Append("Server: HomeSeer" & vbCrLf)
                stb.Append("Expires: Sun, 22 Mar 1993 16:18:35 GMT" & vbCrLf)
                stb.Append("Content-Type: text/html" & vbCrLf)
                stb.Append("Accept-Ranges: bytes" & vbCrLf)
                ' Content-Length is the character count of the body, which matches its byte count
                ' because the wait page contains only ASCII text.
                stb.Append("Content-Length: " & sbPage.Length & vbCrLf & vbCrLf)

                stb.Append(sbPage.ToString)
                Return stb.ToString
            Catch ex As Exception
                Log("Error in HSPI.Buildpage, " & ex.Message, LT.Normal)
                Return "Error in HSPI.Buildpage, " & ex.Message
            End Try
        Else
            Return BuildPage()
        End If

    End Function

    ''' <summary>
    ''' Builds the configuration form, with text boxes showing the current ZWTherm_Util values. The
    ''' field names MaxTempF, MinTempF, MaxTempC, MinTempC, Debug, DisableZWError and ButSave are
    ''' the names PagePut looks for, so they must change together.
    ''' </summary>
    Private Function BuildPage() As String
        ' Build the html to display on the browser page.
        Dim sbPage As New StringBuilder
        Try


            sbPage.Append("<br>" & vbCrLf)

            sbPage.Append(HTML_StartForm(""))


            sbPage.Append("<table style=""background-color: #cdcdcd; border-right: black thin solid; border-top: ")
            sbPage.Append("black thin solid;  border-left: black thin solid; border-bottom: black thin solid;"" ")
            sbPage.Append("cellpadding=""0""  cellspacing=""0"">")

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""width: 394px; background-color: #cdcdcd; height: 19px;"">")
            sbPage.Append("<strong>Max System Temperature for Fahrenheit</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #cdcdcd; height: 19px;"">")
            sbPage.Append(FormTextBox("", "MaxTempF", ZWTherm_Util.gAbsMaxTempF.ToString, 4))
            sbPage.Append("&nbsp;degrees")
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""width: 394px; background-color: #f5f5f5;"">")
            sbPage.Append("<strong>Minimum System Temperature for Fahrenheit</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #f5f5f5; height: 19px;"">")

            sbPage.Append(FormTextBox("", "MinTempF", ZWTherm_Util.gAbsMinTempF.ToString, 4))
            sbPage.Append("&nbsp;degrees")
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""width: 394px; background-color: #cdcdcd; height: 19px;"">")
            sbPage.Append("<strong>Max System Temperature for Celsius</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #cdcdcd; height: 19px;"">")
            sbPage.Append(FormTextBox("", "MaxTempC", ZWTherm_Util.gAbsMaxTempC.ToString, 4))
            sbPage.Append("&nbsp;degrees")
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""width: 394px; background-color: #f5f5f5;"">")
            sbPage.Append("<strong>Minimum System Temperature for Celsius</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #f5f5f5; height: 19px;"">")

            sbPage.Append(FormTextBox("", "MinTempC", ZWTherm_Util.gAbsMinTempC.ToString, 4))
            sbPage.Append("&nbsp;degrees")
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""width: 394px; background-color: #cdcdcd;"">")
            sbPage.Append("<strong>Enable Debug Messages</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #cdcdcd;"">")
            ' Index 0 is Yes with value True and index 1 is No with value False. The IIf selects 0
            ' when the flag is on, so gDebug True shows Yes. The same pairs serve both drop-downs,
            ' and PagePut reads their values with CBool.
            Dim dd(1) As pair
            dd(0).Name = "Yes"
            dd(0).Value = "True"

            dd(1).Name = "No"
            dd(1).Value = "False"
            sbPage.Append(FormDropDown("", "Debug", dd, dd.Length, CInt(IIf(gDebug, 0, 1)), False, False))

            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td style=""background-color: #f5f5f5"">")
            sbPage.Append("<strong>Disable Error messages for failed Z-Wave Commands</strong>")
            sbPage.Append("</td>")
            sbPage.Append("<td style=""background-color: #f5f5f5"">")

            sbPage.Append(FormDropDown("", "DisableZWError", dd, dd.Length, CInt(IIf(gZWErrorsDisabled, 0, 1)), False, False))
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("<tr>")
            sbPage.Append("<td colspan=""2"" rowspan=""3"" style=""background-color: #cdcdcd; text-align: center"">")

            sbPage.Append(FormButton("ButSave", "Save Settings", "Save these configuration settings", "", "linkrowbuttonplugin", True, -1))
            sbPage.Append("</td>")
            sbPage.Append("</tr>" & vbCrLf)

            sbPage.Append("</table>" & vbCrLf)

            ' The hidden ref_page field names this page in the posted data.
            sbPage.Append(AddHidden("ref_page", "ZWStat_config"))
            sbPage.Append("</form>" & vbCrLf)
            sbPage.Append("<br>" & vbCrLf)
            Return sbPage.ToString
        Catch ex As Exception
            hsiface.WriteLog("ZWave Thermostats", "Error in ConfigPage.Buildpage(" & Erl.ToString & "), " & ex.Message)
            Return "Error in ConfigPage.Buildpage(" & Erl.ToString & "), " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Handles a post from the configuration form. Without a ButSave pair the page is only redrawn;
    ''' otherwise each known field is applied, all settings are saved, and the page is rebuilt with
    ''' the stored values.
    ''' </summary>
    Public Function PagePut(ByVal data As String) As String
        Dim NewT As Boolean 'checkbox value
        GetFormData(data, lPairs, tPair)
        Dim NewD As Double 'dropdown

        'check for the configure button on the main page
        Dim FoundButton As Boolean = False
        Try

            For i As Integer = 0 To lPairs - 1 'get the config button value
                If tPair(i).Name = "ButSave" Then
                    FoundButton = True
                    Exit For
                End If
            Next
            If Not FoundButton Then
                Return BuildPage()
            End If

        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Getting Config Save Button: " & ex.Message, LT.Normal)
        End Try

        Dim ErrorFound As Boolean = False 'general error flag to see if user entered digits when we were expecting them
        Try
            For I As Integer = 0 To lPairs - 1
                If tPair(I).Name = "MaxTempF" Then
                    Try
                        ' Val reads leading digits and returns 0 for text that starts otherwise,
                        ' and only values above 0 are stored: 72abc stores 72, while abc or -5
                        ' leave the setting unchanged. Converting to the Integer field rounds to
                        ' the nearest even value at .5, so 72.6 stores 73 and 72.5 stores 72.
                        NewD = Val(tPair(I).Value.Trim)
                    Catch ex As Exception
                        NewD = -1
                    End Try
                    If NewD > 0 Then
                        ZWTherm_Util.gAbsMaxTempF = NewD
                    End If
                ElseIf tPair(I).Name = "MinTempF" Then
                    Try
                        NewD = Val(tPair(I).Value.Trim)
                    Catch ex As Exception
                        NewD = -1
                    End Try
                    If NewD > 0 Then
                        ZWTherm_Util.gAbsMinTempF = NewD
                    End If
                ElseIf tPair(I).Name = "MaxTempC" Then
                    Try
                        NewD = Val(tPair(I).Value.Trim)
                    Catch ex As Exception
                        NewD = -1
                    End Try
                    If NewD > 0 Then
                        ZWTherm_Util.gAbsMaxTempC = NewD
                    End If
                ElseIf tPair(I).Name = "MinTempC" Then
                    Try
                        NewD = Val(tPair(I).Value.Trim)
                    Catch ex As Exception
                        NewD = -1
                    End Try
                    If NewD > 0 Then
                        ZWTherm_Util.gAbsMinTempC = NewD
                    End If
                ElseIf tPair(I).Name = "Debug" Then
                    ErrorFound = False
                    Try
                        ' CBool accepts True or False from the drop-down. Any other text throws,
                        ' ErrorFound is set, and the setting keeps its value.
                        NewT = CBool(tPair(I).Value.Trim)
                    Catch ex As Exception
                        ErrorFound = True
                    End Try
                    If Not ErrorFound Then
                        gDebug = NewT
                    End If
                ElseIf tPair(I).Name = "DisableZWError" Then
                    ErrorFound = False
                    Try
                        NewT = CBool(tPair(I).Value.Trim)
                    Catch ex As Exception
                        ErrorFound = True
                    End Try
                    If Not ErrorFound Then
                        gZWErrorsDisabled = NewT
                    End If

                End If

            Next

            ' Settings are saved only when the whole loop finished; an exception skips the save,
            ' but the page is still rebuilt.
            SaveAllValues()
        Catch ex As Exception
            Log("Error, Exception in Z-Wave Thermostats: Setting Mode: " & ex.Message, LT.Normal)
        End Try

        Return BuildPage()

    End Function

End Class
End Namespace
