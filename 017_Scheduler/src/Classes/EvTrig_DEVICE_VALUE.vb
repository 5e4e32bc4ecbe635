Imports System.Globalization
Imports System.Text

Namespace Classes

    ''' <summary>
    ''' Trigger or condition on a device's value. As a trigger it is tested for every value record
    ''' of its device (TYPE_VALUE_CHANGE, queued by Global_Utils.CommitDeviceStatusNow with the old
    ''' and the new value, also when a device is set to the value it had); sub-type 9 is also tested
    ''' once a second by the clock (IsTimeTrigger). As a condition it tests the device's current
    ''' value.
    ''' The value wanted is one value (Value), a range (ValStart to ValEnd_Spec, both included) or
    ''' any value (AnyValue).
    ''' Sub-types:
    ''' 1 the device changes and becomes the value (a condition: has the value);
    ''' 2 the device has the value (a condition; as a trigger it is no longer offered);
    ''' 3 the device has a value other than the value;
    ''' 4 the device has a value greater than the value, 5 less than the value;
    ''' 6 the device is set to the value (even to the value it had);
    ''' 7 the device is set or changes to any value;
    ''' 8 the device changes (to any other value);
    ''' 9 the device has had the value for exactly the set time (a condition: for at least that
    '''   time), counted from the device's last change.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_DEVICE_VALUE
        Inherits EvTrig_Common

        ''' <summary>
        ''' What the value choice of the device pages shows (functions.trigger_build_value_ui): the
        ''' device, how the wanted value is given, and the device's status values to choose from.
        ''' A choice's Value is the text that ProcessPostDeviceValue takes back.
        ''' </summary>
        Public Class ui_layout
            Public DeviceRef As Integer
            Public AnyValueAllowed As Boolean
            Public AnyValue As Boolean
            ''' <summary>
            ''' True when the value is typed in (the user chose to, or the device has no status
            ''' values to choose from).
            ''' </summary>
            Public SpecificValue As Boolean
            Public IsRange As Boolean
            Public Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Choices As New List(Of ui_choice)
        End Class

        ''' <summary>
        ''' One status value (or range) of the device.
        ''' </summary>
        Public Class ui_choice
            Public Name As String = ""
            Public Value As String = ""
            Public Selected As Boolean
            Public IsRange As Boolean
            Public RangeStart As Double
            Public RangeEnd As Double
        End Class

        Private Const ANY_VALUE_TEXT As String = "any"

        Private mvarDvRef As Integer
        Private mvarAnyDevice As Boolean
        Private mvarValue As Double
        Public ValStart As Double
        Public ValEnd_Spec As Double
        Public UseRange As Boolean
        Public AnyValue As Boolean
        Public SpecificUserForced As Boolean
        Private mvarDeviceTimeSpan As TimeSpan

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "A Device's Value is..."
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 9
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Dim i As Integer = If(iSubTrig < 0, TriggerSubType, iSubTrig)
                Select Case i
                    Case 1 : Return If(Condition, "This Device has a Value Equal to...", "This Device Changes and Becomes...")
                    Case 2 : Return If(Condition, "This Device's Value is Equal to...", "")
                    Case 3 : Return "This Device has a Value that is NOT Equal to..."
                    Case 4 : Return "This Device has a Value that is Greater Than..."
                    Case 5 : Return "This Device has a Value that is Less Than..."
                    Case 6 : Return If(Condition, "", "This Device had its Value Set to...")
                    Case 7 : Return If(Condition, "", "This Device had its Value Set or Changed")
                    Case 8 : Return If(Condition, "", "This Device's Value Changed")
                    Case 9 : Return If(Condition, "This Device has had a Value for at Least...", "This Device has had a Value for Exactly...")
                End Select
                Return ""
            End Get
        End Property

