Namespace Classes

    ''' <summary>
    ''' A condition on the phase of the moon at the time tested. The sub-type is the phase, numbered
    ''' as Global_Enums.CD_MOON: 1 waning crescent, 2 last quarter, 3 waning gibbous, 4 full,
    ''' 5 waxing gibbous, 6 first quarter, 7 waxing crescent, 8 new. The lunar cycle is split in
    ''' eight equal parts centred on the new, first quarter, full and last quarter moments, counted
    ''' from the new moon of 6 January 2000, 18:14 UTC, with the mean synodic month.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_MOON_PHASE
        Inherits EvTrig_Common

        Private Const SYNODIC_DAYS As Double = 29.530588853
        Private Shared ReadOnly NEW_MOON_2000 As New DateTime(2000, 1, 6, 18, 14, 0, DateTimeKind.Utc)

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_MOON_PHASE
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "The Moon Phase is..."
            End Get
        End Property

        Public Overrides ReadOnly Property HasTriggers As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 8
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Dim i As Integer = If(iSubTrig < 0, TriggerSubType, iSubTrig)
                Dim p As String = PhaseName(i)
                If p = "" Then Return ""
                Return "The Moon is " & p
            End Get
        End Property

        ''' <summary>
        ''' The name of a CD_MOON phase, "" for any other number.
        ''' </summary>
        Friend Shared Function PhaseName(ByVal Phase As Integer) As String
            Select Case Phase
                Case 1 : Return "Waning Crescent"
                Case 2 : Return "Last Quarter"
                Case 3 : Return "Waning Gibbous"
                Case 4 : Return "Full"
                Case 5 : Return "Waxing Gibbous"
                Case 6 : Return "First Quarter"
                Case 7 : Return "Waxing Crescent"
                Case 8 : Return "New"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' The CD_MOON phase (1 to 8) at the given local time.
        ''' </summary>
        Friend Shared Function PhaseAt(ByVal TimeVal As Date) As Integer
            Dim t As DateTime = DateTime.SpecifyKind(TimeVal, DateTimeKind.Local).ToUniversalTime
            Dim age As Double = t.Subtract(NEW_MOON_2000).TotalDays / SYNODIC_DAYS
            age -= Math.Floor(age)
            ' 0 new, 1 waxing crescent, 2 first quarter ... 7 waning crescent.
            Dim eighth As Integer = CInt(Math.Floor(age * 8 + 0.5)) Mod 8
            Return 8 - eighth
        End Function

        Protected Overrides Function IsConfigured() As Boolean
            Return TriggerSubType >= 1 AndAlso TriggerSubType <= 8
        End Function

        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            If TimeVal = Nothing Then TimeVal = Now
            Return PhaseAt(TimeVal) = TriggerSubType
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Return ""
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Return ""
        End Function

        Friend Overrides Function FormatUI() As String
            Dim p As String = PhaseName(TriggerSubType)
            If p = "" Then Return ""
            Return "The moon is " & p.ToLower & " (now: " & PhaseName(PhaseAt(Now)).ToLower & ")"
        End Function

    End Class

End Namespace
