Imports System.Text

Namespace Classes

    ''' <summary>
    ''' A trigger that fires again and again at a set interval, tested once a second by the clock
    ''' (the TIME record pass of Trigger.ProcessEventTriggerEvalItem).
    ''' Sub-types (EventSetRecurringTrigger sets them from its two flags):
    ''' 1 every interval, counted from the last time it fired (Recurring_Last);
    ''' 2 every interval, counted from the top of the hour (Reference_Hour), e.g. every 15 minutes
    '''   fires at :00, :15, :30 and :45;
    ''' 3 once an hour, the interval after the top of the hour (Once_Per_Hour and Reference_Hour),
    '''   e.g. 10 minutes fires at 0:10, 1:10, 2:10 ...
    ''' A recurring trigger is a trigger only: in a condition position it fails the group
    ''' (TriggerEval_REMAINING).
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_RECURRING
        Inherits EvTrig_Common

        ''' <summary>
        ''' The interval as older saved data held it. The loaders move a non-zero value into
        ''' RecurringInterval and zero this field.
        ''' </summary>
        Public mvarRI As TimeSpan
        Private mvarInterval As TimeSpan
        Private mvarLast As Date
        Private mvarOncePerHour As Boolean
        Private mvarRefHour As Boolean

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_RECURRING
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "This Event Repeats Every..."
            End Get
        End Property

        Public Overrides ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 3
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Dim i As Integer = If(iSubTrig < 0, TriggerSubType, iSubTrig)
                ' Recurring triggers are never conditions, so as one they have no names.
                If Condition Then Return ""
                Select Case i
                    Case 1 : Return "This event runs every..."
                    Case 2 : Return "This event runs every (from the top of the hour)..."
                    Case 3 : Return "This event runs once an hour at this many minutes past..."
                End Select
                Return ""
            End Get
        End Property

        Public Property RecurringInterval As TimeSpan
            Get
                Return mvarInterval
            End Get
            Set(ByVal Value As TimeSpan)
                If Value.Ticks < 0 Then Value = Value.Negate
                mvarInterval = Value
            End Set
        End Property

        ''' <summary>
        ''' The last time the trigger fired; Nothing until it first does (the loaders set it to the
        ''' load time).
        ''' </summary>
        Public Property Recurring_Last As Date
            Get
                Return mvarLast
            End Get
            Set(ByVal Value As Date)
                mvarLast = Value
            End Set
        End Property

        Public Property Once_Per_Hour As Boolean
            Get
                Return mvarOncePerHour
            End Get
            Set(ByVal Value As Boolean)
                mvarOncePerHour = Value
            End Set
        End Property

        Public Property Reference_Hour As Boolean
            Get
                Return mvarRefHour
            End Get
            Set(ByVal Value As Boolean)
                mvarRefHour = Value
            End Set
        End Property

        Public Function GetRecurringInterval() As TimeSpan
            Return mvarInterval
        End Function

        ''' <summary>
        ''' The interval as the pages show it, e.g. "1 Hour 30 Minutes".
        ''' </summary>
        Public Function RecurringimeSpanFormatted() As String
            If mvarInterval.TotalSeconds < 1 Then Return "(not yet set)"
            Return FormatTimeSpan(mvarInterval, True, True, True)
        End Function

        Protected Overrides Function IsConfigured() As Boolean
            If Condition Then Return False
            Select Case TriggerSubType
                Case 1, 2
                    Return mvarInterval.TotalSeconds >= 1
                Case 3
                    Return mvarInterval.TotalSeconds >= 0 AndAlso mvarInterval.TotalHours < 1
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Tested once a second with the clock's time (whole seconds). Sub-type 1 fires when the
        ''' interval has passed since it last fired and remembers the time; a trigger that has not yet
        ''' fired starts counting at the first test.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            If Not CatchUpAllows() Then Return False
            Dim secs As Long = CLng(Math.Floor(mvarInterval.TotalSeconds))
            Select Case TriggerSubType
                Case 1
                    If secs < 1 Then Return False
                    If mvarLast = Nothing OrElse mvarLast > TimeVal Then
                        mvarLast = TimeVal
                        Return False
                    End If
                    If TimeVal.Subtract(mvarLast).TotalSeconds >= secs Then
                        mvarLast = TimeVal
                        Return True
                    End If
                Case 2
                    If secs < 1 Then Return False
                    Dim sinceHour As Long = TimeVal.Minute * 60L + TimeVal.Second
                    Dim sinceMidnight As Long = CLng(Math.Floor(TimeVal.TimeOfDay.TotalSeconds))
                    ' Intervals of an hour or more are counted from midnight, shorter ones restart
                    ' at each hour.
                    Dim n As Long = If(secs >= 3600, sinceMidnight, sinceHour)
                    If n Mod secs = 0 Then
                        mvarLast = TimeVal
                        Return True
                    End If
                Case 3
                    If secs >= 3600 Then Return False
                    If TimeVal.Minute * 60L + TimeVal.Second = secs Then
                        mvarLast = TimeVal
                        Return True
                    End If
            End Select
            Return False
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Dim sb As New StringBuilder
            Try
                Select Case TriggerSubType
                    Case 1, 2, 3
                        Dim p As New clsJQuery.jqTimeSpanPicker("RecurInterval" & sUnique, If(TriggerSubType = 3, "Minutes past:", "Every:"), "Events", False)
                        p.showSeconds = True
                        p.showDays = False
                        p.defaultTimeSpan = mvarInterval
                        p.width = 3
                        p.submitForm = True
                        sb.Append(p.Build)
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                sb.Append("Error building Recurring UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Dim sb As New StringBuilder
            Try
                Dim f As Dictionary(Of String, String) = PostFields(Data, TriggerID)
                Dim s As String = Nothing
                If f.TryGetValue("RecurInterval", s) AndAlso s <> "" Then
                    Dim ts As TimeSpan
                    If TimeSpan.TryParse(s, ts) Then
                        RecurringInterval = ts
                        ' A new interval counts from now.
                        mvarLast = Nothing
                    Else
                        sb.Append("Time value of " & s & " is not formatted properly.")
                    End If
                End If
            Catch ex As Exception
                sb.Append("Error processing recurring UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        Friend Overrides Function FormatUI() As String
            Select Case TriggerSubType
                Case 1 : Return "This event runs every " & RecurringimeSpanFormatted()
                Case 2 : Return "This event runs every " & RecurringimeSpanFormatted() & ", counted from the top of the hour"
                Case 3 : Return "This event runs once an hour, " & RecurringimeSpanFormatted() & " past the hour"
            End Select
            Return ""
        End Function

    End Class

End Namespace
