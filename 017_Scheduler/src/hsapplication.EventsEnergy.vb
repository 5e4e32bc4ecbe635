' Event-trigger setup, event queries, device flag lookups and the energy API for the host
' application's partial class. Event methods fetch an EventClass from Global_Vars2.EventManager,
' and device methods look up DeviceListSync under the key "K" plus the reference. Energy methods
' work on EnergyMod.Energy objects kept in EnergyList under the same "K" key, and several of them
' do nothing while gEnableEnergy is False. Energy_SetEnergyDevice creates the energy object that
' the other energy calls look up; only Energy_AddData calls it on its own. Failures come back as
' False, 0, -1, Nothing or an error string rather than as exceptions.
Option Strict Off
Option Explicit On

Imports System.Web.HttpServerUtility
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports System.Data.SQLite

Imports Scheduler.Classes

Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService
    Implements HomeSeer.PluginSdk.IHsController, HomeSeerAPI.IHSApplication


    ''' <summary>
    ''' Replaces an event's leading recurring and manual triggers with one new recurring trigger in
    ''' group 0. Returns False when the event is unknown or any list operation throws, and True once
    ''' the trigger is added.
    ''' </summary>
    Public Function EventSetRecurringTrigger(ByVal evRef As Integer, ByVal Frequency As TimeSpan, ByVal Once_Per_Hour As Boolean, ByVal Reference_To_Hour As Boolean) As Boolean _
        Implements HomeSeerAPI.IHSApplication.EventSetRecurringTrigger, HomeSeer.PluginSdk.IHsController.EventSetRecurringTrigger


        Dim oEvent As EventClass = Nothing
        Dim oTrig As EvTrig_RECURRING = Nothing
        Dim otb As EvTrig_BASE = Nothing

        Try
            ' A lookup that throws is treated the same as an unknown reference, so callers only
            ' ever get False.
            oEvent = Global_Vars2.EventManager.GetEvent(evRef)
        Catch ex As Exception
            oEvent = Nothing
        End Try
        If (oEvent Is Nothing) Then Return False

        'remove recurring triggers already present
        Try
            ' Reads and removes the entry at (0, 0) repeatedly, so the front of the list is
            ' stripped until it is empty or its first entry is some other trigger type. For
            ' example, a list holding Manual, Recurring, Time loses the first two and keeps Time.
            Do
                otb = oEvent.Triggers.GetOne(0, 0)
                If (otb Is Nothing) Then Exit Do
                If (otb.TriggerType = TRIGGER_TYPE.TYPE_RECURRING) Then
                    oEvent.Triggers.RemoveAt(0, 0)
                ElseIf (otb.TriggerType = TRIGGER_TYPE.TYPE_MANUAL) Then
                    'delete nothing for now
                    oEvent.Triggers.RemoveAt(0, 0)
                Else
                    ' Any other trigger type stops the scan, so triggers behind it are never
                    ' examined, even recurring ones.
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            ' If removal throws partway through, the triggers already removed stay removed and no
            ' new trigger is added.
            Return False
        End Try

        Try

            oTrig = New EvTrig_RECURRING()
            oTrig.Once_Per_Hour = Once_Per_Hour
            oTrig.Reference_Hour = Reference_To_Hour
            ' The two flags map to a subtype: neither flag gives 1, Reference_To_Hour alone gives
            ' 2, and both give 3. With Once_Per_Hour True and Reference_To_Hour False,
            ' TriggerSubType keeps the value the new object starts with.
            If ((Once_Per_Hour = False) And (Reference_To_Hour = False)) Then
                oTrig.TriggerSubType = 1
            ElseIf ((Once_Per_Hour = False) And (Reference_To_Hour = True)) Then
                oTrig.TriggerSubType = 2
            ElseIf ((Once_Per_Hour = True) And (Reference_To_Hour = True)) Then
                oTrig.TriggerSubType = 3
            End If
            oTrig.RecurringInterval = Frequency

            ' The trigger carries its event's reference and group 0 before it is added, which
            ' matches the (0, 0) position that the removal loop cleared.
            oTrig.evRef = oEvent.evRef
            oTrig.TriggerGroupID = 0
            oEvent.Triggers.Add(oTrig, 0)


        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Works like EventSetRecurringTrigger, but clears leading voice-recognition and manual
    ''' triggers and adds a subtype 1 voice trigger holding the phrase and command type.
    ''' </summary>
    Public Function EventSetVRTrigger(ByVal evRef As Integer, ByVal VR As String, ByVal VRFor As Enums.enumVCMDType) As Boolean Implements HomeSeerAPI.IHSApplication.EventSetVRTrigger

        Dim oEvent As EventClass = Nothing
        Dim oTrig As EvTrig_VOICE_REC = Nothing
        Dim otb As EvTrig_BASE = Nothing

        Try
            oEvent = Global_Vars2.EventManager.GetEvent(evRef)
        Catch ex As Exception
            oEvent = Nothing
        End Try
        If (oEvent Is Nothing) Then Return False

        Try
            Do
                otb = oEvent.Triggers.GetOne(0, 0)
                If (otb Is Nothing) Then Exit Do
                If (otb.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC) Then
                    oEvent.Triggers.RemoveAt(0, 0)
                ElseIf (otb.TriggerType = TRIGGER_TYPE.TYPE_MANUAL) Then
                    'delete nothing for now
                    oEvent.Triggers.RemoveAt(0, 0)
                Else
                    ' As in the recurring version, the first trigger of another type ends the
                    ' scan.
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Return False
        End Try

        Try

            oTrig = New EvTrig_VOICE_REC()


            oTrig.evRef = oEvent.evRef
            oTrig.TriggerGroupID = 0
            oTrig.TriggerSubType = 1
            ' The phrase is stored exactly as given; an empty or Nothing string is not rejected
            ' here.
            oTrig.VoiceCommand = VR
            oTrig.VoiceCommandType = VRFor
            oEvent.Triggers.Add(oTrig, 0)


        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds an empty EventClass and hands it to DefaultAndAddEvent, which receives the name,
    ''' group and type, then returns the reference the event holds afterwards.
    ''' </summary>
    Public Function NewEventEx(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer Implements HomeSeerAPI.IHSApplication.NewEventEx

        Dim oEvent As Classes.EventClass = Nothing

        ' On Error Resume Next hides any failure in construction or in DefaultAndAddEvent. The
        ' caller then receives whatever evRef the object holds, so the return value alone does not
        ' show success.
        On Error Resume Next

        oEvent = New Scheduler.Classes.EventClass


        DefaultAndAddEvent(oEvent, Name, Group, sType, True)

        Return oEvent.evRef

    End Function

    ''' <summary>
    ''' Uses the same steps and arguments as NewEventEx, so both produce the same result for the
    ''' same input.
    ''' </summary>
    Public Function NewEventGetRef(ByVal Name As String, ByVal Group As String, ByVal sType As String) As Integer Implements HomeSeerAPI.IHSApplication.NewEventGetRef

        Dim oEvent As Classes.EventClass = Nothing

        On Error Resume Next

        oEvent = New Scheduler.Classes.EventClass


        DefaultAndAddEvent(oEvent, Name, Group, sType, True)

        Return oEvent.evRef

    End Function


    ''' <summary>
    ''' Event_Group_Info, Event_Group_Info_All, Event_Info, Event_Info_All and Event_Info_Group only
    ''' forward to their _Real counterparts and return those results unchanged.
    ''' </summary>
    Public Function Event_Group_Info(ByVal GroupRef As Integer) As strEventGroupData Implements HomeSeerAPI.IHSApplication.Event_Group_Info


        Event_Group_Info = Event_Group_Info_Real(GroupRef)

    End Function

    Public Function Event_Group_Info_All() As strEventGroupData() Implements HomeSeerAPI.IHSApplication.Event_Group_Info_All

        Return Event_Group_Info_All_Real

    End Function

    Public Function Event_Info(ByVal evRef As Integer) As strEventData Implements HomeSeerAPI.IHSApplication.Event_Info



        Return Event_Info_Real(evRef)

    End Function

    Public Function Event_Info_All() As strEventData() Implements HomeSeerAPI.IHSApplication.Event_Info_All


        Return Event_Info_All_Real


    End Function

    Public Function Event_Info_Group(ByVal GroupID As Integer) As strEventData() Implements HomeSeerAPI.IHSApplication.Event_Info_Group


        Return Event_Info_Group_Real(GroupID)

    End Function

    ''' <summary>
    ''' Returns the time of the event's first trigger, or Nothing for a Date (its default value)
    ''' when the event is missing or has no trigger.
    ''' </summary>
    Public Function GetEventTriggerTime(ByVal evref As Integer) As Date Implements HomeSeerAPI.IHSApplication.GetEventTriggerTime, HomeSeer.PluginSdk.IHsController.GetEventTriggerTime

        Dim oEvent As EventClass
        Dim ev_trig As EvTrig_TIME

        Try
            oEvent = Global_Vars2.EventManager.GetEvent(evref)
            If (oEvent Is Nothing) = False Then
                ' Option Strict Off lets the base trigger be assigned to an EvTrig_TIME variable.
                ' If the first trigger is some other type the cast throws, the empty Catch
                ' swallows it, and the default date is returned.
                ev_trig = oEvent.Triggers.GetOne(0, 0)
                If (ev_trig Is Nothing) = False Then
                    ' The time goes through a string and back with CType, so the result is parsed
                    ' under the current culture's date format.
                    Return CType(ev_trig.ev_time.ToString, Date)
                End If
            End If

        Catch ex As Exception

        End Try

        Return Nothing

    End Function


    ''' <summary>
    ''' Gives an empty string both for an unknown event and for any exception, so "" cannot be told
    ''' apart from an event with no voice command.
    ''' </summary>
    Public Function GetEventVoiceCommand(ByVal evref As Integer) As String Implements HomeSeerAPI.IHSApplication.GetEventVoiceCommand, HomeSeer.PluginSdk.IHsController.GetEventVoiceCommand

        Try
            Dim oEvent As EventClass = Nothing

            Try
                oEvent = Global_Vars2.EventManager.GetEvent(evref)
            Catch ex As Exception
                oEvent = Nothing
            End Try
            If (oEvent Is Nothing) Then Return ""

            Return oEvent.VoiceCommand

        Catch ex As Exception

        End Try

        Return ""

    End Function

    ''' <summary>
    ''' References below 1 and devices missing from DeviceListSync both report False, meaning "not
    ''' excluded from logging". Otherwise the answer is the NO_LOG flag checked through
    ''' dvMISC_Check.
    ''' </summary>
    Public Function DeviceNoLog(ByVal dvRef As Integer) As Boolean Implements HomeSeerAPI.IHSApplication.DeviceNoLog

        If (dvRef < 1) Then Return False
        Dim dv As DeviceClass = Nothing
        Try
            dv = DeviceListSync.Item("K" & dvRef.ToString)
        Catch ex As Exception
            dv = Nothing
        End Try
        If (dv Is Nothing) Then Return False


        Return dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG)

    End Function

    ''' <summary>
    ''' The getter treats references below 1 and unknown devices as invalid (True). The setter
    ''' silently ignores them.
    ''' </summary>
    Public Property DeviceInvalidValue(ByVal dvRef As Integer) As Boolean
        Get
            If (dvRef < 1) Then Return True
            Dim dv As DeviceClass = Nothing
            Try
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If (dv Is Nothing) Then Return True

            Return dv.InvalidValue

        End Get
        Set(ByVal value As Boolean)

            If (dvRef < 1) Then Exit Property
            Dim dv As DeviceClass = Nothing
            Try
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If (dv Is Nothing) Then Exit Property

            Dim ischange As Boolean = False
            Try

                ' Compares the old and new flag so that SetDevInvalid is told whether the value
                ' actually changes. If the comparison throws, ischange stays False.
                If (dv.InvalidValue <> value) Then
                    ischange = True
                End If

            Catch ex As Exception
            End Try

            Call SetDevInvalid(dv, value, ischange)

        End Set
    End Property

    ''' <summary>
    ''' Registers a device for energy tracking or changes its energy type. An undefined enum value
    ''' is rejected before any lookup.
    ''' </summary>
    Public Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As EnergyAPIModule.enumEnergyDevice) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_SetEnergyDevice


        If (System.Enum.IsDefined(GetType(EnergyAPIModule.enumEnergyDevice), DeviceType) = False) Then
            Return False
        End If

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            ' A missing key or a failed cast both leave oEnergy as Nothing, which sends the call
            ' down the creation path.
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try


        If (oEnergy Is Nothing) Then
            'add energy object
            Dim dv As DeviceClass = Nothing
            Try
                dv = DeviceListSync.Item("K" & dvRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            ' A new energy object is created only for a device that exists, because its name and
            ' both location fields are copied from that device.
            If (dv Is Nothing) Then Return False

            oEnergy = New EnergyMod.Energy

            oEnergy.dvRef = dvRef
            oEnergy.DateAdded = Now

            oEnergy.EnergyType = DeviceType
            oEnergy.Name = dv.HSName
            oEnergy.Location = dv.HSLocation
            oEnergy.Location2 = dv.HSLocation2

            Try
                ' The object is placed in EnergyList before it is written to HSDBEnergy. An
                ' exception from either step, such as a duplicate key, returns False.
                EnergyList.Add("K" & dvRef.ToString, oEnergy)
                HSDBEnergy.AddUpdateEnergy(oEnergy)
            Catch ex As Exception
                Return False
            End Try

            Return True
        End If

        ' For an object that already exists, only the in-memory EnergyType changes; no HSDBEnergy
        ' call is made on this path.
        oEnergy.EnergyType = DeviceType

        Return True

    End Function

    ''' <summary>
    ''' With energy disabled the data is dropped but True is returned, so callers see no error. A
    ''' Data value of Nothing returns False.
    ''' </summary>
    Public Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyAPIModule.EnergyData) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_AddData


        If (gEnableEnergy = False) Then Return True 'ignore data, but don't notify error...

        If (Data Is Nothing) Then Return False

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            If (EnergyList.ContainsKey("K" & dvRef.ToString) = True) Then
                oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
            Else
                'if data is added to a lights device
                'enable energy for that device on the fly
                Dim devType As EnergyAPIModule.enumEnergyDevice = EnergyAPIModule.enumEnergyDevice.Consumer
                ' A device not yet registered is enabled as a Consumer on the fly. If
                ' Energy_SetEnergyDevice fails, for example because the device does not exist, the
                ' next lookup throws or yields Nothing, and either way the method returns False.
                Energy_SetEnergyDevice(dvRef, devType)
                oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
            End If
        Catch ex As Exception
            oEnergy = Nothing
        End Try

        If (oEnergy Is Nothing) Then
            'no energy object for device
            Return False
        End If

        ' The result comes from the energy object's own AddData.
        Return oEnergy.AddData(Data)


    End Function

    ''' <summary>
    ''' Unlike Energy_AddData, this method does not auto-register the device, so an unregistered
    ''' device returns False. An empty array still reaches AddDataArray.
    ''' </summary>
    Public Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData() As EnergyAPIModule.EnergyData) As Boolean Implements HomeSeerAPI.IHSApplication.Energy_AddDataArray

        If (gEnableEnergy = False) Then Return True 'ignore data, but don't notify error...

        If (colData Is Nothing) Then Return False

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try
        If (oEnergy Is Nothing) Then
            'no energy object for device
            Return False
        End If

        Return oEnergy.AddDataArray(colData)

    End Function


    ''' <summary>
    ''' Returns the count from RemoveData, with 0 meaning energy is disabled, the device is not
    ''' registered, or nothing was removed.
    ''' </summary>
    Public Function Energy_RemoveData(ByVal dvRef As Integer, ByVal dteStart As Date) As Integer Implements HomeSeerAPI.IHSApplication.Energy_RemoveData, HomeSeer.PluginSdk.IHsController.Energy_RemoveData

        If (gEnableEnergy = False) Then Return 0

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try
        If (oEnergy Is Nothing) Then
            Return 0
        End If

        Return oEnergy.RemoveData(dteStart)

    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list when energy is disabled or the device is
    ''' unregistered, so callers must check for Nothing.
    ''' </summary>
    Public Function Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData) Implements HomeSeerAPI.IHSApplication.Energy_GetData

        If (gEnableEnergy = False) Then Return Nothing

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try
        If (oEnergy Is Nothing) Then
            Return Nothing
        End If

        Return oEnergy.GetData(dteStart, dteEnd)

    End Function

    ''' <summary>
    ''' Ignores gEnableEnergy and EnergyList. A temporary Energy object is built only to carry the
    ''' reference into GetArchiveData, with an empty device-list string.
    ''' </summary>
    Public Function Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData) Implements HomeSeerAPI.IHSApplication.Energy_GetArchiveData


        Dim oEnergy As New EnergyMod.Energy
        oEnergy.dvRef = dvRef
        Return oEnergy.GetArchiveData(dteStart, dteEnd, "")

    End Function

    Public Function Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As Date, ByVal dteEnd As Date) As System.Collections.Generic.List(Of EnergyAPIModule.EnergyData) Implements HomeSeerAPI.IHSApplication.Energy_GetArchiveDatas

        ' The multi-device form sets dvRef to -1 and passes the caller's dvRefs string unchanged
        ' to GetArchiveData.
        Dim oEnergy As New EnergyMod.Energy
        oEnergy.dvRef = -1
        Return oEnergy.GetArchiveData(dteStart, dteEnd, dvRefs)

    End Function

    ''' <summary>
    ''' Reports a missing energy object as a readable error string that includes the device name.
    ''' Otherwise it returns AddCalculator's result with the last argument False.
    ''' </summary>
    Public Function Energy_AddCalculator(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String Implements HomeSeerAPI.IHSApplication.Energy_AddCalculator, HomeSeer.PluginSdk.IHsController.Energy_AddCalculator
        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try

        If (oEnergy Is Nothing) Then
            Return ("Error, there is no energy object associated with device " & DeviceName(dvRef))
        End If

        Return oEnergy.AddCalculator(Name, Range, StartBack, False)


    End Function

    Public Function Energy_AddCalculatorEvenDay(ByVal dvRef As Integer, ByVal Name As String, ByVal Range As TimeSpan, ByVal StartBack As TimeSpan) As String Implements HomeSeerAPI.IHSApplication.Energy_AddCalculatorEvenDay, HomeSeer.PluginSdk.IHsController.Energy_AddCalculatorEvenDay

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try

        If (oEnergy Is Nothing) Then
            Return ("Error, there is no energy object associated with device " & DeviceName(dvRef))
        End If

        ' Differs from Energy_AddCalculator only in passing True as AddCalculator's last argument.
        Return oEnergy.AddCalculator(Name, Range, StartBack, True)

    End Function

    ''' <summary>
    ''' Returns -1 for an unregistered device, which sets it apart from a registered device with 0
    ''' calculators.
    ''' </summary>
    Public Function Energy_CalcCount(ByVal dvRef As Integer) As Integer Implements HomeSeerAPI.IHSApplication.Energy_CalcCount, HomeSeer.PluginSdk.IHsController.Energy_CalcCount

        Dim oEnergy As EnergyMod.Energy = Nothing
        Try
            oEnergy = CType(EnergyList.Item("K" & dvRef.ToString), EnergyMod.Energy)
        Catch ex As Exception
            oEnergy = Nothing
        End Try

        If (oEnergy Is Nothing) Then
            Return -1
        End If

        Return oEnergy.CalcCount

    End Function

End Class
