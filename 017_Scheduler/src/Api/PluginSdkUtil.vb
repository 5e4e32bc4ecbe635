' Translates data between the legacy HomeSeerAPI types and the plug-in SDK types, so that code
' written against either side can exchange device type info, triggers and actions, events, energy
' records, status controls and graphics, and plug-in extra data. Each converter builds a new
' target object and copies members one at a time. Enums cross over through their integer values,
' so each pair of enums has to keep the same numbers for a value to land on the matching member.
' CoreDeviceItem holds a device with both SDK and legacy-only members, and DataEncoding turns
' objects into Base64 text and back. Comparisons.IsEqual compares two collections by content, in
' any order.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification
Imports HomeSeer.PluginSdk.Energy
Imports HomeSeer.PluginSdk.Events
Imports LegacyEnergy = HomeSeerAPI.EnergyAPIModule

Namespace Global.HomeSeerUtil

    ''' <summary>
    ''' Converts between the legacy API types (HomeSeerAPI) and the plug-in SDK types. Most of the
    ''' pairs hold the same data, so the conversion copies field by field and passes enum values on
    ''' as numbers.
    ''' </summary>
    Public Module PluginLegacyTypeUtil

#Region "Device type"

        ''' <summary>
        ''' Device type info to the SDK form. A Nothing input gives a default TypeInfo rather than
        ''' Nothing, so callers can read its members without a null check.
        ''' </summary>
        <Extension()>
        Public Function ToModernType(legacy As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo) As TypeInfo
            Dim ti As New TypeInfo
            If legacy Is Nothing Then Return ti
            ' The cast relies on EApiType and eDeviceAPI sharing numbers; a number with no named
            ' member in EApiType still converts, since a VB enum can hold any value of its
            ' underlying type.
            ti.ApiType = CType(CInt(legacy.Device_API), EApiType)
            ti.Type = CInt(legacy.Device_Type)
            ti.SubType = CInt(legacy.Device_SubType)
            ti.SubTypeDescription = If(legacy.Device_SubType_Description, "")
            ti.Summary = If(legacy.Device_Type_Description, "")
            Return ti
        End Function

        ''' <summary>
        ''' The reverse of the device type conversion: a Nothing input gives a new, unfilled legacy
        ''' record instead of Nothing.
        ''' </summary>
        <Extension()>
        Public Function ToLegacyType(modern As TypeInfo) As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
            Dim legacy As New HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo
            If modern Is Nothing Then Return legacy
            legacy.Device_API = CType(CInt(modern.ApiType), HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI)
            legacy.Device_Type = modern.Type
            legacy.Device_SubType = modern.SubType
            legacy.Device_SubType_Description = If(modern.SubTypeDescription, "")
            Return legacy
        End Function

#End Region

#Region "Edition"

        ''' <summary>
        ''' The licence's edition (what GetHSEdition reports) under the SDK's name; both enums
        ''' carry the same names and numbers.
        ''' </summary>
        <Extension()>
        Public Function ToModernType(edition As Global.Scheduler.clsRegister.editions) As HomeSeer.PluginSdk.Constants.editions
            ' Passes the number through unchanged, so an edition value with no matching SDK member
            ' still comes out as that number rather than failing.
            Return CType(CInt(edition), HomeSeer.PluginSdk.Constants.editions)
        End Function

#End Region

#Region "Triggers and actions"

        <Extension()>
        Public Function ToModernType(legacy As HomeSeerAPI.IPlugInAPI.strTrigActInfo) As TrigActInfo
            ' Copies the legacy trigger/action record member by member; a Nothing Instance becomes
            ' "" so SDK code can compare it without a null check.
            Return New TrigActInfo With {
                .UID = legacy.UID,
                .evRef = legacy.evRef,
                .TANumber = legacy.TANumber,
                .SubTANumber = legacy.SubTANumber,
                .DataIn = legacy.DataIn,
                .Instance = If(legacy.Instance, "")
            }
        End Function

        <Extension()>
        Public Function ToLegacyType(modern As TrigActInfo) As HomeSeerAPI.IPlugInAPI.strTrigActInfo
            Dim legacy As New HomeSeerAPI.IPlugInAPI.strTrigActInfo
            ' A Nothing input yields a new legacy record with every member at its default, so this
            ' conversion never returns Nothing.
            If modern Is Nothing Then Return legacy
            legacy.UID = modern.UID
            legacy.evRef = modern.evRef
            legacy.TANumber = modern.TANumber
            legacy.SubTANumber = modern.SubTANumber
            legacy.DataIn = modern.DataIn
            legacy.Instance = modern.Instance
            Return legacy
        End Function

#End Region

#Region "Events"

        <Extension()>
        Public Function ToModernType(legacy As HomeSeerAPI.strEventData) As EventData
            ' Trigger groups stay Nothing when the legacy event has none; otherwise each legacy
            ' group becomes one EventTriggerGroupData, in the same order, carrying its group
            ' number and trigger texts.
            Dim groups As EventTriggerGroupData() = Nothing
            If legacy.Trigger_Groups IsNot Nothing Then
                groups = legacy.Trigger_Groups.Select(Function(g) New EventTriggerGroupData With {.GroupNumber = g.GroupNumber, .Triggers = g.Triggers}).ToArray()
            End If
            ' Text members are coalesced to "" to match the SDK defaults, while counts, flags,
            ' dates and the Actions array are taken as they are, so Action_Count and the length of
            ' Actions agree only as far as they agreed in the legacy record.
            Return New EventData With {
                .Event_Name = If(legacy.Event_Name, ""),
                .Event_Ref = legacy.Event_Ref,
                .Event_Type = If(legacy.Event_Type, ""),
                .GroupName = If(legacy.GroupName, ""),
                .GroupID = legacy.GroupID,
                .UserNote = If(legacy.UserNote, ""),
                .Last_Triggered = legacy.Last_Triggered,
                .Retrigger_Delay = legacy.Retrigger_Delay,
                .Flag_Delayed_Event = legacy.Flag_Delayed_Event,
                .Flag_Delete_After_Trigger = legacy.Flag_Delete_After_Trigger,
                .Flag_Do_Not_Log = legacy.Flag_Do_Not_Log,
                .Flag_Enabled = legacy.Flag_Enabled,
                .Flag_Include_in_Powerfail = legacy.Flag_Include_in_Powerfail,
                .Flag_Priority_Event = legacy.Flag_Priority_Event,
                .Flag_Security = legacy.Flag_Security,
                .Action_Count = legacy.Action_Count,
                .Actions = legacy.Actions,
                .Trigger_Count = legacy.Trigger_Count,
                .Trigger_Group_Count = legacy.Trigger_Group_Count,
                .Trigger_Groups = groups
            }
        End Function

        <Extension()>
        Public Function ToModernType(legacy As HomeSeerAPI.strEventGroupData) As EventGroupData
            ' Same pattern as the event conversion: the group name is coalesced to "", and the
            ' counts and the action and condition arrays are copied as they stand.
            Return New EventGroupData With {
                .GroupName = If(legacy.GroupName, ""),
                .GroupID = legacy.GroupID,
                .Global_Actions_Count = legacy.Global_Actions_Count,
                .Global_Actions = legacy.Global_Actions,
                .Global_Conditions_Count = legacy.Global_Conditions_Count,
                .Global_Conditions = legacy.Global_Conditions
            }
        End Function

#End Region

#Region "Energy"

        <Extension()>
        Public Function ToModernType(legacy As LegacyEnergy.EnergyData) As EnergyData
            ' Unlike the device type conversions, the energy converters map Nothing to Nothing, so
            ' a caller has to check the result.
            If legacy Is Nothing Then Return Nothing
            Return New EnergyData With {
                .ID = legacy.ID,
                .dvRef = legacy.dvRef,
                .Direction = CInt(legacy.Direction),
                .Device = CType(CInt(legacy.Device), HomeSeer.PluginSdk.Constants.enumEnergyDevice),
                .Amount = legacy.Amount,
                .Amount_Start = legacy.Amount_Start,
                .Amount_End = legacy.Amount_End,
                .Duration = legacy.Duration,
                .Rate = legacy.Rate,
                .UserCode = legacy.UserCode
            }
        End Function

        <Extension()>
        Public Function ToLegacyType(modern As EnergyData) As LegacyEnergy.EnergyData
            If modern Is Nothing Then Return Nothing
            ' The direction goes in through the legacy constructor; an SDK Direction of 2 builds a
            ' legacy record whose direction is the legacy enum member numbered 2.
            Dim legacy As New LegacyEnergy.EnergyData(CType(modern.Direction, LegacyEnergy.enumEnergyDirection))
            legacy.ID = modern.ID
            legacy.dvRef = modern.dvRef
            ' Device crosses as its integer, which relies on the legacy device enum using the same
            ' numbers as Producer 0 and Consumer 1.
            legacy.Device = CType(CInt(modern.Device), LegacyEnergy.enumEnergyDevice)
            legacy.Amount = modern.Amount
            legacy.Amount_Start = modern.Amount_Start
            legacy.Amount_End = modern.Amount_End
            legacy.Duration = modern.Duration
            legacy.Rate = modern.Rate
            legacy.UserCode = modern.UserCode
            Return legacy
        End Function

        <Extension()>
        Public Function ToModernType(legacy As LegacyEnergy.EnergyCalcData) As EnergyCalcData
            ' Nothing maps to Nothing; Range and StartBack keep their TimeSpan values, so a Range
            ' of one day with a StartBack of zero still describes the last day ending now.
            If legacy Is Nothing Then Return Nothing
            Return New EnergyCalcData With {
                .dvRef = legacy.dvRef,
                .Name = If(legacy.Name, ""),
                .Range = legacy.Range,
                .StartBack = legacy.StartBack,
                .EvenDay = legacy.EvenDay,
                .Amount = legacy.Amount,
                .Cost = legacy.Cost
            }
        End Function

        <Extension()>
        Public Function ToModernType(legacy As LegacyEnergy.EnergyGraphData) As EnergyGraphData
            ' Graph settings copy straight across; each free-text member (Name, dvRefs, LinkedIDs,
            ' AdditionalParameters) is coalesced to "" so the SDK object keeps its non-Nothing
            ' defaults.
            If legacy Is Nothing Then Return Nothing
            Return New EnergyGraphData With {
                .ID = legacy.ID,
                .Name = If(legacy.Name, ""),
                .Type = legacy.Type,
                .Interval = legacy.Interval,
                .StartDate = legacy.StartDate,
                .EndDate = legacy.EndDate,
                .GoBack = legacy.GoBack,
                .gbInterval = legacy.gbInterval,
                .Timespan = legacy.Timespan,
                .tsInterval = legacy.tsInterval,
                .FirstOf = legacy.FirstOf,
                .DynamicCalc = legacy.DynamicCalc,
                .dvRefs = If(legacy.dvRefs, ""),
                .Width = legacy.Width,
                .Height = legacy.Height,
                .MobileWidth = legacy.MobileWidth,
                .MobileHeight = legacy.MobileHeight,
                .DefaultGraph = legacy.DefaultGraph,
                .YAxis = legacy.YAxis,
                .IsLocked = legacy.IsLocked,
                .IsVisible = legacy.IsVisible,
                .MultiLayered = legacy.MultiLayered,
                .LinkedIDs = If(legacy.LinkedIDs, ""),
                .AdditionalParameters = If(legacy.AdditionalParameters, "")
            }
        End Function

        <Extension()>
        Public Function ToLegacyType(modern As EnergyGraphData) As LegacyEnergy.EnergyGraphData
            ' Mirrors the graph conversion above member for member, again turning Nothing text
            ' into "", so a graph converted to the SDK form and back carries the same values.
            If modern Is Nothing Then Return Nothing
            Dim legacy As New LegacyEnergy.EnergyGraphData
            legacy.ID = modern.ID
            legacy.Name = If(modern.Name, "")
            legacy.Type = modern.Type
            legacy.Interval = modern.Interval
            legacy.StartDate = modern.StartDate
            legacy.EndDate = modern.EndDate
            legacy.GoBack = modern.GoBack
            legacy.gbInterval = modern.gbInterval
            legacy.Timespan = modern.Timespan
            legacy.tsInterval = modern.tsInterval
            legacy.FirstOf = modern.FirstOf
            legacy.DynamicCalc = modern.DynamicCalc
            legacy.dvRefs = If(modern.dvRefs, "")
            legacy.Width = modern.Width
            legacy.Height = modern.Height
            legacy.MobileWidth = modern.MobileWidth
            legacy.MobileHeight = modern.MobileHeight
            legacy.DefaultGraph = modern.DefaultGraph
            legacy.YAxis = modern.YAxis
            legacy.IsLocked = modern.IsLocked
            legacy.IsVisible = modern.IsVisible
            legacy.MultiLayered = modern.MultiLayered
            legacy.LinkedIDs = If(modern.LinkedIDs, "")
            legacy.AdditionalParameters = If(modern.AdditionalParameters, "")
            Return legacy
        End Function

        <Extension()>
        Public Function ToLegacyType(modern As HomeSeer.PluginSdk.Constants.enumEnergyDevice) As LegacyEnergy.enumEnergyDevice
            ' Standalone cast for callers that hold just the device kind; Consumer (1) becomes the
            ' legacy member numbered 1.
            Return CType(CInt(modern), LegacyEnergy.enumEnergyDevice)
        End Function

#End Region

    End Module

End Namespace

Namespace Global.HomeSeerUtil.Devices

    ''' <summary>
    ''' A device record in a form that carries both the SDK view (status controls and graphics,
    ''' type info, extra data) and the legacy-only fields, so a device can be turned into it and
    ''' back without loss. The legacy pairs and extra data are also kept as Base64 blobs, which win
    ''' over the SDK values on the way back.
    ''' </summary>
    <Serializable()>
    Public Class CoreDeviceItem
        ''' <summary>
        ''' Set only in the constructor and exposed read-only, so an item's device reference cannot
        ''' change after creation.
        ''' </summary>
        Private ReadOnly _ref As Integer
        ''' <summary>
        ''' Replaced, not cleared, by SetStatusControls; code that kept the earlier StatusControls
        ''' reference goes on seeing the old contents.
        ''' </summary>
        Private _statusControls As New StatusControlCollection
        ''' <summary>
        ''' Follows the same replacement rule as the controls, through SetStatusGraphics.
        ''' </summary>
        Private _statusGraphics As New StatusGraphicCollection

        Public Sub New(ref As Integer)
            _ref = ref
        End Sub

        Public ReadOnly Property Ref As Integer
            Get
                Return _ref
            End Get
        End Property

        ''' <summary>
        ''' Text members start as "" rather than Nothing.
        ''' </summary>
        Public Property Name As String = ""
        Public Property Address As String = ""
        Public Property [Interface] As String = ""
        Public Property Location As String = ""
        Public Property Location2 As String = ""
        Public Property Image As String = ""
        Public Property UserNote As String = ""
        Public Property UserAccess As String = ""
        Public Property VoiceCommand As String = ""
        Public Property Value As Double
        Public Property Status As String = ""
        Public Property IsValueInvalid As Boolean
        Public Property LastChange As Date
        Public Property Misc As UInteger
        Public Property Relationship As ERelationship = ERelationship.Not_Set
        ''' <summary>
        ''' Starts empty; being a HashSet it keeps each associated reference once, so adding the
        ''' same reference twice has no effect.
        ''' </summary>
        Public Property AssociatedDevices As New HashSet(Of Integer)
        ''' <summary>
        ''' TypeInfo, PlugExtraData and AdditionalStatusData have no initializer and start as
        ''' Nothing.
        ''' </summary>
        Public Property TypeInfo As TypeInfo
        Public Property PlugExtraData As PlugExtraData
        Public Property AdditionalStatusData As List(Of String)
        Public Property Version As Double

        Public Property LegacyAttention As String = ""
        Public Property LegacyCode As String = ""
        Public Property LegacyButtons As String = ""
        Public Property LegacyCanDim As Boolean
        Public Property LegacyInterfaceInstance As String = ""
        Public Property LegacyNewDevString As String = ""
        Public Property LegacyNewDevValue As Double
        Public Property LegacyScaleText As String = ""
        Public Property LegacyStatusSupport As Boolean
        Public Property LegacyScriptName As String = ""
        Public Property LegacyScriptFunc As String = ""
        Public Property LegacyLinkedDevice As Integer

        ''' <summary>
        ''' The blobs start as Nothing, unlike the other text members; DataEncoding.FromBase64String
        ''' gives the default of its type argument for a blob that is Nothing or blank.
        ''' </summary>
        Public Property LegacyPedBlob As String
        Public Property LegacyClsVsPairBlob As String
        Public Property LegacyClsVgPairBlob As String

        Public ReadOnly Property StatusControls As StatusControlCollection
            Get
                Return _statusControls
            End Get
        End Property

        Public ReadOnly Property StatusGraphics As StatusGraphicCollection
            Get
                Return _statusGraphics
            End Get
        End Property

        ''' <summary>
        ''' Builds a fresh collection and fills it from the sequence; Nothing leaves the item with
        ''' an empty collection rather than Nothing.
        ''' </summary>
        Public Sub SetStatusControls(controls As IEnumerable(Of StatusControl))
            _statusControls = New StatusControlCollection
            If controls IsNot Nothing Then _statusControls.AddRange(controls)
        End Sub

        ''' <summary>
        ''' Works like SetStatusControls, for graphics: a Nothing sequence gives an empty
        ''' collection.
        ''' </summary>
        Public Sub SetStatusGraphics(graphics As IEnumerable(Of StatusGraphic))
            _statusGraphics = New StatusGraphicCollection
            If graphics IsNot Nothing Then _statusGraphics.AddRange(graphics)
        End Sub
    End Class

End Namespace

Namespace Global.HomeSeerUtil.Devices.Util

    ''' <summary>
    ''' Converts status controls to and from the legacy value/status pairs and control records.
    ''' </summary>
    Public Module Controls

        ''' <summary>
        ''' The control that a legacy pair describes (a status-only pair describes none; it is
        ''' converted all the same, the caller filters those).
        ''' </summary>
        <Extension()>
        Public Function ToStatusControl(pair As HomeSeerAPI.VSVGPairs.VSPair) As StatusControl
            ' Nothing in, Nothing out, so a caller converting a list of pairs must skip Nothing
            ' results.
            If pair Is Nothing Then Return Nothing
            ' The render kind becomes the control type through its integer, so CAPIControlType and
            ' EControlType must share numbers.
            Dim sc As New StatusControl(CType(CInt(pair.Render), EControlType))
            sc.ControlUse = CType(CInt(pair.ControlUse), EControlUse)
            sc.Label = If(pair.Status, "")
            ' A range pair keeps both ends and also puts its start into TargetValue; a range of 1
            ' to 99 gives TargetRange 1 to 99 and TargetValue 1, so code reading only TargetValue
            ' sees the low end.
            If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                sc.IsRange = True
                sc.TargetRange = New ValueRange(pair.RangeStart, pair.RangeEnd)
                sc.TargetValue = pair.RangeStart
            Else
                sc.IsRange = False
                sc.TargetValue = pair.Value
            End If
            ' The prefix, suffix, decimals and offset are copied for single-value pairs too,
            ' carrying whatever the legacy pair held.
            sc.RangePrefix = If(pair.RangeStatusPrefix, "")
            sc.RangeSuffix = If(pair.RangeStatusSuffix, "")
            sc.RangeDecimals = pair.RangeStatusDecimals
            sc.RangeOffset = pair.ValueOffset
            sc.IncludeValues = pair.IncludeValues
            ' Without a render location the control keeps the location its constructor gave it.
            If pair.Render_Location IsNot Nothing Then
                sc.Location = New ControlLocation(pair.Render_Location.Row, pair.Render_Location.Column, pair.Render_Location.ColumnSpan)
            End If
            Return sc
        End Function

        ''' <summary>
        ''' The legacy pair for a control; it both controls and shows the status of its value.
        ''' </summary>
        <Extension()>
        Public Function ToLegacyVsPair(control As StatusControl) As HomeSeerAPI.VSVGPairs.VSPair
            ' Unlike the conversion from a pair, a Nothing control is rejected with an exception
            ' here.
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            Dim pair As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
            ' Only one of Value or RangeStart and RangeEnd is written, according to IsRange; the
            ' other keeps the pair's default.
            If control.IsRange Then
                pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                pair.RangeStart = control.TargetRange.Min
                pair.RangeEnd = control.TargetRange.Max
            Else
                pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                pair.Value = control.TargetValue
            End If
            pair.Status = If(control.Label, "")
            pair.Render = CType(CInt(control.ControlType), HomeSeerAPI.Enums.CAPIControlType)
            pair.ControlUse = CType(CInt(control.ControlUse), HomeSeerAPI.ePairControlUse)
            pair.RangeStatusPrefix = If(control.RangePrefix, "")
            pair.RangeStatusSuffix = If(control.RangeSuffix, "")
            pair.RangeStatusDecimals = control.RangeDecimals
            pair.ValueOffset = control.RangeOffset
            pair.IncludeValues = control.IncludeValues
            ' Location is written into the pair's existing render location only when both sides
            ' have one; otherwise the pair keeps what its constructor gave it.
            If pair.Render_Location IsNot Nothing AndAlso control.Location IsNot Nothing Then
                pair.Render_Location.Row = control.Location.Row
                pair.Render_Location.Column = control.Location.Column
                pair.Render_Location.ColumnSpan = control.Location.ColumnSpan
            End If
            Return pair
        End Function

        ''' <summary>
        ''' The legacy control record for a control event: the feature, the value to set (the start
        ''' of its range for a ranged control) and its label and type.
        ''' </summary>
        <Extension()>
        Public Function ToCapiControl(controlEvent As ControlEvent) As HomeSeerAPI.CAPI.CAPIControl
            ' A Nothing event is rejected, as in the pair conversions in this direction.
            If controlEvent Is Nothing Then Throw New ArgumentNullException(NameOf(controlEvent))
            Dim cc As New HomeSeerAPI.CAPI.CAPIControl
            cc.Ref = controlEvent.TargetRef
            cc.ControlValue = controlEvent.ControlValue
            cc.ControlString = If(controlEvent.ControlString, "")
            cc.Label = If(controlEvent.Label, "")
            ' Control type and use cross as integers, so the SDK and legacy enums must keep the
            ' same numbers.
            cc.ControlType = CType(CInt(controlEvent.ControlType), HomeSeerAPI.Enums.CAPIControlType)
            cc.ControlUse = CType(CInt(controlEvent.ControlUse), HomeSeerAPI.ePairControlUse)
            cc.CCIndex = controlEvent.ControlIndex
            Return cc
        End Function

    End Module

    ''' <summary>
    ''' Converts status graphics to and from the legacy value/graphic pairs. A graphic's label has
    ''' no place in a graphic pair; it goes to a status-only value/status pair of the same value.
    ''' </summary>
    Public Module Graphics

        <Extension()>
        Public Function ToStatusGraphic(pair As HomeSeerAPI.VSVGPairs.VGPair) As StatusGraphic
            ' Nothing maps to Nothing; a graphic made here has no label, since the label lives in
            ' a separate status-only pair.
            If pair Is Nothing Then Return Nothing
            ' A range pair yields a ranged graphic with both ends; otherwise the single value is
            ' used. A Nothing graphic path becomes "" in both cases.
            If pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                Return New StatusGraphic(If(pair.Graphic, ""), New ValueRange(pair.RangeStart, pair.RangeEnd))
            End If
            Return New StatusGraphic(If(pair.Graphic, ""), pair.Value)
        End Function

        <Extension()>
        Public Function ToLegacyVgPair(graphic As StatusGraphic) As HomeSeerAPI.VSVGPairs.VGPair
            ' A Nothing graphic is rejected, matching the other conversions toward the legacy
            ' side.
            If graphic Is Nothing Then Throw New ArgumentNullException(NameOf(graphic))
            Dim pair As New HomeSeerAPI.VSVGPairs.VGPair()
            ' Range ends or the single value are written according to IsRange, and the other form
            ' is left at the pair's defaults.
            If graphic.IsRange Then
                pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                pair.RangeStart = graphic.TargetRange.Min
                pair.RangeEnd = graphic.TargetRange.Max
            Else
                pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                pair.Set_Value = graphic.Value
            End If
            pair.Graphic = If(graphic.Graphic, "")
            Return pair
        End Function

        ''' <summary>
        ''' The status-only pairs that keep the labels of the graphics (graphics without a label
        ''' give none).
        ''' </summary>
        <Extension()>
        Public Function ToStatusOnlyVsPairs(graphics As StatusGraphicCollection) As List(Of HomeSeerAPI.VSVGPairs.VSPair)
            ' An empty list, not Nothing, comes back for a Nothing collection, so callers can
            ' always append the result.
            Dim pairs As New List(Of HomeSeerAPI.VSVGPairs.VSPair)
            If graphics Is Nothing Then Return pairs
            For Each g In graphics.Values
                ' Unlabelled graphics are skipped; for graphics at 0 labelled "Off" and at 100
                ' with no label, one pair comes back, value 0, status "Off".
                If String.IsNullOrEmpty(g.Label) Then Continue For
                ' Created as a status-only pair, so the label is shown for the value without
                ' offering a control for it.
                Dim pair As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                If g.IsRange Then
                    pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                    pair.RangeStart = g.TargetRange.Min
                    pair.RangeEnd = g.TargetRange.Max
                Else
                    pair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                    pair.Value = g.Value
                End If
                pair.Status = g.Label
                pairs.Add(pair)
            Next
            Return pairs
        End Function

    End Module

    ''' <summary>
    ''' Converts a plug-in's extra data between the legacy and the SDK form.
    ''' </summary>
    Public Module Ped

        ''' <summary>
        ''' Not marked as an extension, so it is called as Ped.ToModernType(...); a Nothing source
        ''' gives an empty SDK object rather than Nothing.
        ''' </summary>
        Public Function ToModernType(legacy As HomeSeerAPI.PlugExtraData.clsPlugExtraData) As PlugExtraData
            Dim modern As New PlugExtraData
            If legacy Is Nothing Then Return modern
            ' Named entries are copied first, key by key, then unnamed entries in the order the
            ' legacy object lists them; if either list is Nothing, that part is skipped.
            Dim keys = legacy.GetNamedKeys()
            If keys IsNot Nothing Then
                For Each key In keys
                    modern.AddNamed(key, legacy.GetNamed(key))
                Next
            End If
            Dim unNamed = legacy.GetAllUnNamed()
            If unNamed IsNot Nothing Then
                For Each item In unNamed
                    modern.AddUnNamed(item)
                Next
            End If
            Return modern
        End Function

        ''' <summary>
        ''' The reverse copy, in the same order: named keys first, then unnamed items. A Nothing
        ''' source again gives an empty object.
        ''' </summary>
        <Extension()>
        Public Function ToLegacyType(modern As PlugExtraData) As HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Dim legacy As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            If modern Is Nothing Then Return legacy
            For Each key In modern.NamedKeys
                legacy.AddNamed(key, modern.GetNamed(key))
            Next
            For Each item In modern.GetAllUnNamed()
                legacy.AddUnNamed(item)
            Next
            Return legacy
        End Function

    End Module

