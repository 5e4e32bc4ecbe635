Imports System.Collections.Generic
Imports System.Linq

Namespace Global.HomeSeer.PluginSdk.Devices.Controls

    ''' <summary>
    ''' How a status control is drawn. The values are those of the legacy control types
    ''' (CAPIControlType), which the converters pass on as numbers.
    ''' </summary>
    Public Enum EControlType
        Button = CInt(HomeSeerAPI.Enums.CAPIControlType.Button)
    End Enum

    ''' <summary>
    ''' What a control does. The values are those of the legacy pair control use
    ''' (ePairControlUse); the web pages list and show them by number.
    ''' </summary>
    Public Enum EControlUse
        NotSpecified = CInt(HomeSeerAPI.ePairControlUse.Not_Specified)
        [On] = CInt(HomeSeerAPI.ePairControlUse._On)
        Off = CInt(HomeSeerAPI.ePairControlUse._Off)
        [Dim] = CInt(HomeSeerAPI.ePairControlUse._Dim)
        ColorControl = CInt(HomeSeerAPI.ePairControlUse._ColorControl)
    End Enum

    ''' <summary>
    ''' Where a control sits in a feature's control grid (1-based row and column).
    ''' </summary>
    <Serializable()>
    Public Class ControlLocation
        Public Property Row As Integer = 1
        Public Property Column As Integer = 1
        Public Property ColumnSpan As Integer = 1

        Public Sub New()
        End Sub

        Public Sub New(row As Integer, column As Integer, Optional columnSpan As Integer = 1)
            Me.Row = row
            Me.Column = column
            Me.ColumnSpan = columnSpan
        End Sub
    End Class

    ''' <summary>
    ''' A control of a feature: the value (or range) it sets and how it is shown.
    ''' </summary>
    <Serializable()>
    Public Class StatusControl
        Private _targetRange As New ValueRange
        Private _location As New ControlLocation

        Public Property ControlType As EControlType = EControlType.Button
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified
        Public Property Label As String = ""
        Public Property TargetValue As Double
        Public Property IsRange As Boolean
        ''' <summary>Text shown before and after a ranged value, its decimals and the offset
        ''' added to the value before it is shown.</summary>
        Public Property RangePrefix As String = ""
        Public Property RangeSuffix As String = ""
        Public Property RangeDecimals As Integer
        Public Property RangeOffset As Double
        ''' <summary>Whether the value is shown with the label.</summary>
        Public Property IncludeValues As Boolean

        Public Sub New()
        End Sub

        Public Sub New(type As EControlType)
            ControlType = type
        End Sub

        Public Property TargetRange As ValueRange
            Get
                Return _targetRange
            End Get
            Set(value As ValueRange)
                _targetRange = If(value, New ValueRange)
            End Set
        End Property

        Public Property Location As ControlLocation
            Get
                Return _location
            End Get
            Set(value As ControlLocation)
                _location = If(value, New ControlLocation)
            End Set
        End Property

        Public Function IsValueInRange(value As Double) As Boolean
            If IsRange Then Return _targetRange.IsValueInRange(value)
            Return value = TargetValue
        End Function

        ''' <summary>
        ''' The text the control shows for value: for a range, the value plus the offset, rounded to
        ''' the decimals, between prefix and suffix; otherwise the label, followed by the value when
        ''' IncludeValues is set. Tokens @%0@, @%1@ ... take the feature's additional status data.
        ''' </summary>
        Public Function GetLabelForValue(value As Double, Optional additionalData As String() = Nothing) As String
            Dim s As String
            If IsRange Then
                Dim dec As Integer = Math.Max(0, RangeDecimals)
                Dim shown As Double = Math.Round(value + RangeOffset, dec)
                s = If(RangePrefix, "") & shown.ToString("F" & dec.ToString) & If(RangeSuffix, "")
            Else
                s = If(Label, "")
                If IncludeValues Then s &= " " & value.ToString
            End If
            If additionalData IsNot Nothing Then
                For i As Integer = 0 To additionalData.Length - 1
                    s = s.Replace("@%" & i.ToString & "@", If(additionalData(i), ""))
                Next
            End If
            Return s
        End Function
    End Class

    ''' <summary>
    ''' The status controls of a feature, in the order they were added.
    ''' </summary>
    <Serializable()>
    Public Class StatusControlCollection
        Private ReadOnly _controls As New List(Of StatusControl)

        Public ReadOnly Property Count As Integer
            Get
                Return _controls.Count
            End Get
        End Property

        Public ReadOnly Property Values As List(Of StatusControl)
            Get
                Return New List(Of StatusControl)(_controls)
            End Get
        End Property

        ''' <summary>
        ''' The control whose value (or range) covers controlValue; KeyNotFoundException when none
        ''' does.
        ''' </summary>
        Default Public ReadOnly Property Item(controlValue As Double) As StatusControl
            Get
                Dim c = GetControlForValue(controlValue)
                If c Is Nothing Then Throw New KeyNotFoundException($"No status control for the value {controlValue}")
                Return c
            End Get
        End Property

        Public Sub Add(control As StatusControl)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            _controls.Add(control)
        End Sub

        Public Sub AddRange(controls As IEnumerable(Of StatusControl))
            If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))
            For Each c In controls
                Add(c)
            Next
        End Sub

        Public Function GetControlForValue(value As Double) As StatusControl
            Return _controls.FirstOrDefault(Function(c) c.IsValueInRange(value))
        End Function

        ''' <summary>The controls whose value or range lies within min..max.</summary>
        Public Function GetControlsForRange(min As Double, max As Double) As List(Of StatusControl)
            Return _controls.Where(Function(c) If(c.IsRange, c.TargetRange.Min >= min AndAlso c.TargetRange.Max <= max, c.TargetValue >= min AndAlso c.TargetValue <= max)).ToList()
        End Function
    End Class

    ''' <summary>
    ''' A control as a plug-in sends it to AddDeviceActionToEvent: the feature, the value to set and
    ''' the control's label and type.
    ''' </summary>
    <Serializable()>
    Public Class ControlEvent
        Public Property TargetRef As Integer
        Public Property ControlValue As Double
        Public Property ControlString As String = ""
        Public Property Label As String = ""
        Public Property ControlType As EControlType = EControlType.Button
        Public Property ControlUse As EControlUse = EControlUse.NotSpecified
        Public Property ControlIndex As Integer

        Public Sub New()
        End Sub

        Public Sub New(targetRef As Integer)
            Me.TargetRef = targetRef
        End Sub
    End Class

