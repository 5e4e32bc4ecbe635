' Implements the feature-level IHsController calls by working on the legacy DeviceClass records
' held in DeviceListSync. Each record is keyed by "K" plus its ref. Update calls look up the
' record, change it, and then persist it with DoDBConfigItem(SaveDevice). Control calls turn a
' value into a CAPIControl through GetCCByValue and report success only when CAPIControlHandler
' returns All_Success. Delete calls go through RemoveDeviceFromHomeSeer. Status-control queries
' read the record's VSPairs or status-control collection. Most methods turn a missing ref or an
' exception into Nothing, False or 0. UpdateFeatureByRef and UpdatePropertyByRef are the
' exceptions: they throw when the ref is the wrong kind or the value has the wrong type.
Imports Scheduler.GlobalSuppressions
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports Scheduler.Modules
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.Util.Devices.Controls
Imports Scheduler.Util.Devices.Converters
Imports Scheduler.Util.Devices.Identification
Imports HomeSeerUtil.Devices.Util.Controls
Imports siValueType = HomeSeerAPI.VSVGPairs.ValuesType


Partial Public Class hsapplication
    Inherits HSCF.Communication.ScsServices.Service.ScsService

    ''' <summary>
    ''' Applies every entry in changes to a child record, saves it, and returns it converted to the
    ''' modern HsFeature. An unknown ref returns Nothing. A ref whose relationship is not Child
    ''' throws, so top-level devices are sent to UpdateDeviceByRef.
    ''' </summary>
    Public Function UpdateFeatureByRef(featRef As Integer, changes As Dictionary(Of EProperty, Object)) As HsFeature Implements IHsController.UpdateFeatureByRef
        Dim dv As DeviceClass = Nothing
        Try
            ' A failed lookup or cast is treated the same as a ref that is not in the list.
            dv = DirectCast(DeviceListSync("K" & featRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return Nothing

        If Not dv.HSRelationshipRaw = Enums.eRelationship.Child Then
            Throw New Exception($"Ref {featRef} is a device.  Please use UpdateDeviceByRef()")
        End If

        ' Only Name, LastChange or Value mark the feature as changed. Setting any of them stamps
        ' the current time once after the loop, so a LastChange passed in changes is replaced by
        ' the time of this call.
        Dim eventDeviceDataChangedReq As Boolean = False
        For Each kvp As KeyValuePair(Of EProperty, Object) In changes
            dv.SetPropertyByType(kvp.Key, kvp.Value)

            Select Case kvp.Key
                Case EProperty.Name, EProperty.LastChange, EProperty.Value
                    eventDeviceDataChangedReq = True
            End Select
        Next

        If eventDeviceDataChangedReq Then dv.HSLast_Change = Date.Now

        ' The record is saved even when changes is empty.
        DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
        Return dv.ToModernFeature()
    End Function

    ''' <summary>
    ''' Sets one property on a device or feature and saves it. AssociatedDevices on a device gets
    ''' special handling; every other combination goes to SetPropertyByType.
    ''' </summary>
    Public Sub UpdatePropertyByRef(devOrFeatRef As Integer, prop As EProperty, value As Object) Implements IHsController.UpdatePropertyByRef
        Dim dv As DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync("K" & devOrFeatRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Exit Sub

        ' The condition uses And rather than AndAlso, so IsDevice() is evaluated even when prop is
        ' a different property.
        If prop = EProperty.AssociatedDevices And dv.IsDevice() Then
            'If a device, set the feature priority based on associated features
            If Not TypeOf value Is ICollection(Of Integer) Then
                Throw New ArgumentException($"Invalid type for property {EProperty.AssociatedDevices}")
            End If

            Dim newList As List(Of Integer) = New List(Of Integer)(DirectCast(value, ICollection(Of Integer)))

            ' The new list must match the device's current associated list according to IsEqual;
            ' otherwise the call throws and nothing is changed. Only the order of the features is
            ' applied below.
            If Not HomeSeerUtil.Util.Comparisons.IsEqual(dv.HSAssociatedDevices, newList) Then
                If PluginDebug Then
                    WriteMon(ELogType.Trace, "Plugin", $"Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
                End If
                Throw New ArgumentException("Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
            End If

            Dim listcount As Integer = newList.Count
            ' Each feature gets its 1-based position in the new list as its AssociatedDevices
            ' value. For example, the list {45, 12, 30} gives feature 45 the value 1, feature 12
            ' the value 2 and feature 30 the value 3. Each feature is saved on its own.
            For listidx As Integer = 1 To listcount
                Try
                    Dim assocDev As DeviceClass = DirectCast(DeviceListSync("K" & newList(listidx - 1).ToString), DeviceClass)
                    assocDev?.SetPropertyByType(EProperty.AssociatedDevices, listidx)
                    ' When a ref in the list is not found, assocDev is Nothing and reading HSRef
                    ' throws here. The Catch below then writes a trace only if PluginDebug is set,
                    ' and the loop goes on to the next index.
                    DoDBConfigItem(DBDoWhat.SaveDevice, assocDev, assocDev.HSRef)
                Catch ex As Exception
                    If PluginDebug Then
                        WriteMon(ELogType.Trace, "Plugin", $"Error while updating device {devOrFeatRef} property {prop} : No feature found with ref at index {listidx}")
                    End If
                End Try
            Next
        Else
            dv.SetPropertyByType(prop, value)

            Select Case prop
                Case EProperty.Name, EProperty.LastChange, EProperty.Value
                    ' Unlike UpdateFeatureByRef, this stamps the time directly because only one
                    ' property is set.
                    dv.HSLast_Change = Date.Now
            End Select
        End If


        ' Runs after either branch, so the device record is saved even when only its features'
        ' priorities changed.
        DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
    End Sub

    ''' <summary>
    ''' Sets a numeric value through SetDevValue, passing True as its third argument, and then saves
    ''' the record. It returns False for a ref below 1 or a ref that is not found, and True
    ''' otherwise.
    ''' </summary>
    Public Function UpdateFeatureValueByRef(devRef As Integer, value As Double) As Boolean Implements IHsController.UpdateFeatureValueByRef
        fDEBUG_PI_CALLS("Calling SetDeviceValue: Ref: " & CStr(devRef) & " Value: " & value.ToString)
        If devRef < 1 Then
            Return False
        End If

        Dim dv As DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try

        If dv Is Nothing Then Return False

        Call SetDevValue(dv, value, True)
        DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)

        Return True
    End Function

    ''' <summary>
    ''' Stages the string in NewDevString and flags the record as changed before
    ''' CommitDeviceStatusNow runs. The order matters: setting the flag after the commit would leave
    ''' the string uncommitted by this call. The outer Try turns any exception in the commit or the
    ''' save into False.
    ''' </summary>
    Public Function UpdateFeatureValueStringByRef(devRef As Integer, value As String) As Boolean Implements IHsController.UpdateFeatureValueStringByRef

        fDEBUG_PI_CALLS("Calling SetDeviceString: Name: " & devRef.ToString & " String: " & value)

        Dim dv As DeviceClass = Nothing
        Try
            Try
                dv = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv IsNot Nothing Then
                dv.NewDevString = value
                dv.ChangedValueORString = True
                CommitDeviceStatusNow()
                DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Resolves the control that matches value on the device or feature and dispatches it. Only an
    ''' All_Success response counts as True. Any other response, a missing ref or an exception
    ''' returns False after a log entry.
    ''' </summary>
    Public Function SendControlForFeatureByValue(devOrFeatRef As Integer, value As Double) As Boolean Implements IHsController.SendControlForFeatureByValue
        Dim dv As DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync($"K{devOrFeatRef}"), DeviceClass)
        Catch ex As Exception
            WriteMon(ELogType.Warning, "Plugin", $"SendControlForFeatureByValue failed - no device or feature with a ref of {devOrFeatRef} - {ex.Message}")
            Return False
        End Try

        If dv Is Nothing Then
            WriteMon(ELogType.Warning, "Plugin", $"SendControlForFeatureByValue failed - no device or feature with a ref of {devOrFeatRef} - dv is Nothing")
            Return False
        End If

        Try
            Dim cc As CAPI.CAPIControl = GetCCByValue(dv, value)
            ' The trace has its own Try, so an exception while building the message is logged and
            ' the call still goes on to CAPIControlHandler.
            Try
                fDEBUG_PI_CALLS($"Calling CAPIControlHandler: Name: {cc.Ref} Label: {cc.Label}")
            Catch ex As Exception
                WriteMon(ELogType.Error, "Plugin", $"Error during SendControlForFeatureByValue - Exception during fDEBUG_PI_CALLS for {devOrFeatRef} : {value} - {ex.Message}")
            End Try
            Return CAPIControlHandler(cc) = CAPI.CAPIControlResponse.All_Success
        Catch ex As Exception
            WriteMon(ELogType.Error, "Plugin", $"Error during SendControlForFeatureByValue - Exception during GetCCByValue or Base call for {devOrFeatRef} : {value} - {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as SendControlForFeatureByValue, except that controlString is written
    ''' onto the control chosen by controlValue before it is dispatched.
    ''' </summary>
    Public Function SendControlForFeatureByString(devOrFeatRef As Integer, controlValue As Double, controlString As String) As Boolean Implements IHsController.SendControlForFeatureByString
        Dim dv As DeviceClass = Nothing
        Try
            dv = DirectCast(DeviceListSync($"K{devOrFeatRef}"), DeviceClass)
        Catch ex As Exception
            WriteMon(ELogType.Warning, "Plugin", $"SendControlForFeatureByString failed - no device or feature with a ref of {devOrFeatRef} - {ex.Message}")
            Return False
        End Try

        If dv Is Nothing Then
            WriteMon(ELogType.Warning, "Plugin", $"SendControlForFeatureByString failed - no device or feature with a ref of {devOrFeatRef} - dv is Nothing")
            Return False
        End If

        Try
            Dim cc As CAPI.CAPIControl = GetCCByValue(dv, controlValue)
            cc.ControlString = controlString
            Try
                fDEBUG_PI_CALLS($"Calling CAPIControlHandler: Name: {cc.Ref} Label: {cc.Label}")
            Catch ex As Exception
                WriteMon(ELogType.Trace, "Plugin", $"Error during SendControlForFeatureByString - Exception during fDEBUG_PI_CALLS for {devOrFeatRef} : {controlValue} - {ex.Message}")
            End Try
            Return CAPIControlHandler(cc) = CAPI.CAPIControlResponse.All_Success
        Catch ex As Exception
            WriteMon(ELogType.Error, "Plugin", $"Error during SendControlForFeatureByString - Exception during GetCCByValue or Base call for {devOrFeatRef} : {controlValue} - {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a device, including all its features, directly from HS. This can have unforeseen consequences and should
    ''' be used with caution. Features can dynamically be added by plugins and this will not remove those.
    ''' Supply a ref of a device.
    ''' </summary>
    ''' <param name="devRef"></param>
    ''' <returns></returns>
    Public Function IHsController_DeleteDevice(devRef As Integer) As Boolean Implements IHsController.DeleteDevice
        ' Every exception inside this outer Try is caught at the end and returns False. That
        ' includes the ArgumentException raised for a feature ref and the wrapped exception raised
        ' when a feature fails to delete.
        Try
            Dim dv As DeviceClass = Nothing
            Try
                dv = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then
                Return False
            End If

            If dv.IsFeature() Then
                Throw New ArgumentException($"The devRef {devRef} is a feature and not a device. This can have unintended consequences. Please use IHsController.DeleteFeature()", NameOf(devRef))
            End If

            Dim assocDev As String
            ' Features are removed one at a time before the device. If one fails, the loop stops,
            ' the features removed so far stay removed, the device itself is not removed, and the
            ' method returns False through the outer Catch.
            For Each assocDev In dv.HSAssociatedDevices
                Try
                    Dim cdv As DeviceClass = DirectCast(DeviceListSync("K" & assocDev.ToString), DeviceClass)
                    RemoveDeviceFromHomeSeer(cdv)
                Catch exFeat As Exception
                    Throw New Exception($"Error while trying to delete the features on the target device {devRef}. Last feature tried : {assocDev}", exFeat)
                End Try
            Next

            Try
                ' The result of RemoveDeviceFromHomeSeer is returned as it is.
                If RemoveDeviceFromHomeSeer(dv) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single feature. 
    '''  Min HS Version: 2.4.8.0
    ''' </summary>
    ''' <param name="featRef"></param>
    ''' <returns></returns>
    Public Function DeleteFeature(featRef As Integer) As Boolean Implements IHsController.DeleteFeature
        ' Passes whatever record the ref finds to RemoveDeviceFromHomeSeer, without the
        ' relationship check that DeleteDevice performs. Both a missing ref and an exception give
        ' False.
        Try
            Dim dv As DeviceClass = Nothing
            Try
                dv = DirectCast(DeviceListSync("K" & featRef.ToString), DeviceClass)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then
                Return False
            End If

            Try
                If RemoveDeviceFromHomeSeer(dv) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delete all devices/features associated with an interface. Interface names can be found under "Interface" for each device
    ''' in the Devices page of HS or using the Scheduler Classes SearchDevices
    '''  Min HS Version: 2.4.8.0
    ''' </summary>
    ''' <param name="interfaceName"></param>
    ''' <returns></returns>
    Public Function DeleteDevicesByInterface(interfaceName As String) As Boolean Implements IHsController.DeleteDevicesByInterface
        Try
            ' Returns True whenever DeleteIODevices completes without throwing, whether or not any
            ' devices matched interfaceName.
            Call DeleteIODevices(interfaceName, "")
            Return True
        Catch ex As Exception
            ' Uses the positional WriteMon overload, unlike the ELogType calls elsewhere in this
            ' file.
            WriteMon("Error", String.Format("Error while deleting devices for interface {0} : {1}", interfaceName, ex.Message), "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 
    '''  Min HS Version: 2.4.8.0
    ''' </summary>
    ''' <param name="devRef"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Function GetStatusControlForValue(devRef As Integer, value As Double) As Controls.StatusControl Implements IHsController.GetStatusControlForValue
        Try
            Dim d As DeviceClass = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            ' The null-conditional chain returns Nothing when the record or its pairs are missing,
            ' or when no control pair matches the value.
            Dim pair As VSVGPairs.VSPair = d?.VSPairs?.GetPairByValue(value, ePairStatusControl.Control)
            Return pair?.ToStatusControl()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 
    '''  Min HS Version: 2.4.8.0
    ''' </summary>
    ''' <param name="devRef"></param>
    ''' <param name="label"></param>
    ''' <returns></returns>
    Public Function GetStatusControlForLabel(devRef As Integer, label As String) As Controls.StatusControl Implements IHsController.GetStatusControlForLabel
        Try
            ' Finds the control by its label first, and then maps that control back to a value
            ' pair.
            Dim cc As CAPI.CAPIControl = CAPIGetSingleControl(devRef, True, label, False, False)
            Dim d As DeviceClass = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)

            ' A control without a range is looked up by its ControlValue. A range control is
            ' looked up by its start, so a range from 0 to 100 resolves to the pair found for 0.
            If cc.Range Is Nothing Then
                Return d?.VSPairs?.GetPairByValue(cc.ControlValue, ePairStatusControl.Control)?.ToStatusControl()
            Else
                Return d?.VSPairs?.GetPairByValue(cc.Range.RangeStart, ePairStatusControl.Control)?.ToStatusControl()
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 
    '''  Min HS Version: 2.4.8.0
    ''' </summary>
    ''' <param name="devRef"></param>
    ''' <param name="min"></param>
    ''' <param name="max"></param>
    ''' <returns></returns>
    Public Function GetStatusControlsForRange(devRef As Integer, min As Double, max As Double) As List(Of Controls.StatusControl) Implements IHsController.GetStatusControlsForRange
        Try
            Dim d As DeviceClass = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            ' The record's controls are copied into a new StatusControlCollection so
            ' GetControlsForRange can filter them by min and max. Any exception, including one
            ' from a missing record, returns Nothing.
            Dim cc As New Controls.StatusControlCollection
            cc.AddRange(d?.GetStatusControlCollection())
            Return cc.GetControlsForRange(min, max)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetStatusControlCountByRef(devRef As Integer) As Integer Implements IHsController.GetStatusControlCountByRef
        Try
            ' In the Integer return, Nothing converts to 0, so an unknown ref or an exception
            ' gives a count of 0.
            Return GetStatusControlsByRef(devRef)?.Count
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetStatusControlsByRef(devRef As Integer) As List(Of Controls.StatusControl) Implements IHsController.GetStatusControlsByRef
        Try
            Dim d As DeviceClass = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Return d?.GetStatusControlCollection()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the list from GetStatusControlCollection in a new collection object on each call, so
    ''' later changes to the returned collection do not touch the record's own list.
    ''' </summary>
    Public Function GetStatusControlCollectionByRef(devRef As Integer) As Controls.StatusControlCollection Implements IHsController.GetStatusControlCollectionByRef
        Try
            Dim d As DeviceClass = DirectCast(DeviceListSync("K" & devRef.ToString), DeviceClass)
            Dim cc As New Controls.StatusControlCollection
            cc.AddRange(d?.GetStatusControlCollection())
            Return cc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
