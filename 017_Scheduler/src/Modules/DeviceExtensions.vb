' Extension methods on the legacy Classes.DeviceClass that read and write device properties chosen
' by an EProperty selector, converting between legacy fields and modern SDK types such as
' TypeInfo, PlugExtraData, status controls and status graphics. GetPropertyByType and
' SetPropertyByType switch over the same enum: the getter returns boxed values, and the setter
' checks the runtime type of what it receives and throws ArgumentException on a mismatch.
' Selectors that neither switch handles throw ArgumentOutOfRangeException. CheckInitDevicePriority
' acts only on root devices: it looks up their children through Global_Utils.GetDeviceByRef,
' renumbers the children's DisplayIndex from 1 when the stored indexes are unusable, and queues
' each renumbered child for saving.
Imports HomeSeer.ExtensionMethods
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports HomeSeerUtil.Devices
Imports HomeSeerUtil.Devices.Util

Namespace Modules
Public Module DeviceExtensions

    ''' <summary>
    ''' True when either the current value or the pending new value matches a value stored in the
    ''' device's VSPairs or VGPairs. Four lookups are made because Or evaluates both sides.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Function IsValueValid(ByVal device As Classes.DeviceClass) As Boolean
        ' ContainsValue searches the pairs' values, not their keys.
        Dim vsPairOK = device.VSPairs.ContainsValue(device.HSdevValue) Or device.VSPairs.ContainsValue(device.NewDevValue)
        Dim vgPairOK = device.VGPairs.ContainsValue(device.HSdevValue) Or device.VGPairs.ContainsValue(device.NewDevValue)
        Return vsPairOK Or vgPairOK
    End Function

    ''' <summary>
    ''' Returns a boxed value whose runtime type depends on propType. Most cases copy a field, and a
    ''' few build new collections or convert to modern SDK types.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Function GetPropertyByType(ByVal device As Classes.DeviceClass, propType As EProperty) As Object

        Dim value As Object

        Select Case propType
            Case EProperty.Ref
                value = device.HSRef

            Case EProperty.AdditionalDisplayData
                value = device.HSAdditionalDisplayData.ToList

            Case EProperty.Address
                value = device.HSmvarAddress

            Case EProperty.IsEnabled
                ' The device is enabled when its DISABLE misc flag is not set.
                value = Not device.MISC_Check(Nothing, Enums.dvMISC.DISABLE)

            Case EProperty.TypeInfo
                value = PluginLegacyTypeUtil.ToModernType(device.HSDeviceType)

            Case EProperty.Image
                value = device.HSImage

            Case EProperty.Interface
                value = device.HSInterface

            Case EProperty.Last_Change
                value = device.HSLast_Change

            Case EProperty.Location
                value = device.HSLocation

            Case EProperty.Location2
                value = device.HSLocation2

            Case EProperty.Name
                value = device.HSName

            Case EProperty.PlugExtraData
                value = Ped.ToModernType(device.HSPlugExtraData)

            Case EProperty.Relationship
                value = device.HSRelationship

            Case EProperty.UserNote
                value = device.HSUserNote

            Case EProperty.UserAccess
                value = device.HSUserAccess

            Case EProperty.VoiceCommand
                value = device.HSVoiceCommand

            Case EProperty.AssociatedDevices
                ' A new set is built, so adding to or removing from the result leaves the device's
                ' associations unchanged. A HashSet also passes the ICollection(Of Integer) check
                ' in SetPropertyByType.
                value = New HashSet(Of Integer)(device.HSAssociatedDevices)

            Case EProperty.Misc
                value = device.Misc

            Case EProperty.StatusString
                value = device.HSdevString

            Case EProperty.StatusControls
                value = Scheduler.Util.Devices.Controls.GetStatusControlCollection(device)

            Case EProperty.StatusGraphics
                value = Scheduler.Util.Devices.Graphics.GetStatusGraphicCollection(device)

            Case EProperty.Value
                value = device.HSdevValue

            Case EProperty.IsValueValid
                ' This case reads the stored InvalidValue field. It does not call the IsValueValid
                ' extension above.
                value = device.InvalidValue

            Case EProperty.DisplayType
                ' DisplayType is readable only on features, so a root device throws here.
                If Util.Devices.Identification.IsDevice(device) Then
                    Throw New ArgumentOutOfRangeException()
                End If
                value = device.DisplayType

            ' A feature returns its own index. A root instead returns its children's refs ordered
            ' by display priority. For example, child priorities 0, 0 and 2 get keys 0, 1 and 2.
            ' Priorities 1 then 0 get keys 1 and then 2, because key 1 is taken.
            Case EProperty.DisplayIndex
                If Util.Devices.Identification.IsFeature(device) Then
                    value = device.DisplayIndex
                Else
                    ' A zero priority takes the current entry count as its key, or the next unused
                    ' key above it, so the third entry read gets key 2. Add throws on a repeated
                    ' nonzero key, and the catch below then ends the whole read.
                    Dim tempSort As New SortedDictionary(Of Integer, Integer)
                    Dim feats As HsFeature
                    For Each child In device.HSAssociatedDevices
                        Try
                            ' Each child is looked up under the key "K" followed by its ref and
                            ' converted to a modern feature so that its DisplayPriority can be
                            ' read.
                            feats = Util.Devices.Converters.ToModernFeature(Global_Lists.DeviceListSync("K" & child.ToString))
                            If feats.DisplayPriority = 0 Then
                                Dim freeKey As Integer = tempSort.Count
                                While tempSort.ContainsKey(freeKey)
                                    freeKey += 1
                                End While
                                tempSort.Add(freeKey, feats.Ref)
                            Else
                                tempSort.Add(feats.DisplayPriority, feats.Ref)
                            End If
                        Catch e As Exception
                            ' The error is logged to the monitor only when plugin debug is on. The
                            ' wrapped exception below is thrown either way, so callers always see
                            ' the failure.
                            If Global_Vars.PluginDebug Then
                                Global_Utils.WriteMon(Logging.ELogType.Error, "Plugin", $"Exception while getting {EProperty.DisplayIndex} for {device.HSRef} : {e.Message}")
                            End If
                            Throw New Exception($"Exception while getting {EProperty.DisplayIndex} for {device.HSRef}", e)
                        End Try
                    Next
                    ' SortedDictionary keeps its keys in ascending order, so the list holds child
                    ' refs from the lowest key to the highest.
                    value = tempSort.Values.ToList
                End If

            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select

        Return value
    End Function

    ''' <summary>
    ''' Each case checks the runtime type of value before assigning it. For example, a boxed Integer
    ''' passed for Value or a boxed Integer passed for Misc is rejected, because those cases need
    ''' Double and UInteger exactly.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Sub SetPropertyByType(ByRef device As Classes.DeviceClass, ByVal propType As EProperty, value As Object)
        Select Case propType
            Case EProperty.Address
                ' TypeOf Nothing Is String is False, so a Nothing value is rejected here and in
                ' every other String case.
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Address}")
                device.HSAddress = value
                Exit Select

            Case EProperty.AdditionalDisplayData
                If Not TypeOf value Is List(Of String) Then Throw New ArgumentException($"Invalid type for property {EProperty.AdditionalDisplayData}")
                ' The list is copied into a new array, so changing the caller's list later does
                ' not affect the device.
                device.HSAdditionalDisplayData = (TryCast(value, List(Of String))).ToArray
                Exit Select

            Case EProperty.IsEnabled
                If Not TypeOf value Is Boolean Then Throw New ArgumentException($"Invalid type for property {EProperty.IsEnabled}")
                If Convert.ToBoolean(value) Then
                    device.MISC_Clear(Nothing, Enums.dvMISC.DISABLE)
                Else
                    device.MISC_Set(Nothing, Enums.dvMISC.DISABLE)
                End If
                Exit Select

            Case EProperty.TypeInfo
                If Not TypeOf value Is TypeInfo Then Throw New ArgumentException($"Invalid type for property {EProperty.TypeInfo}")
                Dim nTI = DirectCast(value, TypeInfo)
                ' Both the legacy type and its summary text are written, so the two stay
                ' consistent with the new TypeInfo.
                device.HSDeviceType = PluginLegacyTypeUtil.ToLegacyType(nTI)
                device.HSDevice_Type_String = nTI.Summary
                Exit Select

            Case EProperty.Image
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Image}")
                device.HSImage = value
                Exit Select

            Case EProperty.Interface
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Interface}")
                device.HSInterface = value
                Exit Select

            Case EProperty.Last_Change
                If Not TypeOf value Is DateTime Then Throw New ArgumentException($"Invalid type for property {EProperty.Last_Change}")
                device.HSLast_Change = value
                Exit Select

            Case EProperty.Location
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Location}")
                ' Because Nothing was already rejected, this branch stores "" only for an empty or
                ' whitespace-only string.
                If String.IsNullOrWhiteSpace(value) Then
                    device.HSLocation = ""
                Else
                    device.HSLocation = value
                End If
                Exit Select

            Case EProperty.Location2
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Location2}")
                If String.IsNullOrWhiteSpace(value) Then
                    device.HSLocation2 = ""
                Else
                    device.HSLocation2 = value
                End If
                Exit Select

            Case EProperty.Name
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.Name}")
                device.HSName = value
                Exit Select

            Case EProperty.PlugExtraData
                If Not TypeOf value Is HomeSeer.PluginSdk.Devices.PlugExtraData Then Throw New ArgumentException($"Invalid type for property {EProperty.PlugExtraData}")
                ' Converts the modern PlugExtraData back into the legacy form that the device
                ' field holds.
                device.HSPlugExtraData = Ped.ToLegacyType(value)
                Exit Select

            Case EProperty.Relationship
                If Not TypeOf value Is ERelationship Then Throw New ArgumentException($"Invalid type for property {EProperty.Relationship}")
                device.HSRelationship = value
                Exit Select

            Case EProperty.UserNote
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.UserNote}")
                device.HSUserNote = value
                Exit Select

            Case EProperty.UserAccess
                ' This case performs no type check, so the assignment receives whatever value
                ' holds.
                device.HSUserAccess = value
                Exit Select

            Case EProperty.VoiceCommand
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.VoiceCommand}")
                device.HSVoiceCommand = value
                Exit Select

            Case EProperty.AssociatedDevices
                ' The existing associations are cleared first, so the collection replaces them
                ' instead of merging with them. An empty collection leaves the device with no
                ' associations.
                If Not TypeOf value Is ICollection(Of Integer) Then Throw New ArgumentException($"Invalid type for property {EProperty.AssociatedDevices}")
                device.HSAssociatedDevice_ClearAll()
                For Each dev As Integer In value
                    device.HSAssociatedDevice_Add(dev)
                Next
                Exit Select

            Case EProperty.Misc
                If Not TypeOf value Is UInteger Then Throw New ArgumentException($"Invalid type for property {EProperty.Misc}")
                device.Misc = value
                Exit Select

            Case EProperty.StatusString
                If Not TypeOf value Is String Then Throw New ArgumentException($"Invalid type for property {EProperty.StatusString}")
                ' The current field and the new field are written together so that they hold the
                ' same status string; Value and IsValueValid below follow the same pattern.
                device.HSdevString = value
                device.NewDevString = value
                Exit Select

            Case EProperty.StatusControls
                ' Status controls and status graphics cannot be set through this method; both
                ' cases always throw.
                Throw New ArgumentException($"Do not set StatusControls directly")

            Case EProperty.StatusGraphics
                Throw New ArgumentException($"Do not set StatusGraphics directly")

            Case EProperty.Value
                If Not TypeOf value Is Double Then Throw New ArgumentException($"Invalid type for property {EProperty.Value}")
                device.HSdevValue = value
                device.NewDevValue = value
                Exit Select

            Case EProperty.IsValueValid
                If Not TypeOf value Is Boolean Then Throw New ArgumentException($"Invalid type for property {EProperty.IsValueValid}")
                device.InvalidValue = value
                device.NEW_InvalidValue = value
                Exit Select

            Case EProperty.DisplayIndex
                If Not TypeOf value Is Integer Then Throw New ArgumentException($"Invalid type for property {EProperty.DisplayIndex}")
                device.DisplayIndex = value
                Exit Select

            Case EProperty.DisplayType
                ' This case has no type check, and unlike the getter it does not reject root
                ' devices.
                device.DisplayType = value

            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select
    End Sub

    ''' <summary>
    ''' Checks if the device priority is default, and initializes it if so.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Sub CheckInitDevicePriority(ByRef dvroot As Classes.DeviceClass)

        ' Any exception is only written to the console, so callers are never told that
        ' initialization failed.
        Try

            ' Only root devices own children whose order needs fixing; every other relationship
            ' returns at once.
            If Not dvroot.HSRelationship = Enums.eRelationship.Parent_Root Then
                Exit Sub
            End If

            Dim alreadyInitialized As Boolean

            ' A root with no children skips the method entirely.
            If dvroot.HSAssociatedDevices.Count > 0 Then

                For Each childRef In dvroot.HSAssociatedDevices

                    Dim dv As Classes.DeviceClass = Global_Utils.GetDeviceByRef(childRef)
                    If dv IsNot Nothing Then

                        ' A child with DisplayIndex 0 sets the flag, and a True flag triggers
                        ' renumbering below. One zero is enough, so the loop stops at the first
                        ' one.
                        If dv.DisplayIndex = 0 Then
                            alreadyInitialized = True
                            Exit For
                        End If

                    End If

                Next

                If Not alreadyInitialized Then

                    ' Each resolvable child's index is added as a key. A repeated index makes Add
                    ' throw, the exception is swallowed, and the dictionary ends up with fewer
                    ' entries. For example, indexes 2, 2 and 5 leave two keys for three children.
                    Dim fakeIndex As Integer = 1
                    Dim tempHash As New Dictionary(Of Integer, Integer)
                    For Each childRef In dvroot.HSAssociatedDevices

                        Dim dv As Classes.DeviceClass = Global_Utils.GetDeviceByRef(childRef)
                        If dv IsNot Nothing Then
                            Try
                                tempHash.Add(dv.DisplayIndex, fakeIndex)
                            Catch ex As Exception

                            End Try

                            fakeIndex += 1
                        End If

                    Next

                    ' A count mismatch caused by a repeated index or by a child ref that did not
                    ' resolve also forces renumbering. Distinct nonzero indexes such as 3, 1 and 2
                    ' leave the children untouched.
                    If tempHash.Count <> dvroot.HSAssociatedDevices.Count Then
                        alreadyInitialized = True
                    End If

                End If

                ' Renumbering follows the order of HSAssociatedDevices and starts from 1. A child
                ' that does not resolve is skipped and does not use up a number.
                If alreadyInitialized Then

                    Dim fakeIndex As Integer = 1
                    For Each childRef In dvroot.HSAssociatedDevices

                        Dim dv As Classes.DeviceClass = Global_Utils.GetDeviceByRef(childRef)
                        If dv IsNot Nothing Then

                            dv.DisplayIndex = fakeIndex
                            fakeIndex += 1

                            ' Each renumbered child is queued for saving separately; children
                            ' whose index did not change are saved as well.
                            Global_Vars2.HSDB.QueueDeviceSave(Classes.DBDoWhat.SaveDevice, dv)

                        End If

                    Next

                End If

            End If

        Catch ex As Exception
            ' Only the exception message is printed; the stack trace and the device ref are not.
            Console.WriteLine("Error in CheckInitDevicePriority: " & ex.Message)
        End Try

    End Sub

End Module
End Namespace
