Imports System.Threading

' The state holders of one phone line: driver events waiting to be processed, and the timers and
' counters that the line's processing thread (ThreadProcessQueue) advances.
Partial Public Class hspLine

    ''' <summary>The driver events a line receives (modem_hspci / modem_hiphone EV* events).</summary>
    Private Enum ModemEventType
        EVRing
        EVCid
        EVDtmf
        EVHangUp
        EVOffHook
        EVOnHook
        EVSilence
        EVRecognition
        EVFalseRecognition
        EVDialTone
        EVReorderTone
        EVLog
        EVMaxLength
    End Enum

    ''' <summary>One driver event, queued by its EV* handler into gSensorThreadCommands.</summary>
    Private Class ModemEventData
        Public EventType As ModemEventType
        Public sDTMF As String = ""
        Public Results As SpeechLib.ISpeechRecoResult
        Public LogModuleName As String = ""
        Public LogEventDescription As String = ""
        Public CallerName1 As String = ""
        Public CallerNumber As String = ""
    End Class

    ''' <summary>A timeout of the line: Enabled, with Interval in milliseconds from Start.</summary>
    Private Class LineTimer
        Public Interval As Integer
        Private mStarted As DateTime
        Private mEnabled As Boolean

        Public Property Enabled As Boolean
            Get
                Return mEnabled
            End Get
            Set(value As Boolean)
                If value And Not mEnabled Then mStarted = DateTime.UtcNow
                mEnabled = value
            End Set
        End Property

        Public Sub Start(ByVal ms As Integer)
            Interval = ms
            mStarted = DateTime.UtcNow
            mEnabled = True
        End Sub

        Public Sub [Stop]()
            mEnabled = False
        End Sub

        ''' <summary>True once an enabled timer has run its interval.</summary>
        Public ReadOnly Property Expired As Boolean
            Get
                Return mEnabled AndAlso (DateTime.UtcNow - mStarted).TotalMilliseconds >= Interval
            End Get
        End Property
    End Class

    ''' <summary>The inter-ring timer (pulse/distinctive rings): TimeInTicks ms, InRingTick counts up.</summary>
    Private Structure RingTimer
        Public InRingTick As Integer
        Public TimeInTicks As Integer
        Public Enabled As Boolean
    End Structure

    ''' <summary>A count-down (in ticks of 10 ms) that runs while Running.</summary>
    Private Structure DelayCounter
        Public Count As Integer
        Public Running As Boolean
    End Structure

    ''' <summary>The IVR script's step timer: while Enabled, a script step every Interval ms.</summary>
    Private Class ScriptTimer
        Public Interval As Integer = 20
        Public Enabled As Boolean
    End Class

    ''' <summary>A monitored interval of the line (Duration and Interval in ms), logged when Logging.</summary>
    Private Class clsMonInt
        Public Duration As Integer
        Public Interval As Integer
        Public Logging As Boolean
    End Class

    ''' <summary>The state of a call the line is controlling (PlayPercent of the current prompt).</summary>
    Private Structure CallControlState
        Public PlayPercent As Integer
    End Structure

    ''' <summary>A DTMF grammar: its rule closing the dial menu and its digits rule (grammar XML text).</summary>
    Private Structure grammar_dtmf
        Public closerule As String
        Public digitsrule As String
    End Structure

    ''' <summary>The system telephony line state of this line.</summary>
    Private Structure line
        Public PhoneTriggerSelected As Boolean
    End Structure

End Class
