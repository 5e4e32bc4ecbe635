' Converts HomeSeer device records between the legacy DeviceClass and the modern HsDevice,
' HsFeature and CoreDeviceItem types, in both directions for CoreDeviceItem. Each converter first
' copies the plain fields one by one, then builds the composite parts (type info, plug extra data,
' additional status, status controls and graphics) through helper utilities. The CoreDeviceItem
' conversions wrap each composite part in its own Try, so a failing part is logged through
' WriteMon and left unset while the rest still converts. ToCoreDeviceItem stores the legacy PED
' and value/graphic pairs as Base64 blobs alongside the modern forms, and ToLegacyDevice reads the
' PED blob back first.
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerUtil
Imports HomeSeerUtil.Devices
Imports HomeSeerUtil.Devices.Util
Imports HomeSeerUtil.Util

Namespace Util.Devices
Public Module Converters
    <Runtime.CompilerServices.Extension> Public Function ToModernDevice(ind As DeviceClass) As HsDevice
        ' The legacy HSRef goes to the constructor, so the new device keeps the same reference
        ' number as the legacy record.
        Dim dv As New HsDevice(ind.HSRef)

        dv.LastChange = ind.HSLast_Change
        dv.Name = ind.HSName
        dv.Image = ind.HSImage
        dv.Value = ind.HSdevValue
        dv.Status = ind.HSdevString
        dv.Address = ind.HSAddress
        dv.Location = ind.HSLocation
        dv.Location2 = ind.HSLocation2
        dv.Interface = ind.HSInterface
        dv.Relationship = ind.HSRelationship
        dv.UserNote = ind.HSUserNote
        dv.UserAccess = ind.HSUserAccess

        dv.Misc = ind.Misc
        ' A new HashSet copies the list and drops repeats, so associated refs {5, 5, 7} become {5,
        ' 7}; a Nothing list makes this constructor throw, and nothing here catches it.
        dv.AssociatedDevices = New HashSet(Of Integer)(ind.HSAssociatedDevices)
        dv.VoiceCommand = ind.HSVoiceCommand
        dv.IsValueInvalid = ind.InvalidValue

        dv.TypeInfo = PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType)
        'Due to some customized device types not being generated properly by the legacy helper functions, we need to assign this manually 
        dv.TypeInfo.Summary = ind.HSDevice_Type_String

        dv.PlugExtraData = HomeSeerUtil.Devices.Util.Ped.ToModernType(ind.HSPlugExtraData)

        ' RevertChanges runs only after every property above is assigned, so all the copied values
        ' are in place when it is called.
        dv.RevertChanges()
        Return dv
    End Function

    ''' <summary>
    ''' Copies the same fields as ToModernDevice, then adds what only a feature carries: additional
    ''' status data, status controls and graphics, display priority and display type.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Function ToModernFeature(ind As DeviceClass) As HsFeature
        Dim dv As New HsFeature(ind.HSRef)

        dv.LastChange = ind.HSLast_Change
        dv.Name = ind.HSName
        dv.Image = ind.HSImage
        dv.Value = ind.HSdevValue
        dv.Status = ind.HSdevString
        dv.Address = ind.HSAddress
        dv.Location = ind.HSLocation
        dv.Location2 = ind.HSLocation2
        dv.Interface = ind.HSInterface
        dv.Relationship = ind.HSRelationship
        dv.UserNote = ind.HSUserNote
        dv.UserAccess = ind.HSUserAccess

        dv.Misc = ind.Misc
        dv.AssociatedDevices = New HashSet(Of Integer)(ind.HSAssociatedDevices)
        dv.VoiceCommand = ind.HSVoiceCommand
        dv.IsValueInvalid = ind.InvalidValue

        dv.TypeInfo = PluginLegacyTypeUtil.ToModernType(ind.HSDeviceType)
        'Due to some customized device types not being generated properly by the legacy helper functions, we need to assign this manually 
        dv.TypeInfo.Summary = ind.HSDevice_Type_String

        dv.PlugExtraData = HomeSeerUtil.Devices.Util.Ped.ToModernType(ind.HSPlugExtraData)

        Try
            ' A Nothing or zero-length array and any exception all end in an empty list, so
            ' AdditionalStatusData is never Nothing after this block.
            If ind.HSAdditionalDisplayData Is Nothing OrElse ind.HSAdditionalDisplayData.Length = 0 Then
                dv.AdditionalStatusData = New List(Of String)
            Else
                dv.AdditionalStatusData = ind.HSAdditionalDisplayData?.ToList
            End If
        Catch ex As Exception
            dv.AdditionalStatusData = New List(Of String)
        End Try


        ' Both collections are built straight from the legacy record, by this module's
        ' GetStatusControlCollection and by Graphics.GetStatusGraphicCollection.
        dv.AddStatusControls(GetStatusControlCollection(ind))
        dv.AddStatusGraphics(Graphics.GetStatusGraphicCollection(ind))

        dv.SetDisplayPriority(ind.DisplayIndex)
        ' The legacy display type passes through as its numeric value, so a legacy value of 2
        ' becomes the EFeatureDisplayType member whose value is 2.
        dv.DisplayType = CType(Convert.ToInt32(ind.DisplayType), EFeatureDisplayType)

        dv.RevertChanges()
        Return dv
    End Function

    <Runtime.CompilerServices.Extension>
    Friend Function ToCoreDeviceItem(dv As Scheduler.Classes.DeviceClass) As HomeSeerUtil.Devices.CoreDeviceItem
        If dv Is Nothing Then
            Throw New ArgumentNullException(NameOf(dv))
        End If

        Dim cdi As CoreDeviceItem = New CoreDeviceItem(dv.HSRef)
        cdi.LastChange = dv.HSLast_Change
        cdi.Name = dv.HSName
        cdi.Image = dv.HSImage
        cdi.Value = dv.HSdevValue
        cdi.Status = dv.HSdevString
        ' The address here is read from HSmvarAddress, while ToModernDevice and ToModernFeature
        ' read HSAddress.
        cdi.Address = dv.HSmvarAddress
        cdi.Location = dv.HSLocation
        cdi.Location2 = dv.HSLocation2
        cdi.Interface = dv.HSInterface
        cdi.Relationship = dv.HSRelationship
        cdi.UserNote = dv.HSUserNote
        cdi.UserAccess = dv.HSUserAccess

        cdi.Misc = dv.Misc
        cdi.VoiceCommand = dv.HSVoiceCommand
        cdi.IsValueInvalid = dv.InvalidValue

        ' The Legacy* properties hold legacy-only fields, and ToLegacyDevice copies each of them
        ' back, so they survive a round trip.
        cdi.Version = dv.Version
        cdi.LegacyAttention = dv.HSAttention
        cdi.LegacyCode = dv.HSCode
        cdi.LegacyButtons = dv.HSButtons
        cdi.LegacyCanDim = dv.HSCan_Dim
        cdi.LegacyInterfaceInstance = dv.HSInterfaceInstance
        cdi.LegacyNewDevString = dv.NewDevString
        cdi.LegacyNewDevValue = dv.NewDevValue
        cdi.LegacyScaleText = dv.HSScaleText
        cdi.LegacyStatusSupport = dv.HSStatus_Support
        cdi.LegacyScriptName = dv.HSScriptName
        cdi.LegacyScriptFunc = dv.HSScriptFunc
        cdi.LegacyLinkedDevice = dv.HSLinkedDevice

        ' After a failure in any of these Try blocks, the property keeps whatever value the new
        ' CoreDeviceItem already had, and the error is logged under "HomeSeer" with the device
        ' name and ref.
        Try
            cdi.AssociatedDevices = New HashSet(Of Integer)(dv.HSAssociatedDevices)
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - AssociatedDevices - {ex.Message}")
        End Try

        Try
            cdi.TypeInfo = PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - TypeInfo - {ex.Message}")
        End Try

        ' The blob and the modern PED share one Try, so if the Base64 encoding throws,
        ' PlugExtraData is not set either.
        Try
            'Generate Base64String for Device.LegacyPedBlob
            cdi.LegacyPedBlob = DataEncoding.ToBase64String(dv.HSPlugExtraData)
            'Convert PED to modern PED
            cdi.PlugExtraData = HomeSeerUtil.Devices.Util.Ped.ToModernType(dv.HSPlugExtraData)
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - PlugExtraData - {ex.Message}")
        End Try

        Try
            ' A Nothing array gives Nothing here, unlike ToModernFeature, which substitutes an
            ' empty list.
            cdi.AdditionalStatusData = dv.HSAdditionalDisplayData?.ToList
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - AdditionalStatusData - {ex.Message}")
        End Try

        Try
            'Generate Base64String for Device.LegacyClsVsPairBlob
            Dim vsPairs = dv.VSPairs
            ' When there are no pairs, the blob stays Nothing instead of encoding an empty value.
            cdi.LegacyClsVsPairBlob = If(vsPairs Is Nothing, Nothing, DataEncoding.ToBase64String(vsPairs))

            ' The status controls are set only if the blob line above succeeded, since both share
            ' this Try.
            cdi.SetStatusControls(GetStatusControlCollection(dv))
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - StatusControls - {ex.Message}")
        End Try

        Try
            'Generate Base64String for Device.LegacyClsVgPairBlob
            Dim vgPairs = dv.VGPairs
            cdi.LegacyClsVgPairBlob = If(vgPairs Is Nothing, Nothing, DataEncoding.ToBase64String(vgPairs))

            ' As with the controls, the graphics are skipped whenever the VG blob encoding above
            ' throws.
            cdi.SetStatusGraphics(Graphics.GetStatusGraphicCollection(dv))
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - StatusGraphics - {ex.Message}")
        End Try

        Return cdi
    End Function

    ''' <summary>
    ''' Builds a new DeviceClass from a CoreDeviceItem, reversing ToCoreDeviceItem field by field,
    ''' including the Legacy* properties.
    ''' </summary>
    Friend Function ToLegacyDevice(cdi As CoreDeviceItem) As DeviceClass
        Dim dv = New DeviceClass
        dv.HSAdditionalDisplayData = cdi.AdditionalStatusData?.ToArray
        dv.HSAddress = cdi.Address
        dv.HSRelationship = cdi.Relationship
        ' When TypeInfo is Nothing, both the type string and the legacy device type become
        ' Nothing.
        dv.HSDevice_Type_String = cdi.TypeInfo?.Summary
        dv.HSDeviceType = cdi.TypeInfo?.ToLegacyType
        dv.HSdevString = cdi.Status
        dv.HSdevValue = cdi.Value
        dv.HSImage = cdi.Image
        dv.HSInterface = cdi.Interface
        dv.HSLast_Change = cdi.LastChange
        dv.HSLocation = cdi.Location
        dv.HSLocation2 = cdi.Location2
        dv.Misc = cdi.Misc
        dv.HSName = cdi.Name
        dv.HSRef = cdi.Ref
        dv.HSUserNote = cdi.UserNote
        dv.InvalidValue = cdi.IsValueInvalid
        dv.HSUserAccess = cdi.UserAccess
        dv.HSVoiceCommand = cdi.VoiceCommand

        dv.Version = cdi.Version
        dv.HSAttention = cdi.LegacyAttention
        dv.HSCode = cdi.LegacyCode
        dv.HSButtons = cdi.LegacyButtons
        dv.HSCan_Dim = cdi.LegacyCanDim
        dv.HSInterfaceInstance = cdi.LegacyInterfaceInstance
        dv.NewDevString = cdi.LegacyNewDevString
        dv.NewDevValue = cdi.LegacyNewDevValue
        dv.HSScaleText = cdi.LegacyScaleText
        dv.HSStatus_Support = cdi.LegacyStatusSupport
        dv.HSScriptName = cdi.LegacyScriptName
        dv.HSScriptFunc = cdi.LegacyScriptFunc
        dv.HSLinkedDevice = cdi.LegacyLinkedDevice

        ' Each ref is added through HSAssociatedDevice_Add rather than by assigning a collection;
        ' a Nothing AssociatedDevices set would throw outside any Try.
        For Each d In cdi.AssociatedDevices
            dv.HSAssociatedDevice_Add(d)
        Next

        Try
            'Convert Base64String to PED
            If Not String.IsNullOrWhiteSpace(cdi.LegacyPedBlob) Then
                dv.HSPlugExtraData = DataEncoding.FromBase64String(Of HomeSeerAPI.PlugExtraData.clsPlugExtraData)(cdi.LegacyPedBlob)
            Else
                dv.HSPlugExtraData = cdi.PlugExtraData?.ToLegacyType
            End If
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting CoreDeviceItem to DeviceClass for {cdi.Name} ({cdi.Ref}) - PlugExtraData - {ex.Message}")
        End Try

        Try
            ' The legacy value/status pairs are rebuilt from the item by GetLegacyVsPairs, and
            ' LegacyClsVsPairBlob is not read here.
            dv.VSPairs = GetLegacyVsPairs(cdi)
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - StatusControls - {ex.Message}")
        End Try

        Try
            ' Graphic pairs are rebuilt the same way, through Graphics.GetLegacyVgPairs, and on
            ' failure VGPairs is left unset while the record is still returned.
            dv.VGPairs = Graphics.GetLegacyVgPairs(cdi)
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", $"Error while converting DeviceClass to CoreDeviceItem for {cdi.Name} ({cdi.Ref}) - StatusGraphics - {ex.Message}")
        End Try

        Return dv
    End Function


End Module
End Namespace
