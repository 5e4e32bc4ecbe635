Namespace Classes
    ''' <summary>
    ''' What every event action class (EvACT_*) offers the event engine and the web pages: its kind
    ''' and name, its place in the event, its flag bits, and the settings page it builds, reads back
    ''' and describes. How an action runs (each class's own Handle) is not part of it: the classes
    ''' take different arguments for that (none; the phone line; the voice command and phone line),
    ''' so the engine calls it on the class itself after checking Action_Type.
    ''' </summary>
    Public Interface EvAct_BASE
        ReadOnly Property ActionName As String
        ReadOnly Property Action_Type As ACTION_TYPE
        Property Action_Order As Integer
        Property ActionAdvancedMode As Boolean
        ReadOnly Property ActionConfigured As Boolean
        Property evRef As Integer
        Property Misc As UInteger
        Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean
        Sub Misc_Set(ByVal Misc As evActMISC)
        Sub Misc_Clear(ByVal Misc As evActMISC)
        Property UIMessage As String
        Function BuildUI(ByVal sUnique As String) As String
        Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
        Function FormatUI() As String
        Function FormatUIBS() As String
    End Interface
End Namespace
