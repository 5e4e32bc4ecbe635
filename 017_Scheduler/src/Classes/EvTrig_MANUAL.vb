Namespace Classes

    ''' <summary>
    ''' The trigger of an event that only runs when it is asked to: from the events page, a voice or
    ''' phone command, a script or the API (hs.TriggerEvent), or a Run Event action. The clock never
    ''' fires it, and in a condition position it fails the group (TriggerEval_REMAINING), so an event
    ''' whose only trigger is manual runs only through Trigger.TriggerEvent_local or a TYPE_MANUAL
    ''' record. New events start with one.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_MANUAL
        Inherits EvTrig_Common

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_MANUAL
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "Manually Triggered"
            End Get
        End Property

        Public Overrides ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerCount As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
            Get
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Nothing to set: a manual trigger is always complete (as a trigger, not as a condition).
        ''' </summary>
        Protected Overrides Function IsConfigured() As Boolean
            Return Not Condition
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Return ""
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Return ""
        End Function

        Friend Overrides Function FormatUI() As String
            Return "This event is MANUALLY triggered"
        End Function

    End Class

End Namespace
