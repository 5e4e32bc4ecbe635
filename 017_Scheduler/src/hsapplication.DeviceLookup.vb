' Serves device and feature lookups and updates for the controller interface from the plugin's
' in-memory device store. Lookups by ref read Global_Lists.DeviceListSync under the key "K" plus
' the ref and cast the entry to DeviceClass, while the list members walk GetDeviceEnumerator until
' Finished. Devices and features live in the same store and are told apart only by
' HSRelationshipRaw: Child entries count as features, everything else as devices. Stored entries
' become SDK objects through ToModernDevice or ToModernFeature, and UpdateDeviceByRef writes
' changes back and persists them with DoDBConfigItem. Failure handling differs by member: some
' wrap and rethrow, others return Nothing or False, or skip the entry.
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Web
Imports CSScriptLibrary
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Public
Imports HomeSeer.Web
Imports HSCF.Communication.ScsServices.Service
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.hspi_Scheduler
Imports Scriban
Imports RssToolKit.Rss
Imports System.Web.UI
Imports HomeSeerUtil
Imports Scheduler.Util.Devices
Imports Scheduler.Modules
Partial Public Class hsapplication
    Inherits ScsService
    Implements IHsController
    Implements HomeSeerAPI.IHSApplication
#Region "Functions Needed For IHS Application"

