' Implements part of the plugin SDK controller interface by adapting each call to the legacy
' device, energy and event members of the same class. The status-control and status-graphic
' methods find a device in DeviceListSync under the key "K" plus its ref, change its value/status
' pairs (VSPairs) or value/graphic pairs (VGPairs), and then persist the device through
' DoDBConfigItem. The energy and event methods convert arguments with ToLegacyType, call the
' legacy overload, and convert results back with ToModernType. A failed device lookup ends in an
' early return, False, Nothing or 0 instead of an exception. The exception is adding a control or
' graphic to a device that is not a child, which throws.
Imports System.Web
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Energy
Imports HomeSeer.PluginSdk.Events
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports HomeSeerUtil.Devices.Util
Imports Scheduler.Classes
Imports Scheduler.Enums
Imports Scheduler.AlvoTra.Database_Utils
Imports Scheduler.ProjectDll
Imports Scheduler.Util.Devices
Imports Scheduler.Util.DisplayHelper
Imports Scheduler.Util.StreamHelper
Imports Scheduler.Util.WebUtilityHelpers

#Const litetrace = 1

Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService

#Region "Device Status Controls"

    ''' <summary>
    ''' Adds a status control to a feature.
    ''' </summary>
    ''' <param name="devRef">Target feature ref</param>
    ''' <param name="statusControl">NEW status control to add</param>
    Public Sub AddStatusControlToFeature(ByVal devRef As Integer, ByVal statusControl As StatusControl) Implements HomeSeer.PluginSdk.IHsController.AddStatusControlToFeature
        ' Refs below 1 are rejected before any lookup, so a ref of 0 or -5 returns without
        ' touching the device list.
        If devRef < 1 Then Return
        Dim device As DeviceClass
        Try
            ' The list is keyed by "K" followed by the ref, so ref 42 is looked up as "K42". Any
            ' exception from the lookup or the cast is treated the same as a missing device.
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try

        If device Is Nothing Then Return

        ' Only child devices (features) accept controls. An existing root device throws here,
        ' while a ref that is not found only returns silently.
        If device.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        ' The SDK StatusControl is converted to a legacy value/status pair before it is stored
        ' through SetValue on the feature's VSPairs.
        device.VSPairs.SetValue(HomeSeerUtil.Devices.Util.Controls.ToLegacyVsPair(statusControl))
        ' The device is saved after the in-memory change so that the stored configuration matches
        ' it.
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)
    End Sub

    ''' <summary>
    ''' If it exists, deletes the status control with given value at target feature's control collection.
    ''' </summary>
    ''' <param name="devRef">Target feature's ref</param>
    ''' <param name="value">control value to delete on control collection</param>
    ''' <returns>True if successful, false if status control not found or failed to clear</returns>
    Public Function DeleteStatusControlByValue(ByVal devRef As Integer, ByVal value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusControlByValue
        If devRef < 1 Then Return False

        Dim device As DeviceClass
        Try
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try

        If device Is Nothing Then Return False

        ' The result records whether a pair with this exact value was removed. It is kept so it
        ' can be returned after the save.
        Dim cleared As Boolean = device.VSPairs.ClearValue(value)

        ' The device is saved even when ClearValue found nothing to remove, so a False result
        ' still costs a save.
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)

        Return cleared
    End Function

    ''' <summary>
    ''' Clears all status controls associated with target feature's control collection.
    ''' </summary>
    ''' <param name="devRef">Feature's ref</param>
    Public Sub ClearStatusControlsByRef(ByVal devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusControlsByRef
        If devRef < 1 Then Return
        Dim device As DeviceClass
        Try
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try
        If device Is Nothing Then Return
        ' All value/status pairs are removed at once, and the device is then saved like the
        ' single-value delete.
        device.VSPairs.ClearAll()
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)
    End Sub

#End Region

#Region "Device Status Graphics"

    ''' <summary>
    ''' This method has no devRef check. A missing device or a Nothing VGPairs yields Nothing
    ''' through the null-conditional operators, and any exception also yields Nothing.
    ''' </summary>
    Public Function GetStatusGraphicForValue(devRef As Integer, value As Double) As StatusGraphic Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicForValue
        Try
            Dim device As DeviceClass = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Return device?.VGPairs?.GetPairByValue(value).ToStatusGraphic()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetStatusGraphicsForRange(devRef As Integer, min As Double, max As Double) As System.Collections.Generic.List(Of StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsForRange
        Try
            Dim device As DeviceClass = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Dim retCol As New StatusGraphicCollection
            ' The device's graphics are copied into a new collection, so the range filter below
            ' works on that copy. Any exception along the way makes the method return Nothing.
            retCol.AddRange(device?.GetStatusGraphicCollection)
            Return retCol.GetGraphicsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetStatusGraphicCountByRef(devRef As Integer) As Integer Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicCountByRef
        Try
            ' For a missing device, ?.Count gives Nothing, which converts to 0 for the Integer
            ' return. A thrown exception also returns 0, so 0 cannot tell "no graphics" from "no
            ' device".
            Return GetStatusGraphicsByRef(devRef)?.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function GetStatusGraphicsByRef(ByVal devRef As Integer) As System.Collections.Generic.List(Of StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.GetStatusGraphicsByRef
        Try
            Dim device As DeviceClass = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Return device?.GetStatusGraphicCollection()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a status graphic to a feature.
    ''' </summary>
    ''' <param name="devRef">Target feature ref</param>
    ''' <param name="statusGraphic">status graphic to add</param>
    Public Sub AddStatusGraphicToFeature(ByVal devRef As Integer, ByVal statusGraphic As StatusGraphic) Implements HomeSeer.PluginSdk.IHsController.AddStatusGraphicToFeature
        If devRef < 1 Then Return
        Dim device As DeviceClass
        Try
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try

        If device Is Nothing Then Return

        If device.HSRelationship <> HomeSeerAPI.Enums.eRelationship.Child Then Throw New Exception("You can only add controls to features")

        ' The device's Version is set to 4.0 before the graphic is stored. Because of that, the
        ' save below writes that version together with the new pair.
        device.Version = 4.0

        ' The SDK StatusGraphic is converted to a legacy value/graphic pair and stored through
        ' SetValue on VGPairs.
        device.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(statusGraphic))
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)
    End Sub

    Public Function DeleteStatusGraphicByValue(devRef As Integer, value As Double) As Boolean Implements HomeSeer.PluginSdk.IHsController.DeleteStatusGraphicByValue
        If devRef < 1 Then Return False

        Dim device As DeviceClass
        Try
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try

        If device Is Nothing Then Return False

        ' Works like DeleteStatusControlByValue but on VGPairs. The flag reflects only whether a
        ' matching value was removed.
        Dim cleared As Boolean = device.VGPairs.ClearValue(value)

        ' The device is saved whether or not a graphic was cleared.
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)

        Return cleared
    End Function

    Public Sub ClearStatusGraphicsByRef(ByVal devRef As Integer) Implements HomeSeer.PluginSdk.IHsController.ClearStatusGraphicsByRef
        If devRef < 1 Then Return
        Dim device As DeviceClass
        Try
            device = CType(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            device = Nothing
        End Try
        If device Is Nothing Then Return
        ' All value/graphic pairs are removed, and the device is then saved.
        device.VGPairs.ClearAll()
        Call DoDBConfigItem(DBDoWhat.SaveDevice, device, device.HSRef)
    End Sub

#End Region

#Region "Added for Energy Stat Graph support"
    Public Function Energy_AddData(ByVal dvRef As Integer, ByVal Data As EnergyData) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_AddData
        ' Because the converted argument is the legacy EnergyData type, this call resolves to the
        ' legacy Energy_AddData overload rather than recursing into this one.
        Return Energy_AddData(dvRef, Data.ToLegacyType())
    End Function

    Public Function Energy_AddDataArray(ByVal dvRef As Integer, ByVal colData As EnergyData()) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_AddDataArray
        Dim colDataLegacy As New List(Of HomeSeerAPI.EnergyAPIModule.EnergyData)
        ' Each sample is converted in its original order, so the legacy array lines up index for
        ' index with colData.
        For Each EnergyDataSample As EnergyData In colData
            colDataLegacy.Add(EnergyDataSample.ToLegacyType())
        Next
        ' Passing a legacy array selects the legacy Energy_AddDataArray overload, and its Boolean
        ' result is returned unchanged.
        Return Energy_AddDataArray(dvRef, colDataLegacy.ToArray())
    End Function

    Public Function Energy_SetEnergyDevice(ByVal dvRef As Integer, ByVal DeviceType As HomeSeer.PluginSdk.Constants.enumEnergyDevice) As Boolean Implements HomeSeer.PluginSdk.IHsController.Energy_SetEnergyDevice
        ' The SDK enumEnergyDevice is mapped to the legacy device type, which selects the legacy
        ' overload.
        Return Energy_SetEnergyDevice(dvRef, DeviceType.ToLegacyType())
    End Function

    ''' <summary>
    ''' The prefixed name keeps this apart from the legacy Energy_GetArchiveData, which takes the
    ''' same parameters. Visual Basic cannot overload members that differ only in return type.
    ''' </summary>
    Function IHsController_Energy_GetArchiveData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveData
        Dim colList As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Me.Energy_GetArchiveData(dvRef, dteStart, dteEnd)
        Dim colReturn As New List(Of EnergyData)
        ' Each legacy record is converted in order, so the returned list keeps the legacy ordering
        ' and count.
        For Each EnergyData In colList
            colReturn.Add(EnergyData.ToModernType)
        Next
        Return colReturn
    End Function

    Function IHsController_Energy_GetArchiveDatas(ByVal dvRefs As String, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetArchiveDatas
        ' The dvRefs string is passed through untouched. Any parsing of it is left to the legacy
        ' Energy_GetArchiveDatas.
        Dim colList As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Me.Energy_GetArchiveDatas(dvRefs, dteStart, dteEnd)
        Dim colReturn As New List(Of EnergyData)
        For Each EnergyData In colList
            colReturn.Add(EnergyData.ToModernType)
        Next
        Return colReturn
    End Function

    Function IHsController_Energy_GetCalcByName(ByVal dvRef As Integer, ByVal Name As String) As EnergyCalcData Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByName
        ' The legacy calculation looked up by name is converted to the SDK EnergyCalcData and
        ' returned.
        Dim CalcData_Legacy As HomeSeerAPI.EnergyAPIModule.EnergyCalcData = Me.Energy_GetCalcByName(dvRef, Name)
        Return CalcData_Legacy.ToModernType
    End Function

    Function IHsController_Energy_GetCalcByIndex(ByVal dvRef As Integer, ByVal Index As Integer) As EnergyCalcData Implements HomeSeer.PluginSdk.IHsController.Energy_GetCalcByIndex
        ' Same as the lookup by name, but the calculation is selected by Index.
        Dim CalcData_Legacy As HomeSeerAPI.EnergyAPIModule.EnergyCalcData = Me.Energy_GetCalcByIndex(dvRef, Index)
        Return CalcData_Legacy.ToModernType
    End Function

    Function IHsController_Energy_GetGraphData(ByVal ID As Integer) As EnergyGraphData Implements HomeSeer.PluginSdk.IHsController.Energy_GetGraphData
        ' The legacy graph data for ID is fetched and converted to the SDK type.
        Dim GraphData_Legacy As HomeSeerAPI.EnergyAPIModule.EnergyGraphData = Me.Energy_GetGraphData(ID)
        Return GraphData_Legacy.ToModernType
    End Function

    Public Function Energy_SaveGraphData(ByVal Data As EnergyGraphData) As Integer Implements HomeSeer.PluginSdk.IHsController.Energy_SaveGraphData
        ' The graph data is converted to the legacy type so the legacy Energy_SaveGraphData
        ' overload is called, and its Integer result is returned unchanged.
        Return Energy_SaveGraphData(Data.ToLegacyType())
    End Function

    Function IHsController_Energy_GetData(ByVal dvRef As Integer, ByVal dteStart As DateTime, ByVal dteEnd As DateTime) As List(Of EnergyData) Implements HomeSeer.PluginSdk.IHsController.Energy_GetData
        ' Same conversion pattern as the archive queries, but over the data from the legacy
        ' Energy_GetData.
        Dim colList As List(Of HomeSeerAPI.EnergyAPIModule.EnergyData) = Energy_GetData(dvRef, dteStart, dteEnd)
        Dim colReturn As New List(Of EnergyData)
        For Each EnergyData In colList
            colReturn.Add(EnergyData.ToModernType())
        Next
        Return colReturn
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Creates a new event
    ''' </summary>
    ''' <param name="name">Name of the event</param>
    ''' <param name="group">Name of the event group</param>
    ''' <returns>The new event's ID value</returns>
    Public Function CreateEventWithNameInGroup(name As String, group As String) As Integer Implements HomeSeer.PluginSdk.IHsController.CreateEventWithNameInGroup
        ' Delegates to NewEventEx with the given name and group and returns the ID it produces.
        Return NewEventEx(name, group, "")
    End Function

    ''' <summary>
    ''' Gets the given group of events
    ''' </summary>
    ''' <param name="GroupRef">The event group reference id</param>
    Public Function GetEventGroupById(GroupRef As Integer) As EventGroupData Implements HomeSeer.PluginSdk.IHsController.GetEventGroupById
        ' The legacy group record for GroupRef is converted to the SDK EventGroupData.
        Return Event_Group_Info(GroupRef).ToModernType()
    End Function

    ''' <summary>
    ''' Gets a list of all event groups
    ''' </summary>
    ''' <returns>Event group list</returns>
    Public Function GetAllEventGroups() As List(Of EventGroupData) Implements HomeSeer.PluginSdk.IHsController.GetAllEventGroups
        Dim EventGroupDataClientList As New List(Of EventGroupData)
        ' Groups are converted one by one in the order Event_Group_Info_All returns them.
        For Each EventGroupDataSample As HomeSeerAPI.strEventGroupData In Event_Group_Info_All()
            EventGroupDataClientList.Add(EventGroupDataSample.ToModernType())
        Next
        Return EventGroupDataClientList
    End Function

    ''' <summary>
    ''' Gets a given event
    ''' </summary>
    ''' <param name="eventRef">The event reference id</param>
    ''' <returns>The event details</returns>
    Public Function GetEventByRef(eventRef As Integer) As EventData Implements HomeSeer.PluginSdk.IHsController.GetEventByRef
        ' The legacy event record is fetched and converted to the SDK EventData.
        Return Event_Info(eventRef).ToModernType()
    End Function

    ''' <summary>
    ''' Gets a list of all events
    ''' </summary>
    ''' <returns>List of events</returns>
    Public Function GetAllEvents() As List(Of EventData) Implements HomeSeer.PluginSdk.IHsController.GetAllEvents
        Dim EventDataClientList As New List(Of EventData)
        ' Every legacy event is converted, preserving the order and count from Event_Info_All.
        For Each EventDataSample As HomeSeerAPI.strEventData In Event_Info_All()
            EventDataClientList.Add(EventDataSample.ToModernType())
        Next
        Return EventDataClientList
    End Function

    ''' <summary>
    ''' Gets all events in the given group
    ''' </summary>
    ''' <returns>The event details</returns>
    Public Function GetEventsByGroup(GroupId As Integer) As List(Of EventData) Implements HomeSeer.PluginSdk.IHsController.GetEventsByGroup
        Dim EventDataClientList As New List(Of EventData)
        ' Only the events that Event_Info_Group returns for GroupId are converted, in that order.
        For Each EventDataSample As HomeSeerAPI.strEventData In Event_Info_Group(GroupId)
            EventDataClientList.Add(EventDataSample.ToModernType())
        Next
        Return EventDataClientList
    End Function

    ''' <summary>
    ''' Adds a device action to an event.
    ''' </summary>
    ''' <param name="evRef">Target event's Ref</param>
    ''' <param name="CC">Control event to add</param>
    ''' <returns>Unique ID of the event after added.</returns>
    Public Function AddDeviceActionToEvent(evRef As Integer, CC As ControlEvent) As String Implements HomeSeer.PluginSdk.IHsController.AddDeviceActionToEvent
        ' The SDK ControlEvent is converted to the legacy control type, so the legacy
        ' AddDeviceActionToEvent overload handles the insertion and supplies the returned string.
        Return AddDeviceActionToEvent(evRef, HomeSeerUtil.Devices.Util.Controls.ToCapiControl(CC))
    End Function

    Public Function GetActionsByInterface(pluginId As String) As List(Of HomeSeer.PluginSdk.Events.TrigActInfo) Implements HomeSeer.PluginSdk.IHsController.GetActionsByInterface
        Dim results As New List(Of HomeSeer.PluginSdk.Events.TrigActInfo)

        ' Each action that gHSPI reports for pluginId is converted to the SDK TrigActInfo, keeping
        ' the order in which GetActions yields them.
        For Each action In gHSPI.GetActions(pluginId)
            results.Add(action.ToModernType)
        Next

        Return results
    End Function

#End Region

End Class
