Namespace Classes
    ''' <summary>
    ''' A record in the trigger evaluation queue (Trigger.TriggerEvalEnqueue): what happened
    ''' (EventTriggerEvalType), when, and from which host, voice command or phone line. Each
    ''' clsEventTriggerEval_* class adds the data of its own kind.
    ''' </summary>
    Public Interface clsEventTriggerEval_BASE
        ReadOnly Property EventTriggerEvalType As TRIGGER_TYPE
        Property TimeVal As Date
        Property Host As String
        Property Voice_CMD As String
        Property Phone_Line As Integer
    End Interface
End Namespace
