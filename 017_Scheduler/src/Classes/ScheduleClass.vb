Namespace Classes

    ''' <summary>
    ''' Numbers the event engine's older parts still read by name.
    ''' </summary>
    Public NotInheritable Class ScheduleClass

        ''' <summary>
        ''' The sub-types of the voice trigger (EvTrig_VOICE_REC.TriggerSubType). 1 and 4 are the
        ''' two still offered; the property folds 2 and 3 into 1 and 5 into 4.
        ''' </summary>
        Public Enum evSubVOICE
            VOICE_PHRASE_FROM_ANY_SC = 1
            VOICE_COMMAND = 2
            VOICE_PHRASE_PARTIAL = 3
            VOICE_PHRASE_FROM_SPECIFIC_SC = 4
            VOICE_PHRASE_COMPLETE = 5
            VOICE_CONFIRM = 6
        End Enum

        Private Sub New()
        End Sub

    End Class

End Namespace
