Namespace Classes

    ''' <summary>
    ''' A condition that holds when the global conditions of the event's group hold
    ''' (Trigger.CheckGlobalConditions: conditions in one group ANDed, the groups ORed). It lets
    ''' every event of a group share one set of conditions; the pages offer it only where group
    ''' conditions are allowed.
    ''' </summary>
    <Serializable()>
    Friend Class EvTrig_GLOBAL_CONDITIONS
        Inherits EvTrig_Common

        Public Overrides ReadOnly Property TriggerType As TRIGGER_TYPE
            Get
                Return TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
            End Get
        End Property

        Public Overrides ReadOnly Property TriggerName As String
            Get
                Return "The Group's Conditions are True"
            End Get
        End Property

        Public Overrides ReadOnly Property HasTriggers As Boolean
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

        Protected Overrides Function IsConfigured() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' True when the group conditions of ev's group hold at TimeVal; an event without a group
        ''' or a group without conditions passes.
        ''' </summary>
        Public Function TriggerTrue(ByVal ev As EventClass, ByVal TimeVal As Date) As Boolean
            If ev Is Nothing Then ev = OwnerEvent()
            If ev Is Nothing Then Return False
            Return Trigger.CheckGlobalConditions(ev, TimeVal)
        End Function

        Friend Overrides Function BuildUI(ByVal sUnique As String) As String
            Return ""
        End Function

        Friend Overrides Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String
            Return ""
        End Function

        Friend Overrides Function FormatUI() As String
            Dim ev As EventClass = OwnerEvent()
            If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then
                Return "The conditions of group " & ev.EvGroup.Group & " are true"
            End If
            Return "The group's conditions are true"
        End Function

    End Class

End Namespace