#Region "Device and value"

        Public Property ev_trig_dvRef As Integer
            Get
                Return mvarDvRef
            End Get
            Set(ByVal Value As Integer)
                ' -2 is the pages' "any device".
                If Value = -2 Then
                    mvarAnyDevice = True
                    Value = 0
                End If
                mvarDvRef = Value
            End Set
        End Property

        Public Property AnyDevice As Boolean
            Get
                Return mvarAnyDevice
            End Get
            Set(ByVal Value As Boolean)
                mvarAnyDevice = Value
            End Set
        End Property

        ''' <summary>
        ''' The one value wanted (when neither a range nor any value is chosen).
        ''' </summary>
        Public Property Value As Double
            Get
                Return mvarValue
            End Get
            Set(ByVal v As Double)
                mvarValue = v
            End Set
        End Property

        ''' <summary>
        ''' True for sub-type 9, which the clock tests once a second.
        ''' </summary>
        Public ReadOnly Property IsTimeTrigger As Boolean
            Get
                Return TriggerSubType = 9
            End Get
        End Property

        Public Function GetDeviceTimeSpan() As TimeSpan
            Return mvarDeviceTimeSpan
        End Function

        Public Sub SetDeviceTimeSpan(ByVal ts As TimeSpan)
            If ts.Ticks < 0 Then ts = ts.Negate
            mvarDeviceTimeSpan = ts
        End Sub

        ''' <summary>
        ''' Public so that the time is saved with the trigger.
        ''' </summary>
        Public Property DeviceTimeSpan As TimeSpan
            Get
                Return mvarDeviceTimeSpan
            End Get
            Set(ByVal ts As TimeSpan)
                SetDeviceTimeSpan(ts)
            End Set
        End Property

        Public Function DeviceTimeSpanFormatted() As String
            If mvarDeviceTimeSpan.TotalSeconds < 1 Then Return "(not yet set)"
            Return FormatTimeSpan(mvarDeviceTimeSpan, True, True, True)
        End Function

        Public Sub SetSpecificUserForced(ByVal Forced As Boolean)
            SpecificUserForced = Forced
        End Sub

        ''' <summary>
        ''' Takes the value chosen or typed on the page: "any" for any value, "r|start|end" for a
        ''' range (as the choices give it, "start|end" is read the same), otherwise a number.
        ''' </summary>
        Public Sub ProcessPostDeviceValue(ByVal Text As String)
            If Text Is Nothing Then Exit Sub
            Dim s As String = Text.Trim
            If s = "" Then Exit Sub
            If String.Equals(s, ANY_VALUE_TEXT, StringComparison.OrdinalIgnoreCase) Then
                AnyValue = True
                UseRange = False
                Exit Sub
            End If
            If s.Contains("|") Then
                Dim p() As String = s.Split("|"c)
                Dim a As Double, b As Double
                Dim i0 As Integer = If(p(0).Trim.ToLower = "r", 1, 0)
                If p.Length >= i0 + 2 AndAlso Double.TryParse(p(i0), NumberStyles.Float, CultureInfo.InvariantCulture, a) AndAlso Double.TryParse(p(i0 + 1), NumberStyles.Float, CultureInfo.InvariantCulture, b) Then
                    ValStart = Math.Min(a, b)
                    ValEnd_Spec = Math.Max(a, b)
                    UseRange = True
                    AnyValue = False
                End If
                Exit Sub
            End If
            Dim v As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, v) OrElse Double.TryParse(s, v) Then
                mvarValue = v
                UseRange = False
                AnyValue = False
            End If
        End Sub

        ''' <summary>
        ''' Whether a device value is the value (or in the range) wanted; an invalid value matches
        ''' only "any value".
        ''' </summary>
        Private Function ValueMatches(ByVal v As Double, ByVal Invalid As Boolean) As Boolean
            If AnyValue Then Return True
            If Invalid Then Return False
            If UseRange Then Return v >= ValStart AndAlso v <= ValEnd_Spec
            Return v = mvarValue
        End Function

        Private Function ValueText() As String
            If AnyValue Then Return "any value"
            Dim dv As DeviceClass = Device(mvarDvRef)
            If UseRange Then
                Return FormatValue(dv, ValStart) & " to " & FormatValue(dv, ValEnd_Spec)
            End If
            Return FormatValue(dv, mvarValue)
        End Function

        ''' <summary>
        ''' A value with the device's status text for it when it has one, e.g. "On (100)".
        ''' </summary>
        Private Shared Function FormatValue(ByVal dv As DeviceClass, ByVal v As Double) As String
            Try
                If dv IsNot Nothing AndAlso dv.VSPairs IsNot Nothing Then
                    Dim p As HomeSeerAPI.VSVGPairs.VSPair = dv.VSPairs.GetPairByValue(v, HomeSeerAPI.ePairStatusControl.Status)
                    If p IsNot Nothing Then
                        Dim t As String = p.GetPairString(v, dv.HSScaleText, dv.HSAdditionalDisplayData)
                        If Not StringIsNullOrEmpty(t) Then Return t & " (" & v.ToString & ")"
                    End If
                End If
            Catch ex As Exception
            End Try
            Return v.ToString
        End Function

        Private Shared Function Device(ByVal dvRef As Integer) As DeviceClass
            If dvRef < 1 Then Return Nothing
            Try
                Return CType(DeviceListSL.Item("K" & dvRef.ToString), DeviceClass)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' What the value choice of the pages shows for this trigger's device.
        ''' </summary>
        Public Function BuildValueSelectionUI(ByVal AllowAny As Boolean) As ui_layout
            Dim ui As New ui_layout
            ui.DeviceRef = mvarDvRef
            ui.AnyValueAllowed = AllowAny
            ui.AnyValue = AnyValue
            ui.IsRange = UseRange
            ui.Value = mvarValue
            ui.RangeStart = ValStart
            ui.RangeEnd = ValEnd_Spec
            If AllowAny Then
                ui.Choices.Add(New ui_choice With {.Name = "Any Value", .Value = ANY_VALUE_TEXT, .Selected = AnyValue})
            End If
            Dim dv As DeviceClass = Device(mvarDvRef)
            Try
                If dv IsNot Nothing AndAlso dv.VSPairs IsNot Nothing Then
                    For Each p As HomeSeerAPI.VSVGPairs.VSPair In dv.VSPairs.GetStatusPairs
                        If p Is Nothing Then Continue For
                        Dim c As New ui_choice
                        If p.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range Then
                            c.IsRange = True
                            c.RangeStart = p.RangeStart
                            c.RangeEnd = p.RangeEnd
                            c.Name = p.RangeStatusPrefix & p.RangeStart.ToString & " to " & p.RangeEnd.ToString & p.RangeStatusSuffix
                            c.Value = "r|" & p.RangeStart.ToString(CultureInfo.InvariantCulture) & "|" & p.RangeEnd.ToString(CultureInfo.InvariantCulture)
                            c.Selected = Not AnyValue AndAlso UseRange AndAlso ValStart = p.RangeStart AndAlso ValEnd_Spec = p.RangeEnd
                        Else
                            c.Name = p.Status
                            c.Value = p.Value.ToString(CultureInfo.InvariantCulture)
                            c.Selected = Not AnyValue AndAlso Not UseRange AndAlso mvarValue = p.Value
                        End If
                        ui.Choices.Add(c)
                    Next
                End If
            Catch ex As Exception
            End Try
            ui.SpecificValue = SpecificUserForced OrElse ui.Choices.Count = If(AllowAny, 1, 0)
            Return ui
        End Function

#End Region

        Protected Overrides Function IsConfigured() As Boolean
            If Not mvarAnyDevice AndAlso mvarDvRef < 1 Then Return False
            Select Case TriggerSubType
                Case 1, 3, 4, 5, 6
                    Return True
                Case 2
                    Return Condition
                Case 7, 8
                    Return Not Condition
                Case 9
                    Return Not mvarAnyDevice AndAlso mvarDeviceTimeSpan.TotalSeconds >= 1
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Tests a value record of device dvRef: its value before and after and whether each was
        ''' invalid. For a condition (and the clock's test) old and new are the device's current
        ''' value.
        ''' </summary>
        Public Function TriggerTrue(ByVal dvRef As Integer, ByVal OldValue As Double, ByVal NewValue As Double, ByVal OldInvalid As Boolean, ByVal NewInvalid As Boolean, ByVal TimeVal As Date) As Boolean
            If Not mvarAnyDevice AndAlso dvRef <> mvarDvRef Then Return False
            If Not CatchUpAllows() Then Return False
            Dim changed As Boolean = (OldValue <> NewValue) OrElse (OldInvalid <> NewInvalid)
            Select Case TriggerSubType
                Case 1
                    If Condition Then Return ValueMatches(NewValue, NewInvalid)
                    Return changed AndAlso ValueMatches(NewValue, NewInvalid)
                Case 2, 6
                    Return ValueMatches(NewValue, NewInvalid)
                Case 3
                    Return Not NewInvalid AndAlso Not ValueMatches(NewValue, NewInvalid)
                Case 4
                    Return Not NewInvalid AndAlso NewValue > If(UseRange, ValEnd_Spec, mvarValue)
                Case 5
                    Return Not NewInvalid AndAlso NewValue < If(UseRange, ValStart, mvarValue)
                Case 7
                    Return True
                Case 8
                    Return changed
                Case 9
                    If mvarAnyDevice Then Return False
                    If Not ValueMatches(NewValue, NewInvalid) Then Return False
                    Dim dv As DeviceClass = Device(mvarDvRef)
                    If dv Is Nothing Then Return False
                    If TimeVal = Nothing Then TimeVal = Now
                    Dim held As Long = CLng(Math.Floor(TimeVal.Subtract(dv.HSLast_Change).TotalSeconds))
                    Dim wanted As Long = CLng(Math.Floor(mvarDeviceTimeSpan.TotalSeconds))
                    If wanted < 1 Then Return False
                    If Condition Then Return held >= wanted
                    Return held = wanted
            End Select
            Return False
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                If TriggerSubType < 1 OrElse TriggerSubType > 9 Then Return ""
                Dim dl As New clsJQuery.jqDropList("DeviceRef" & sUnique, "Events", True)
                If Not mvarAnyDevice AndAlso Device(mvarDvRef) Is Nothing Then dl.AddItem("(Select A Device)", "", True)
                If TriggerSubType <> 9 Then dl.AddItem("Any Device", "-2", mvarAnyDevice)
                Dim names As New SortedList(StringComparer.OrdinalIgnoreCase)
                SyncLock DeviceListSL.SyncRoot
                    For Each de As DictionaryEntry In DeviceListSL
                        Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
                        If dv Is Nothing Then Continue For
                        Dim n As String = DeviceName(dv, True) & " [" & dv.HSRef.ToString & "]"
                        If Not names.ContainsKey(n) Then names.Add(n, dv.HSRef)
                    Next
                End SyncLock
                For i As Integer = 0 To names.Count - 1
                    Dim r As Integer = CInt(names.GetByIndex(i))
                    dl.AddItem(CStr(names.GetKey(i)), r.ToString, Not mvarAnyDevice AndAlso r = mvarDvRef)
                Next
                sb.Append("Device: " & dl.Build)
                Select Case TriggerSubType
                    Case 7, 8
                    Case Else
                        Dim ui As ui_layout = BuildValueSelectionUI(TriggerSubType <> 9)
                        If ui.SpecificValue Then
                            sb.Append(" Value: " & New clsJQuery.jqTextBox("DeviceValue" & sUnique, "text", If(UseRange, ValStart.ToString(CultureInfo.InvariantCulture) & "|" & ValEnd_Spec.ToString(CultureInfo.InvariantCulture), mvarValue.ToString(CultureInfo.InvariantCulture)), "Events", 10, True).Build)
                        Else
                            Dim vl As New clsJQuery.jqDropList("DeviceValue" & sUnique, "Events", True)
                            Dim anySel As Boolean = False
                            For Each c As ui_choice In ui.Choices
                                If c.Selected Then anySel = True
                            Next
                            If Not anySel Then vl.AddItem("(Select A Value)", "", True)
                            For Each c As ui_choice In ui.Choices
                                vl.AddItem(c.Name, c.Value, c.Selected)
                            Next
                            sb.Append(" Value: " & vl.Build)
                        End If
                        If TriggerSubType = 9 Then
                            Dim p As New clsJQuery.jqTimeSpanPicker("DeviceTime" & sUnique, "For:", "Events", False)
                            p.showSeconds = True
                            p.showDays = True
                            p.defaultTimeSpan = mvarDeviceTimeSpan
                            p.width = 3
                            p.submitForm = True
                            sb.Append(p.Build)
                        End If
                End Select
            Catch ex As Exception
                sb.Append("Error building Device Value UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Dim sb As New StringBuilder
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, TriggerID)
                Dim s As String = Nothing
                If f.TryGetValue("DeviceRef", s) AndAlso s <> "" Then
                    Dim r As Integer
                    If Integer.TryParse(s, r) Then
                        If r = -2 Then
                            mvarAnyDevice = True
                        Else
                            mvarAnyDevice = False
                            mvarDvRef = r
                        End If
                    End If
                End If
                If f.TryGetValue("DeviceValue", s) Then ProcessPostDeviceValue(s)
                If f.TryGetValue("DeviceTime", s) AndAlso s <> "" Then
                    Dim ts As TimeSpan
                    If TimeSpan.TryParse(s, ts) Then
                        SetDeviceTimeSpan(ts)
                    Else
                        sb.Append("Time value of " & s & " is not formatted properly.")
                    End If
                End If
            Catch ex As Exception
                sb.Append("Error processing device value UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function FormatUI() As String
            Dim sDev As String
            If mvarAnyDevice Then
                sDev = "Any device"
            ElseIf Device(mvarDvRef) Is Nothing Then
                sDev = "A device (not yet set)"
            Else
                sDev = DeviceName(mvarDvRef)
            End If
            Select Case TriggerSubType
                Case 1 : Return sDev & If(Condition, " has a value equal to ", " changes and becomes ") & ValueText()
                Case 2 : Return sDev & " has a value equal to " & ValueText()
                Case 3 : Return sDev & " has a value that is not equal to " & ValueText()
                Case 4 : Return sDev & " has a value greater than " & If(UseRange, FormatValue(Device(mvarDvRef), ValEnd_Spec), ValueText())
                Case 5 : Return sDev & " has a value less than " & If(UseRange, FormatValue(Device(mvarDvRef), ValStart), ValueText())
                Case 6 : Return sDev & " had its value set to " & ValueText()
                Case 7 : Return sDev & " had its value set or changed"
                Case 8 : Return sDev & " had its value changed"
                Case 9 : Return sDev & " has had the value " & ValueText() & If(Condition, " for at least ", " for exactly ") & DeviceTimeSpanFormatted()
            End Select
            Return ""
        End Function

    End Class

End Namespace
