Namespace Classes
    ''' <summary>
    ''' The device members that the older code (device pages, the thermostat poll of SC_main, the
    ''' plug-in IO devices, the status helpers of Global_Utils.Devices) reads under their plain
    ''' names. The IO type and the on level are saved with the device among its named extra data
    ''' (key "Legacy"); the status and the poll counters live only while the program runs.
    ''' </summary>
    Partial Public Class DeviceClass

        ''' <summary>
        ''' The saved values of this piece.
        ''' </summary>
        <Serializable()>
        Private Class LegacyDeviceData
            Public iotype As Short
            Public sldim As Integer
        End Class

        Private Const LEGACY_DATA_KEY As String = "Legacy"
        Private Shared ReadOnly LegacyDefaults As New LegacyDeviceData

        Private Function LGR() As LegacyDeviceData
            If mvarPlugExtraData Is Nothing Then Return LegacyDefaults
            Dim d As LegacyDeviceData = TryCast(mvarPlugExtraData.GetNamed(LEGACY_DATA_KEY), LegacyDeviceData)
            If d Is Nothing Then Return LegacyDefaults
            Return d
        End Function

        Private Function LGW() As LegacyDeviceData
            Dim ped As HomeSeerAPI.PlugExtraData.clsPlugExtraData = HSPlugExtraData
            Dim d As LegacyDeviceData = TryCast(ped.GetNamed(LEGACY_DATA_KEY), LegacyDeviceData)
            If d IsNot Nothing Then Return d
            d = New LegacyDeviceData
            If Not ped.AddNamed(LEGACY_DATA_KEY, d) Then
                Dim stored As LegacyDeviceData = TryCast(ped.GetNamed(LEGACY_DATA_KEY), LegacyDeviceData)
                If stored IsNot Nothing Then Return stored
            End If
            Return d
        End Function

        ''' <summary>
        ''' The kind of an interface's IO device as the device pages read it: 0 infrared, 1 input, 2
        ''' output, 3 analog, 4 control (a device an interface controls by commands).
        ''' </summary>
        Public Property iotype() As Short
            Get
                Return LGR.iotype
            End Get
            Set(ByVal value As Short)
                LGW.iotype = value
            End Set
        End Property

        ''' <summary>
        ''' The level in percent a dimmer goes to when switched on (the "On Level" of the device page).
        ''' </summary>
        Public Property sldim() As Integer
            Get
                Return LGR.sldim
            End Get
            Set(ByVal value As Integer)
                LGW.sldim = value
            End Set
        End Property

        ''' <summary>
        ''' Poll counters of a device whose type runs a script: tag counts the minutes down to the
        ''' next run, tag1 holds the poll rate last read.
        ''' </summary>
        <NonSerialized()> Private mvarTag As Integer
        <NonSerialized()> Private mvarTag1 As Integer

        Public Property tag() As Integer
            Get
                Return mvarTag
            End Get
            Set(ByVal value As Integer)
                mvarTag = value
            End Set
        End Property

        Public Property tag1() As Integer
            Get
                Return mvarTag1
            End Get
            Set(ByVal value As Integer)
                mvarTag1 = value
            End Set
        End Property

        ''' <summary>
        ''' True when the thermostat script of the device reports that it has a cooling setpoint.
        ''' </summary>
        <NonSerialized()> Private mvarSupportsCool As Boolean

        Public Property supports_cool_setpoint() As Boolean
            Get
                Return mvarSupportsCool
            End Get
            Set(ByVal value As Boolean)
                mvarSupportsCool = value
            End Set
        End Property

        ''' <summary>
        ''' Set on a working copy of a device (the device page's edit copy): its changes are not
        ''' reported as changes of a device.
        ''' </summary>
        <NonSerialized()> Private mvarSuppressChangeCallbacks As Boolean

        Public Property suppress_change_callbacks() As Boolean
            Get
                Return mvarSuppressChangeCallbacks
            End Get
            Set(ByVal value As Boolean)
                mvarSuppressChangeCallbacks = value
            End Set
        End Property

#Region "Status"
        ''' <summary>
        ''' The status last set through the status helpers (2 on, 3 off, 4 dim, 17 unknown ...) and
        ''' the value the device had right after it was set; 0 when none was set.
        ''' </summary>
        <NonSerialized()> Private mvarLegacyStatus As Integer
        <NonSerialized()> Private mvarLegacyStatusValue As Double

        ''' <summary>
        ''' Keeps the status for the device's present (pending) value.
        ''' </summary>
        Friend Sub LegacyStatus_Set(ByVal status As Integer)
            mvarLegacyStatus = status
            mvarLegacyStatusValue = NewDevValue
        End Sub

        ''' <summary>
        ''' The status kept, while the value is still the one it was set with; otherwise the status
        ''' the value shows: 17 for an invalid value, 3 at 0, 4 between 0 and 100 on a dimmable
        ''' device, else 2.
        ''' </summary>
        Friend Function LegacyStatus_Get() As Integer
            If mvarLegacyStatus <> 0 AndAlso mvarLegacyStatusValue = NewDevValue Then Return mvarLegacyStatus
            Dim v As Double = If(ChangedValueORString, NewDevValue, HSdevValue)
            If InvalidValue Then Return 17
            If v = 0 Then Return 3
            If HSCan_Dim AndAlso v > 0 AndAlso v < 100 Then Return 4
            Return 2
        End Function

        ''' <summary>
        ''' The device status under its plain name (the status helpers' codes); setting it keeps the
        ''' status without changing the value.
        ''' </summary>
        Public Property status() As Integer
            Get
                Return LegacyStatus_Get()
            End Get
            Set(ByVal value As Integer)
                LegacyStatus_Set(value)
            End Set
        End Property
#End Region

    End Class
End Namespace