End Namespace

Namespace Global.HomeSeerUtil.Util

    ''' <summary>
    ''' Compares collections by content.
    ''' </summary>
    Public Module Comparisons

        ''' <summary>
        ''' True when both collections hold the same items the same number of times, in any order
        ''' (two Nothing collections are equal; Nothing and an empty collection are not).
        ''' </summary>
        Public Function IsEqual(first As IEnumerable, second As IEnumerable) As Boolean
            ' Both Nothing counts as equal and exactly one Nothing as unequal, before any item is
            ' read.
            If first Is Nothing AndAlso second Is Nothing Then Return True
            If first Is Nothing OrElse second Is Nothing Then Return False
            ' Counts each item of the first collection; keys compare with each item's own Equals
            ' and GetHashCode, so a boxed Integer 1 and a boxed Long 1 count as different items.
            Dim counts As New Dictionary(Of Object, Integer)
            ' Nothing items cannot be dictionary keys, so they are tallied separately: plus one
            ' for each in the first collection, minus one for each in the second.
            Dim nothingCount As Integer = 0
            For Each item As Object In first
                If item Is Nothing Then
                    nothingCount += 1
                    Continue For
                End If
                Dim c As Integer = 0
                ' TryGetValue leaves c at 0 when the item is new, so the first sighting stores 1.
                counts.TryGetValue(item, c)
                counts(item) = c + 1
            Next
            For Each item As Object In second
                If item Is Nothing Then
                    nothingCount -= 1
                    Continue For
                End If
                Dim c As Integer = 0
                ' An item of the second collection that is missing or already used up ends the
                ' comparison at once; for first {1, 2, 2} against second {2, 1, 1}, the second 1
                ' finds a count of 0 and the result is False.
                If Not counts.TryGetValue(item, c) OrElse c = 0 Then Return False
                counts(item) = c - 1
            Next
            ' Any leftover count means the first collection had items the second lacked; {1, 2, 2}
            ' against {2, 1} leaves 2 at a count of 1 and gives False, while {2, 1, 2} brings
            ' every count to 0 and gives True.
            Return nothingCount = 0 AndAlso counts.Values.All(Function(c) c = 0)
        End Function

    End Module

    ''' <summary>
    ''' Stores an object as a Base64 text of its binary serialization, and reads it back.
    ''' </summary>
    Public Module DataEncoding

        Public Function ToBase64String(obj As Object) As String
            ' Nothing passes through as Nothing, and FromBase64String turns Nothing back into the
            ' default of T.
            If obj Is Nothing Then Return Nothing
            Using ms As New MemoryStream()
                Dim bf As New BinaryFormatter()
                ' BinaryFormatter serializes the whole object graph, and Serialize throws when any
                ' type in it is not marked serializable, as CoreDeviceItem is.
                bf.Serialize(ms, obj)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        Public Function FromBase64String(Of T)(data As String) As T
            ' Nothing or blank text gives the default of T: Nothing for a reference type, zero or
            ' an all-default structure for a value type.
            If String.IsNullOrWhiteSpace(data) Then Return Nothing
            ' Text that is not valid Base64 makes Convert.FromBase64String throw a FormatException
            ' before anything is deserialized.
            Using ms As New MemoryStream(Convert.FromBase64String(data))
                Dim bf As New BinaryFormatter()
                ' DirectCast throws InvalidCastException when the stored object is not a T, so T
                ' must match the type that was serialized.
                Return DirectCast(bf.Deserialize(ms), T)
            End Using
        End Function

    End Module

End Namespace
