Namespace Classes
    ''' <summary>
    ''' What every event trigger or condition class (EvTrig_*) offers the event engine and the web
    ''' pages: its kind and sub-kind, the trigger group it belongs to, whether it is used as a
    ''' condition, its flag bits, its sub-trigger names, and the settings page it builds, reads back
    ''' and describes.
    ''' </summary>
    Public Interface EvTrig_BASE
        ReadOnly Property TriggerType As TRIGGER_TYPE
        Property TriggerSubType As Integer
        ReadOnly Property TriggerName As String
        ReadOnly Property TriggerConfigured As Boolean
        Property TriggerGroupID As Short
        Property evRef As Integer
        Property Condition As Boolean
        ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        Property iTrigMisc As UInteger
        Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean
        Sub Misc_Set(ByVal Misc As evTrigMISC)
        Sub Misc_Clear(ByVal Misc As evTrigMISC)
        ReadOnly Property SubTriggerCount As Integer
        ReadOnly Property SubTriggerName As String
        ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String
        Property UIMessage As String
        Function BuildUI(ByVal sUnique As String) As String
        Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
        Function FormatUI() As String
    End Interface
End Namespace
