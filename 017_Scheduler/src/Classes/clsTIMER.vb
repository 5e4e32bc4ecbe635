Imports Newtonsoft.Json

Namespace Classes
    ''' <summary>
    ''' A named stopwatch (the "timers" of the events and of the Timers page). It keeps the time it
    ''' has run before the current run (mvarElapsed) and, while running, when the current run began
    ''' (mvarStarted). Every reading and change takes the moment it applies to, so the event engine
    ''' can use the time of the trigger being evaluated (EvTrig_TIMER: mvarTIMER(TimeVal)).
    ''' The store (EventManager, JsonDatabase timers.json) keeps the timers by name.
    ''' </summary>
    <Serializable()>
    <JsonObject(MemberSerialization.OptIn)>
    Public Class clsTIMER

        <JsonProperty("TimerName")> Private mvarName As String = ""
        <JsonProperty("Running")> Private mvarRunning As Boolean
        <JsonProperty("Started")> Private mvarStarted As Date
        <JsonProperty("Elapsed")> Private mvarElapsed As TimeSpan = TimeSpan.Zero

        ''' <summary>
        ''' Used by the JSON store when it reads timers.json back; the fields are then filled in.
        ''' </summary>
        <JsonConstructor()>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new timer is stopped at zero. A Nothing name is kept as "".
        ''' </summary>
        Public Sub New(ByVal TName As String)
            TimerName = TName
        End Sub

        ''' <summary>
        ''' Format version of the stored timer (object_version of the old database rows).
        ''' </summary>
        Public ReadOnly Property Version() As Double
            Get
                Return CDbl(1)
            End Get
        End Property

        Public Property TimerName() As String
            Get
                If mvarName Is Nothing Then mvarName = ""
                Return mvarName
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                mvarName = value.Trim
            End Set
        End Property

        Public ReadOnly Property Running() As Boolean
            Get
                Return mvarRunning
            End Get
        End Property

        ''' <summary>
        ''' Starts the timer from zero at AtTime, whether it was running or not.
        ''' </summary>
        Public Sub T_Start_Restart(ByVal AtTime As Date)
            SyncLock Me
                mvarElapsed = TimeSpan.Zero
                mvarStarted = AtTime
                mvarRunning = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Stops the timer at AtTime and keeps its value. A stopped timer is left as it is.
        ''' </summary>
        Public Sub T_Stop(ByVal AtTime As Date)
            SyncLock Me
                If Not mvarRunning Then Exit Sub
                mvarElapsed = RunTime(AtTime)
                mvarRunning = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Lets a stopped timer run on from its value at AtTime. A running timer is left as it is.
        ''' </summary>
        Public Sub T_Resume(ByVal AtTime As Date)
            SyncLock Me
                If mvarRunning Then Exit Sub
                mvarStarted = AtTime
                mvarRunning = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sets the timer's value to NewValue as of AtTime; a running timer goes on running from
        ''' there, a stopped one stays stopped. A negative value counts as zero.
        ''' </summary>
        Public Sub T_ResetTo(ByVal NewValue As TimeSpan, ByVal AtTime As Date)
            SyncLock Me
                If NewValue < TimeSpan.Zero Then NewValue = TimeSpan.Zero
                mvarElapsed = NewValue
                mvarStarted = AtTime
            End SyncLock
        End Sub

        ''' <summary>
        ''' The timer's value at AtTime.
        ''' </summary>
        Public Function T_Clock(ByVal AtTime As Date) As TimeSpan
            SyncLock Me
                Return RunTime(AtTime)
            End SyncLock
        End Function

        ''' <summary>
        ''' The time shown for a running timer on the timers page; a timer has no end time, so
        ''' this is the time it has run up to AtTime (the same as T_Clock).
        ''' </summary>
        Public Function T_Remaining(ByVal AtTime As Date) As TimeSpan
            Return T_Clock(AtTime)
        End Function

        ''' <summary>
        ''' The timer's value at AtTime (the timers list of the web templates).
        ''' </summary>
        Public Function Elapsed(ByVal AtTime As Date) As TimeSpan
            Return T_Clock(AtTime)
        End Function

        ''' <summary>
        ''' The timer's value at AtTime (IHSApplication.TimerValue).
        ''' </summary>
        Public Function ValueNow(ByVal AtTime As Date) As TimeSpan
            Return T_Clock(AtTime)
        End Function

        ''' <summary>
        ''' The timer's value at AtTime, read as timer(AtTime).
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal AtTime As Date) As TimeSpan
            Get
                Return T_Clock(AtTime)
            End Get
        End Property

        ''' <summary>
        ''' Time run before the current run, plus the current run up to AtTime. A moment before the
        ''' start of the current run (the clock was set back) adds nothing.
        ''' </summary>
        Private Function RunTime(ByVal AtTime As Date) As TimeSpan
            If Not mvarRunning Then Return mvarElapsed
            Dim running As TimeSpan = AtTime - mvarStarted
            If running < TimeSpan.Zero Then running = TimeSpan.Zero
            Return mvarElapsed + running
        End Function

    End Class
End Namespace