#Region "Get Device/Feature"

    ''' <summary>
    ''' Converts the stored entry, then converts each ref in its AssociatedDevices to a feature,
    ''' attaches it and records its display priority. The first conversion failure is wrapped with
    ''' the failing ref and rethrown. The outer Catch then wraps it again, so the caller sees a
    ''' nested message that carries both the feature ref and the device ref.
    ''' </summary>
    Public Function GetDeviceWithFeaturesByRef(ByVal devRef As Integer) As HsDevice Implements IHsController.GetDeviceWithFeaturesByRef
        Try
            If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef}")
            Dim devClass As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devRef.ToString), DeviceClass)
            Dim convDev As HsDevice
            Try
                convDev = devClass.ToModernDevice
            Catch ex As Exception
                If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {devRef} to HsDevice : {ex.Message}")
                Throw New Exception($"Error while converting {devRef} to HsDevice : {ex.Message}", ex)
            End Try
            ' Maps display priority to feature ref, and the SortedDictionary keeps Values in
            ' ascending key order. Features 12 (priority 5), 13 (0) and 14 (0) get keys 5, then 1
            ' (count is 1), then 2 (count is 2).
            Dim dispPriority As New SortedDictionary(Of Integer, Integer)
            For Each ref In convDev.AssociatedDevices
                Try
                    Dim convFeat As HsFeature = CType(Global_Lists.DeviceListSync("K" & ref.ToString), DeviceClass).ToModernFeature
                    ' A feature with priority 0 takes the current entry count as its key, or the
                    ' next unused key above it. For example, priorities 0, 0, 5 give keys 0, 1, 5.
                    ' A nonzero key that is already used makes Add throw, and that fails the whole call.
                    If convFeat.DisplayPriority = 0 Then
                        Dim freeKey As Integer = dispPriority.Count
                        While dispPriority.ContainsKey(freeKey)
                            freeKey += 1
                        End While
                        dispPriority.Add(freeKey, convFeat.Ref)
                    Else
                        dispPriority.Add(convFeat.DisplayPriority, convFeat.Ref)
                    End If
                    convDev.Features.Add(convFeat)
                Catch ex As Exception
                    If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {ref} to HsFeature : {ex.Message}")
                    Throw New Exception($"Error while converting {ref} to HsFeature : {ex.Message}", ex)
                End Try
            Next
            ' Values come out ordered by key, so in the example above the list is 13, 14, 12.
            convDev.FeatureDisplayPriority = dispPriority.Values.ToList
            ' Drops any change tracking left by the Features and FeatureDisplayPriority
            ' assignments, so the returned object is not marked as having pending edits.
            convDev.RevertChanges()
            If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"GetDeviceWithFeaturesByRef - devRef : {devRef} - found {convDev.Name}")
            Return convDev
        Catch ex As Exception
            If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}")
            Throw New Exception($"Exception while executing GetDeviceWithFeaturesByRef - devRef : {devRef} - message : {ex.Message}", ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns every entry the enumerator yields, devices and features alike, in enumeration order.
    ''' An empty store gives an empty list.
    ''' </summary>
    Public Function GetAllRefs() As List(Of Integer) Implements IHsController.GetAllRefs
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()

        Dim oList As New List(Of Integer)

        While Not dCE.Finished
            Dim dv As Scheduler.Classes.DeviceClass = dCE.GetNext
            oList.Add(dv.HSRef)
        End While

        Return oList
    End Function

    ''' <summary>
    ''' Keeps only entries whose relationship is not Child. Together with GetAllFeatureRefs this
    ''' splits the same enumeration into two sets that do not overlap.
    ''' </summary>
    Public Function GetAllDeviceRefs() As List(Of Integer) Implements IHsController.GetAllDeviceRefs
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()

        Dim oList As New List(Of Integer)

        While Not dCE.Finished
            Dim dv As Scheduler.Classes.DeviceClass = dCE.GetNext
            If dv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child Then oList.Add(dv.HSRef)
        End While

        Return oList
    End Function

    ''' <summary>
    ''' Logs a warning on every call, even with debug off. A device that fails conversion is
    ''' skipped, and so is a feature that fails when withFeatures is True. A returned device can
    ''' therefore hold fewer Features than its AssociatedDevices lists. FeatureDisplayPriority is
    ''' not filled here, unlike in GetDeviceWithFeaturesByRef.
    ''' </summary>
    Public Function GetAllDevices(withFeatures As Boolean) As List(Of HsDevice) Implements IHsController.GetAllDevices
        Global_Utils.WriteMon(ELogType.Warning, "Plugin", $"A plugin has requested a list of all of the devices in HomeSeer")
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()
        Dim oList As New List(Of HsDevice)
        While Not dCE.Finished
            Dim dv As DeviceClass = dCE.GetNext
            If dv.HSRelationshipRaw <> HomeSeerAPI.Enums.eRelationship.Child Then
                Dim devClass As HsDevice
                Try
                    devClass = dv.ToModernDevice
                Catch ex As Exception
                    If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {dv.HSRef} to HsDevice : {ex.Message}")
                    Continue While
                End Try
                If withFeatures Then
                    For Each ref In devClass.AssociatedDevices
                        Try
                            Dim deviceFeature As DeviceClass = CType(Global_Lists.DeviceListSync("K" & ref.ToString), DeviceClass)
                            devClass.Features.Add(deviceFeature.ToModernFeature)
                        Catch ex As Exception
                            If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Exception while converting {ref} to HsFeature : {ex.Message}")
                            Continue For
                        End Try
                    Next
                End If
                oList.Add(devClass)
            End If
        End While

        Return oList
    End Function
    ''' <summary>
    ''' The counterpart of GetAllDeviceRefs: it keeps only entries whose relationship is Child.
    ''' </summary>
    Public Function GetAllFeatureRefs() As List(Of Integer) Implements IHsController.GetAllFeatureRefs
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()

        Dim oList As New List(Of Integer)

        While Not dCE.Finished
            Dim dv As Scheduler.Classes.DeviceClass = dCE.GetNext
            If dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then
                oList.Add(dv.HSRef)
            End If
        End While

        Return oList
    End Function
    ''' <summary>
    ''' Compares HSInterface case-insensitively by lowering both sides. With deviceOnly set, Child
    ''' entries are left out; otherwise devices and features both match.
    ''' </summary>
    Public Function GetRefsByInterface(ByVal interfaceName As String, Optional ByVal deviceOnly As Boolean = False) As List(Of Integer) Implements IHsController.GetRefsByInterface
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()

        Dim oList As New List(Of Integer)

        While Not dCE.Finished
            Dim dv As Scheduler.Classes.DeviceClass = dCE.GetNext
            If dv.HSInterface.ToLower = interfaceName.ToLower Then
                If deviceOnly And (dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child) Then
                    'if we only want devices and this is a feature/child then don't add it
                Else
                    'otherwise add the item
                    oList.Add(dv.HSRef)
                End If
            End If
        End While

        Return oList
    End Function
    ''' <summary>
    ''' Uses the same interface and deviceOnly filter as GetRefsByInterface, but maps each matching
    ''' ref to the value GetPropertyByType returns for devProp.
    ''' </summary>
    Public Function GetPropertyByInterface(ByVal interfaceName As String, ByVal devProp As EProperty, Optional ByVal deviceOnly As Boolean = False) As Dictionary(Of Integer, Object) Implements IHsController.GetPropertyByInterface
        Dim dCE As clsDeviceEnumeration = GetDeviceEnumerator()

        Dim oList As New Dictionary(Of Integer, Object)

        While Not dCE.Finished
            Dim dv As Scheduler.Classes.DeviceClass = dCE.GetNext
            If dv.HSInterface.ToLower = interfaceName.ToLower Then
                If deviceOnly And (dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child) Then
                    'if we only want devices and this is a feature/child then don't add it
                Else
                    'otherwise add the item
                    oList.Add(dv.HSRef, dv.GetPropertyByType(devProp))
                End If
            End If
        End While

        Return oList
    End Function
    ''' <summary>
    ''' Passes straight through to DeviceName with the given ref.
    ''' </summary>
    Public Function GetNameByRef(ByVal devRef As Integer) As String Implements IHsController.GetNameByRef
        Return DeviceName(devRef)
    End Function
    ''' <summary>
    ''' Any failure, including a missing entry, gives False instead of an exception.
    ''' </summary>
    Public Function IsFeatureValueValid(ByVal devRef As Integer) As Boolean Implements IHsController.IsFeatureValueValid
        Try
            Return CType(Global_Lists.DeviceListSync("K" & devRef.ToString), DeviceClass).IsValueValid
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing ref or a failing read returns Nothing. A caller cannot tell that apart from a
    ''' property whose value really is Nothing.
    ''' </summary>
    Public Function GetPropertyByRef(ByVal devOrFeatRef As Integer, ByVal prop As EProperty) As Object Implements IHsController.GetPropertyByRef
        Try
            Dim devClass As DeviceClass = CType(Global_Lists.DeviceListSync("K" & devOrFeatRef.ToString), DeviceClass)
            Return devClass.GetPropertyByType(prop)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls MISC_Check with Nothing as its first argument and the requested flag. A missing ref or
    ''' any error gives False.
    ''' </summary>
    Public Function IsFlagOnRef(ByVal devOrFeatRef As Integer, ByVal miscFlag As Devices.EMiscFlag) As Boolean Implements IHsController.IsFlagOnRef
        Try
            Return CType(Global_Lists.DeviceListSync("K" & devOrFeatRef.ToString), DeviceClass).MISC_Check(Nothing, miscFlag)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Refs below 1 return False without a lookup. A missing entry or a Child entry also gives
    ''' False, so True means the entry exists and is not a feature.
    ''' </summary>
    Public Function IsRefDevice(ByVal devRef As Integer) As Boolean Implements IHsController.IsRefDevice
        If devRef < 1 Then Return False
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return False
        If dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Does not check the relationship, so a device ref is converted as a feature as well. Failures
    ''' go to WriteMon as an Error, and the method returns Nothing.
    ''' </summary>
    Public Function GetFeatureByRef(ByVal featRef As Integer) As HsFeature Implements IHsController.GetFeatureByRef
        Try
            Return CType(Global_Lists.DeviceListSync("K" & featRef.ToString), DeviceClass).ToModernFeature()
        Catch ex As Exception
            WriteMon("Error", $"Error while getting feature {featRef} : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the entry through GetDeviceByCode. When nothing matches, it logs at debug level even
    ''' with PluginDebug off and returns Nothing.
    ''' </summary>
    Public Function GetFeatureByCode(ByVal featCode As String) As HsFeature Implements IHsController.GetFeatureByCode
        Try
            Dim dv As DeviceClass = GetDeviceByCode(featCode)
            If dv Is Nothing Then
                WriteMon(ELogType.Debug, "Plugin", $"GetFeatureByCode: No feature found with code {featCode}")
                Return Nothing
            End If
            Return dv.ToModernFeature()
        Catch ex As Exception
            WriteMon("Error", $"GetFeatureByCode: Error while getting feature with code {featCode} : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing both when no entry has the address and when the lookup or conversion throws,
    ''' and logs neither case.
    ''' </summary>
    Public Function GetFeatureByAddress(ByVal featAddress As String) As HsFeature Implements IHsController.GetFeatureByAddress
        Try
            Dim dv As DeviceClass = GetDeviceByAddress(featAddress)
            If dv Is Nothing Then Return Nothing
            Return dv.ToModernFeature()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Update Device/Feature"

    ''' <summary>
    ''' A ref that cannot be found returns Nothing, and a Child ref throws, pointing the caller to
    ''' UpdateFeatureByRef. Each change is applied inside its own Try, so a bad property is logged
    ''' while the rest still apply. The device is saved once at the end and returned as a fresh
    ''' HsDevice.
    ''' </summary>
    Public Function UpdateDeviceByRef(ByVal devRef As Integer, ByVal changes As Dictionary(Of EProperty, Object)) As HsDevice Implements IHsController.UpdateDeviceByRef
        Dim dv As DeviceClass = Nothing
        Try
            dv = CType(Global_Lists.DeviceListSync("K" & devRef.ToString), DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then Return Nothing
        If dv.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child Then Throw New Exception($"Ref {devRef} is a feature.  Please use UpdateFeatureByRef()")

        Dim dvChanged As Boolean = False
        ' Applies PlugExtraData before any other property, whatever order the dictionary yields,
        ' and the loop below then skips it.
        If changes.ContainsKey(EProperty.PlugExtraData) Then dv.SetPropertyByType(EProperty.PlugExtraData, changes(EProperty.PlugExtraData))
        For Each change As KeyValuePair(Of EProperty, Object) In changes
            Try
                Select Case change.Key
                    Case EProperty.PlugExtraData
                        ' Already handled setting it before the loop
                    Case EProperty.AssociatedDevices
                        ' list of associated devices (not including features) in display priority order
                        ' The value set here just re-orders the child device list and Associated Feature list. However, the Feature Display Priority list controls this
                        If Not TypeOf change.Value Is ICollection(Of Integer) Then Throw New ArgumentException($"Invalid type for property {EProperty.AssociatedDevices}")
                        ' The new list must hold the same elements as the current
                        ' HSAssociatedDevices according to IsEqual. Otherwise the
                        ' ArgumentException is caught by the per-change Catch and logged, and the
                        ' device's other changes still go through.
                        If Not HomeSeerUtil.Util.Comparisons.IsEqual(CType(dv.HSAssociatedDevices, ICollection), CType(change.Value, ICollection)) Then
                            If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"UpdateDeviceByRef ({devRef}) - Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
                            Throw New ArgumentException("Feature Priority List does not match Associated Devices List. All elements in the Associated Devices list must also be in the Feature Priority List.")
                        End If
                        Dim dis_pri As List(Of Integer) = CType(change.Value, ICollection(Of Integer)).ToList
                        ' Positions are 1-based. For the list 21, 19, 30, ref 21 gets DisplayIndex
                        ' 1, ref 19 gets 2 and ref 30 gets 3.
                        Dim m As Integer = dis_pri.Count
                        For x As Integer = 1 To m
                            Dim oFeature As DeviceClass
                            Try
                                oFeature = CType(Global_Lists.DeviceListSync("K" & dis_pri(x - 1).ToString), DeviceClass)
                                If oFeature IsNot Nothing Then oFeature.SetPropertyByType(EProperty.DisplayIndex, x)
                                ' Each reordered feature is saved right away rather than with the
                                ' device at the end. A failed lookup or save is logged with its
                                ' index, and the loop moves on to the next ref.
                                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, oFeature, oFeature.HSRef)
                            Catch ex As Exception
                                If Global_Vars.PluginDebug Then Global_Utils.WriteMon(ELogType.Debug, "Plugin", $"Error while updating device {devRef} property {change.Key} : No feature found with ref at index {x}")
                            End Try
                        Next
                    ' Only these three properties set dvChanged. Other properties are written
                    ' without touching the device's last-change time.
                    Case EProperty.Name, EProperty.LastChange, EProperty.Value
                        dv.SetPropertyByType(change.Key, change.Value)
                        dvChanged = True
                    Case Else
                        dv.SetPropertyByType(change.Key, change.Value)
                End Select
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "Plugin", $"Error while updating device {devRef} property {change.Key} : {ex.Message}")
            End Try
        Next
        ' Runs after the loop, so it overwrites any LastChange value just set from changes with
        ' the current time.
        If dvChanged Then dv.HSLast_Change = Date.Now
        ' Saves the device even when every change failed, as long as the ref was found and is not
        ' a Child.
        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.SaveDevice, dv, dv.HSRef)
        ' Converts without attaching features, so Features on the returned device is not filled
        ' here.
        Return dv.ToModernDevice
    End Function

#End Region

#End Region

End Class
