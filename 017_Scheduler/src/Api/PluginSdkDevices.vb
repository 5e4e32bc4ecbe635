Imports System.Collections.Generic
Imports System.Linq
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Devices.Identification

Namespace Global.HomeSeer.PluginSdk.Devices

    ''' <summary>
    ''' The properties of a device or feature that the controller reads and writes by name
    ''' (GetPropertyByRef, UpdatePropertyByRef, the change dictionaries of UpdateDeviceByRef and the
    ''' data of NewDeviceData/NewFeatureData). Name, LastChange and Value are 12, 36 and 39: the
    ''' three properties whose change refreshes the last-change time (hsapplication.DeviceLookup/.FeatureUpdates).
    ''' </summary>
    Public Enum EProperty
        Ref = 0
        Address = 1
        Code = 2
        [Interface] = 3
        Location = 4
        Location2 = 5
        Image = 6
        UserNote = 7
        UserAccess = 8
        VoiceCommand = 9
        Misc = 10
        Relationship = 11
        Name = 12
        AssociatedDevices = 13
        TypeInfo = 14
        PlugExtraData = 15
        StatusString = 16
        IsValueValid = 17
        IsEnabled = 18
        StatusControls = 19
        StatusGraphics = 20
        AdditionalDisplayData = 21
        DisplayIndex = 22
        DisplayType = 23
        LastChange = 36
        Value = 39
        ''' <summary>The older name of LastChange, read by the device extensions.</summary>
        Last_Change = LastChange
        ''' <summary>The feature's position among its device's features, as CreateDevice numbers
        ''' it (1, 2, ...); the same value as DisplayIndex.</summary>
        Attributes = DisplayIndex
    End Enum

    ''' <summary>
    ''' The flags of a device's Misc bit field. They are the same bits as the legacy device flags,
    ''' so a flag passes unchanged to the device's MISC_Check.
    ''' </summary>
    <Flags()>
    Public Enum EMiscFlag As UInteger
        NO_LOG = CUInt(HomeSeerAPI.Enums.dvMISC.NO_LOG)
        STATUS_ONLY = CUInt(HomeSeerAPI.Enums.dvMISC.STATUS_ONLY)
        HIDDEN = CUInt(HomeSeerAPI.Enums.dvMISC.HIDDEN)
        DISABLE = CUInt(HomeSeerAPI.Enums.dvMISC.DISABLE)
        AUTO_VOICE_COMMAND = CUInt(HomeSeerAPI.Enums.dvMISC.AUTO_VOICE_COMMAND)
        CONFIRM_VOICE_COMMAND = CUInt(HomeSeerAPI.Enums.dvMISC.CONFIRM_VOICE_COMMAND)
        CONTROL_POPUP = CUInt(HomeSeerAPI.Enums.dvMISC.CONTROL_POPUP)
        HIDE_IN_MOBILE = CUInt(HomeSeerAPI.Enums.dvMISC.HIDE_IN_MOBILE)
        INCLUDE_POWERFAIL = CUInt(HomeSeerAPI.Enums.dvMISC.INCLUDE_POWERFAIL)
        IS_LIGHT = CUInt(HomeSeerAPI.Enums.dvMISC.IS_LIGHT)
        NO_GRAPHICS_DISPLAY = CUInt(HomeSeerAPI.Enums.dvMISC.NO_GRAPHICS_DISPLAY)
        NO_STATUS_DISPLAY = CUInt(HomeSeerAPI.Enums.dvMISC.NO_STATUS_DISPLAY)
        NO_STATUS_TRIGGER = CUInt(HomeSeerAPI.Enums.dvMISC.NO_STATUS_TRIGGER)
        SET_DOES_NOT_CHANGE_LAST_CHANGE = CUInt(HomeSeerAPI.Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
        SHOW_VALUES = CUInt(HomeSeerAPI.Enums.dvMISC.SHOW_VALUES)
        MYHS_DEVICE_CHANGE_NOTIFY = CUInt(HomeSeerAPI.Enums.dvMISC.MYHS_DEVICE_CHANGE_NOTIFY)
        ZWAVE = CUInt(HomeSeerAPI.Enums.dvMISC.ZWAVE)
        ZWAVE_CHILD = CUInt(HomeSeerAPI.Enums.dvMISC.ZWAVE_CHILD)
    End Enum

    ''' <summary>
    ''' How a feature shows on its device's card. The values are those of the core's
    ''' PriorityDisplayType (the converters pass them on as numbers).
    ''' </summary>
    Public Enum EFeatureDisplayType
        Normal = 0
        Important = 1
        Hidden = 2
    End Enum

    ''' <summary>
    ''' A range of values, Min to Max inclusive.
    ''' </summary>
    <Serializable()>
    Public Class ValueRange
        Public Property Min As Double
        Public Property Max As Double

        Public Sub New()
        End Sub

        Public Sub New(min As Double, max As Double)
            Me.Min = min
            Me.Max = max
        End Sub

        Public Function IsValueInRange(value As Double) As Boolean
            Return value >= Min AndAlso value <= Max
        End Function
    End Class

    ''' <summary>
    ''' Extra data that a plug-in keeps with a device: values stored by name and values stored in
    ''' a list without a name.
    ''' </summary>
    <Serializable()>
    Public Class PlugExtraData
        Private ReadOnly _named As New Dictionary(Of String, Object)
        Private ReadOnly _unNamed As New List(Of Object)

        Public ReadOnly Property NamedKeys As List(Of String)
            Get
                Return _named.Keys.ToList()
            End Get
        End Property

        Public Function AddNamed(key As String, data As Object) As Boolean
            If key Is Nothing OrElse _named.ContainsKey(key) Then Return False
            _named.Add(key, data)
            Return True
        End Function

        Public Function GetNamed(key As String) As Object
            Dim data As Object = Nothing
            If key IsNot Nothing AndAlso _named.TryGetValue(key, data) Then Return data
            Return Nothing
        End Function

        Public Sub AddUnNamed(data As Object)
            _unNamed.Add(data)
        End Sub

        Public Function GetAllUnNamed() As List(Of Object)
            Return New List(Of Object)(_unNamed)
        End Function
    End Class

    ''' <summary>
    ''' What a device and a feature share. Each assignment of a property is also kept as a pending
    ''' change (Changes) until RevertChanges, so a caller can send just what it changed.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class AbstractHsDevice
        Private ReadOnly _values As New Dictionary(Of EProperty, Object)
        Private ReadOnly _changes As New Dictionary(Of EProperty, Object)

        Protected Sub New(ref As Integer)
            _values(EProperty.Ref) = ref
        End Sub

        Protected Function GetValue(Of T)(prop As EProperty, defaultValue As T) As T
            Dim v As Object = Nothing
            If _changes.TryGetValue(prop, v) OrElse _values.TryGetValue(prop, v) Then
                If v Is Nothing Then Return defaultValue
                Return DirectCast(v, T)
            End If
            Return defaultValue
        End Function

        Protected Sub SetValue(prop As EProperty, value As Object)
            _values(prop) = value
            _changes(prop) = value
        End Sub

        ''' <summary>The properties assigned since the last RevertChanges.</summary>
        Public ReadOnly Property Changes As Dictionary(Of EProperty, Object)
            Get
                Return New Dictionary(Of EProperty, Object)(_changes)
            End Get
        End Property

        ''' <summary>Drops the pending changes; the values stay as they are.</summary>
        Public Sub RevertChanges()
            _changes.Clear()
        End Sub

        Public ReadOnly Property Ref As Integer
            Get
                Return GetValue(Of Integer)(EProperty.Ref, 0)
            End Get
        End Property

        Public Property Name As String
            Get
                Return GetValue(Of String)(EProperty.Name, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Name, value)
            End Set
        End Property

        Public Property Address As String
            Get
                Return GetValue(Of String)(EProperty.Address, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Address, value)
            End Set
        End Property

        Public Property [Interface] As String
            Get
                Return GetValue(Of String)(EProperty.Interface, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Interface, value)
            End Set
        End Property

        Public Property Location As String
            Get
                Return GetValue(Of String)(EProperty.Location, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Location, value)
            End Set
        End Property

        Public Property Location2 As String
            Get
                Return GetValue(Of String)(EProperty.Location2, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Location2, value)
            End Set
        End Property

        Public Property Image As String
            Get
                Return GetValue(Of String)(EProperty.Image, "")
            End Get
            Set(value As String)
                SetValue(EProperty.Image, value)
            End Set
        End Property

        Public Property UserNote As String
            Get
                Return GetValue(Of String)(EProperty.UserNote, "")
            End Get
            Set(value As String)
                SetValue(EProperty.UserNote, value)
            End Set
        End Property

        Public Property UserAccess As String
            Get
                Return GetValue(Of String)(EProperty.UserAccess, "")
            End Get
            Set(value As String)
                SetValue(EProperty.UserAccess, value)
            End Set
        End Property

        Public Property VoiceCommand As String
            Get
                Return GetValue(Of String)(EProperty.VoiceCommand, "")
            End Get
            Set(value As String)
                SetValue(EProperty.VoiceCommand, value)
            End Set
        End Property

        Public Property Misc As UInteger
            Get
                Return GetValue(Of UInteger)(EProperty.Misc, 0UI)
            End Get
            Set(value As UInteger)
                SetValue(EProperty.Misc, value)
            End Set
        End Property

        Public Property Relationship As ERelationship
            Get
                Return GetValue(Of ERelationship)(EProperty.Relationship, ERelationship.Not_Set)
            End Get
            Set(value As ERelationship)
                SetValue(EProperty.Relationship, value)
            End Set
        End Property

        Public Property AssociatedDevices As HashSet(Of Integer)
            Get
                Return GetValue(Of HashSet(Of Integer))(EProperty.AssociatedDevices, New HashSet(Of Integer))
            End Get
            Set(value As HashSet(Of Integer))
                SetValue(EProperty.AssociatedDevices, value)
            End Set
        End Property

        Public Property TypeInfo As TypeInfo
            Get
                Return GetValue(Of TypeInfo)(EProperty.TypeInfo, Nothing)
            End Get
            Set(value As TypeInfo)
                SetValue(EProperty.TypeInfo, value)
            End Set
        End Property

        Public Property PlugExtraData As PlugExtraData
            Get
                Return GetValue(Of PlugExtraData)(EProperty.PlugExtraData, Nothing)
            End Get
            Set(value As PlugExtraData)
                SetValue(EProperty.PlugExtraData, value)
            End Set
        End Property

        Public Property Value As Double
            Get
                Return GetValue(Of Double)(EProperty.Value, 0.0)
            End Get
            Set(value As Double)
                SetValue(EProperty.Value, value)
            End Set
        End Property

        ''' <summary>The status text (EProperty.StatusString).</summary>
        Public Property Status As String
            Get
                Return GetValue(Of String)(EProperty.StatusString, "")
            End Get
            Set(value As String)
                SetValue(EProperty.StatusString, value)
            End Set
        End Property

        ''' <summary>True when the current value is marked invalid (EProperty.IsValueValid
        ''' carries the same flag as the device record's InvalidValue).</summary>
        Public Property IsValueInvalid As Boolean
            Get
                Return GetValue(Of Boolean)(EProperty.IsValueValid, False)
            End Get
            Set(value As Boolean)
                SetValue(EProperty.IsValueValid, value)
            End Set
        End Property

        Public Property LastChange As Date
            Get
                Return GetValue(Of Date)(EProperty.LastChange, Date.MinValue)
            End Get
            Set(value As Date)
                SetValue(EProperty.LastChange, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A root device. Its features are filled in by GetDeviceWithFeaturesByRef and
    ''' GetAllDevices(True); FeatureDisplayPriority lists the feature refs in display order.
    ''' </summary>
    <Serializable()>
    Public Class HsDevice
        Inherits AbstractHsDevice

        Private _features As New List(Of HsFeature)
        Private _featureDisplayPriority As New List(Of Integer)

        Public Sub New(ref As Integer)
            MyBase.New(ref)
        End Sub

        Public Property Features As List(Of HsFeature)
            Get
                Return _features
            End Get
            Set(value As List(Of HsFeature))
                _features = If(value, New List(Of HsFeature))
            End Set
        End Property

        Public Property FeatureDisplayPriority As List(Of Integer)
            Get
                Return _featureDisplayPriority
            End Get
            Set(value As List(Of Integer))
                _featureDisplayPriority = If(value, New List(Of Integer))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A feature of a device, with its status controls and status graphics.
    ''' </summary>
    <Serializable()>
    Public Class HsFeature
        Inherits AbstractHsDevice

        Private ReadOnly _statusControls As New StatusControlCollection
        Private ReadOnly _statusGraphics As New StatusGraphicCollection

        Public Sub New(ref As Integer)
            MyBase.New(ref)
        End Sub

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

        Public Sub AddStatusControls(controls As IEnumerable(Of StatusControl))
            If controls Is Nothing Then Return
            _statusControls.AddRange(controls)
            SetValue(EProperty.StatusControls, _statusControls)
        End Sub

        Public Sub AddStatusGraphics(graphics As IEnumerable(Of StatusGraphic))
            If graphics Is Nothing Then Return
            _statusGraphics.AddRange(graphics)
            SetValue(EProperty.StatusGraphics, _statusGraphics)
        End Sub

        ''' <summary>The feature's position among its device's features (0 = not set).</summary>
        Public ReadOnly Property DisplayPriority As Integer
            Get
                Return GetValue(Of Integer)(EProperty.DisplayIndex, 0)
            End Get
        End Property

        Public Sub SetDisplayPriority(priority As Integer)
            SetValue(EProperty.DisplayIndex, priority)
        End Sub

        Public Property DisplayType As EFeatureDisplayType
            Get
                Return GetValue(Of EFeatureDisplayType)(EProperty.DisplayType, EFeatureDisplayType.Normal)
            End Get
            Set(value As EFeatureDisplayType)
                SetValue(EProperty.DisplayType, value)
            End Set
        End Property

        Public Property AdditionalStatusData As List(Of String)
            Get
                Return GetValue(Of List(Of String))(EProperty.AdditionalDisplayData, New List(Of String))
            End Get
            Set(value As List(Of String))
                SetValue(EProperty.AdditionalDisplayData, value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A status graphic: the image shown for one value, or for a range of values.
    ''' </summary>
    <Serializable()>
    Public Class StatusGraphic
        Private _targetRange As New ValueRange
        Private _value As Double

        Public Property Graphic As String = ""
        Public Property Label As String = ""
        Public Property IsRange As Boolean
        ''' <summary>Whether the label takes the feature's additional status data (the device
        ''' page's "has additional data" option of a range graphic).</summary>
        Public Property HasAdditionalData As Boolean

        Public Sub New()
        End Sub

        Public Sub New(imagePath As String, value As Double, Optional label As String = "")
            Graphic = imagePath
            _value = value
            Me.Label = label
            IsRange = False
        End Sub

        Public Sub New(imagePath As String, range As ValueRange, Optional label As String = "")
            Graphic = imagePath
            _targetRange = If(range, New ValueRange)
            _value = _targetRange.Min
            Me.Label = label
            IsRange = True
        End Sub

        ''' <summary>The value of a single-value graphic (a range graphic starts with its range's
        ''' start here; the range itself is TargetRange, RangeMin and RangeMax).</summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                _value = value
            End Set
        End Property

        Public Property TargetRange As ValueRange
            Get
                Return _targetRange
            End Get
            Set(value As ValueRange)
                _targetRange = If(value, New ValueRange)
            End Set
        End Property

        ''' <summary>The start of the range (the value of a single-value graphic).</summary>
        Public Property RangeMin As Double
            Get
                Return If(IsRange, _targetRange.Min, _value)
            End Get
            Set(value As Double)
                _targetRange.Min = value
            End Set
        End Property

        ''' <summary>The end of the range (the value of a single-value graphic).</summary>
        Public Property RangeMax As Double
            Get
                Return If(IsRange, _targetRange.Max, _value)
            End Get
            Set(value As Double)
                _targetRange.Max = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The status graphics of a feature, in the order they were added.
    ''' </summary>
    <Serializable()>
    Public Class StatusGraphicCollection
        Private ReadOnly _graphics As New List(Of StatusGraphic)

        Public ReadOnly Property Count As Integer
            Get
                Return _graphics.Count
            End Get
        End Property

        Public ReadOnly Property Values As List(Of StatusGraphic)
            Get
                Return New List(Of StatusGraphic)(_graphics)
            End Get
        End Property

        Public Sub Add(graphic As StatusGraphic)
            If graphic Is Nothing Then Throw New ArgumentNullException(NameOf(graphic))
            _graphics.Add(graphic)
        End Sub

        Public Sub AddRange(graphics As IEnumerable(Of StatusGraphic))
            If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
            For Each g In graphics
                Add(g)
            Next
        End Sub

        ''' <summary>The graphics whose value or range lies within min..max.</summary>
        Public Function GetGraphicsForRange(min As Double, max As Double) As List(Of StatusGraphic)
            Return _graphics.Where(Function(g) g.RangeMin >= min AndAlso g.RangeMax <= max).ToList()
        End Function
    End Class

    ''' <summary>
    ''' What CreateDevice needs to make a device and its features: the device's properties and one
    ''' property dictionary per feature.
    ''' </summary>
    <Serializable()>
    Public Class NewDeviceData
        Public Property Device As New Dictionary(Of EProperty, Object)
        Public Property FeatureData As New List(Of Dictionary(Of EProperty, Object))

        Public Sub New()
        End Sub

        Public Sub New(device As Dictionary(Of EProperty, Object), features As List(Of Dictionary(Of EProperty, Object)))
            Me.Device = If(device, New Dictionary(Of EProperty, Object))
            FeatureData = If(features, New List(Of Dictionary(Of EProperty, Object)))
        End Sub
    End Class

    ''' <summary>
    ''' What CreateFeatureForDevice needs to make one feature; AssociatedDevices holds the ref of the
    ''' device it belongs to.
    ''' </summary>
    <Serializable()>
    Public Class NewFeatureData
        Public Property Feature As New Dictionary(Of EProperty, Object)
    End Class

    ''' <summary>
    ''' Builds the data of a new feature step by step. The relationship and interface come first, so
    ''' a feature already counts as a feature when CreateDevice adds its controls and graphics.
    ''' </summary>
    Public Class FeatureFactory
        Private ReadOnly _data As New Dictionary(Of EProperty, Object)
        Private ReadOnly _controls As New StatusControlCollection
        Private ReadOnly _graphics As New StatusGraphicCollection

        Private Sub New()
        End Sub

        Public Shared Function CreateFeature(pluginId As String) As FeatureFactory
            Dim ff As New FeatureFactory
            ff._data(EProperty.Relationship) = ERelationship.Child
            ff._data(EProperty.Interface) = If(pluginId, "")
            ff._data(EProperty.Name) = ""
            Return ff
        End Function

        Public Function WithName(name As String) As FeatureFactory
            _data(EProperty.Name) = If(name, "")
            Return Me
        End Function

        Public Function WithLocation(location As String) As FeatureFactory
            _data(EProperty.Location) = If(location, "")
            Return Me
        End Function

        Public Function WithLocation2(location2 As String) As FeatureFactory
            _data(EProperty.Location2) = If(location2, "")
            Return Me
        End Function

        Public Function AddButton(targetValue As Double, targetLabel As String, Optional location As ControlLocation = Nothing, Optional controlUse As EControlUse = EControlUse.NotSpecified) As FeatureFactory
            Dim sc As New StatusControl(EControlType.Button)
            sc.TargetValue = targetValue
            sc.Label = If(targetLabel, "")
            If location IsNot Nothing Then sc.Location = location
            sc.ControlUse = controlUse
            _controls.Add(sc)
            Return Me
        End Function

        Public Function AddGraphicForValue(imagePath As String, targetValue As Double, Optional statusText As String = "") As FeatureFactory
            _graphics.Add(New StatusGraphic(imagePath, targetValue, statusText))
            Return Me
        End Function

        ''' <summary>The feature's property dictionary, controls and graphics last.</summary>
        Friend Function ToData() As Dictionary(Of EProperty, Object)
            Dim d As New Dictionary(Of EProperty, Object)(_data)
            If _controls.Count > 0 Then d(EProperty.StatusControls) = _controls
            If _graphics.Count > 0 Then d(EProperty.StatusGraphics) = _graphics
            Return d
        End Function
    End Class

    ''' <summary>
    ''' Builds the data of a new device and its features, for CreateDevice.
    ''' </summary>
    Public Class DeviceFactory
        Private ReadOnly _data As New Dictionary(Of EProperty, Object)
        Private ReadOnly _features As New List(Of FeatureFactory)

        Private Sub New()
        End Sub

        Public Shared Function CreateDevice(pluginId As String) As DeviceFactory
            Dim df As New DeviceFactory
            df._data(EProperty.Relationship) = ERelationship.Parent_Root
            df._data(EProperty.Interface) = If(pluginId, "")
            df._data(EProperty.Name) = ""
            Return df
        End Function

        Public Function WithName(name As String) As DeviceFactory
            _data(EProperty.Name) = If(name, "")
            Return Me
        End Function

        Public Function WithLocation(location As String) As DeviceFactory
            _data(EProperty.Location) = If(location, "")
            Return Me
        End Function

        Public Function WithLocation2(location2 As String) As DeviceFactory
            _data(EProperty.Location2) = If(location2, "")
            Return Me
        End Function

        Public Function WithFeature(feature As FeatureFactory) As DeviceFactory
            If feature Is Nothing Then Throw New ArgumentNullException(NameOf(feature))
            _features.Add(feature)
            Return Me
        End Function

        Public Function PrepareForHs() As NewDeviceData
            Dim features As New List(Of Dictionary(Of EProperty, Object))
            For Each f In _features
                features.Add(f.ToData())
            Next
            Return New NewDeviceData(New Dictionary(Of EProperty, Object)(_data), features)
        End Function
    End Class

End Namespace