End Namespace

Namespace Global.HomeSeer.PluginSdk.Devices.Identification

    ''' <summary>
    ''' Which API a device or feature follows. Device (512) and Feature (513) are the two that the
    ''' device pages use as defaults; they share the number space of the legacy device API.
    ''' </summary>
    Public Enum EApiType
        NotSpecified = 0
        Device = 512
        Feature = 513
    End Enum

    ''' <summary>
    ''' The name the device type page reads the API type under; the same values as EApiType.
    ''' </summary>
    Public Enum EDeviceApi
        NotSpecified = EApiType.NotSpecified
        Device = EApiType.Device
        Feature = EApiType.Feature
    End Enum

    ''' <summary>
    ''' The type of a device (TypeInfo.Type where the API type is Device). The device pages draw
    ''' type 8 as a thermostat and type 10 as a media player.
    ''' </summary>
    Public Enum EDeviceType
        Generic = 0
        Thermostat = 8
        Media = 10
    End Enum

    ''' <summary>
    ''' The type of a feature (TypeInfo.Type where the API type is Feature).
    ''' </summary>
    Public Enum EFeatureType
        Generic = 0
        ThermostatStatus = 16
        ThermostatControl = 17
        Media = 32
        Energy = 256
    End Enum

    ''' <summary>Sub types of an energy feature; Watts (1) is what the energy totals add up.</summary>
    Public Enum EEnergyFeatureSubType
        Generic = 0
        Watts = 1
    End Enum

    ''' <summary>Sub types of a thermostat control feature.</summary>
    Public Enum EThermostatControlFeatureSubType
        Generic = 0
        HeatingSetPoint = 1
        CoolingSetPoint = 2
        ModeSet = 3
        FanModeSet = 4
        AutoChangeoverSetPoint = 5
    End Enum

    ''' <summary>Sub types of a thermostat status feature.</summary>
    Public Enum EThermostatStatusFeatureSubType
        Generic = 0
        ModeStatus = 1
        FanModeStatus = 2
    End Enum

    ''' <summary>Sub types of a media feature; the media card reads 1 as the player status,
    ''' 4 as the volume and 14 as the artwork image.</summary>
    Public Enum EMediaFeatureSubType
        Generic = 0
        PlayerStatus = 1
        Volume = 4
        Artwork = 14
    End Enum

    ''' <summary>
    ''' How a device record relates to others. The values are those of the legacy relationship, so
    ''' a value passes unchanged between a device record and an SDK device.
    ''' </summary>
    Public Enum ERelationship
        Not_Set = CInt(HomeSeerAPI.Enums.eRelationship.Not_Set)
        Indeterminate = CInt(HomeSeerAPI.Enums.eRelationship.Indeterminate)
        Parent_Root = CInt(HomeSeerAPI.Enums.eRelationship.Parent_Root)
        Standalone = CInt(HomeSeerAPI.Enums.eRelationship.Standalone)
        Child = CInt(HomeSeerAPI.Enums.eRelationship.Child)
        Feature_Parent = CInt(HomeSeerAPI.Enums.eRelationship.Feature_Parent)
    End Enum

    ''' <summary>
    ''' The type of a device or feature: its API, type and sub type (numbers as the legacy device
    ''' type record holds them) and a summary text.
    ''' </summary>
    <Serializable()>
    Public Class TypeInfo
        Public Property ApiType As EApiType = EApiType.NotSpecified
        Public Property Type As Integer
        Public Property SubType As Integer
        Public Property SubTypeDescription As String = ""
        Public Property Summary As String = ""

    End Class

End Namespace
