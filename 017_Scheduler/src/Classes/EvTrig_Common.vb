Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace Classes

    ''' <summary>
    ''' The part that the trigger classes written after EvTrig_TIME and EvTrig_TIMER share: the
    ''' sub-type, the trigger group, the owning event, the condition flag, the misc bits and the UI
    ''' message, in the same form as those two classes keep them. Each trigger class adds its kind,
    ''' its names, its data, its settings page and its TriggerTrue.
    ''' </summary>
    <Serializable()>
    Friend MustInherit Class EvTrig_Common
        Implements EvTrig_BASE

        Private mvarTriggerSubType As Integer
        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer
        Private mvarCondition As Boolean
        Private mvarTrigMISC As UInteger
        Private mvarMessage As String = ""

        Public MustOverride ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Public MustOverride ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
        Public MustOverride ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
        ''' <summary>
        ''' The name of sub-type iSubTrig (1 to SubTriggerCount); a negative index names the stored
        ''' sub-type. "" hides a sub-type (for instance one that only works as a condition, asked for
        ''' while the trigger is not one).
        ''' </summary>
        Public MustOverride ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        ''' <summary>
        ''' True when the settings are complete. Read through TriggerConfigured, which keeps the
        ''' TRIGGER_CONFIGURED bit in step with it.
        ''' </summary>
        Protected MustOverride Function IsConfigured() As Boolean
        Friend MustOverride Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Friend MustOverride Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        Friend MustOverride Function FormatUI() As String Implements EvTrig_BASE.FormatUI

        ''' <summary>
        ''' Not written to JSON. Nothing in or out is turned into "".
        ''' </summary>
        <JsonIgnore>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then Value = ""
                mvarMessage = Value
            End Set
        End Property

        Public Overridable ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        Public Overridable ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal Value As Integer)
                mvarTriggerSubType = Value
            End Set
        End Property

        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        ''' <summary>
        ''' Reading this also sets or clears the TRIGGER_CONFIGURED bit, as in the other trigger
        ''' classes.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim ok As Boolean = False
                Try
                    ok = IsConfigured()
                Catch ex As Exception
                    ok = False
                End Try
                If ok Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return ok
            End Get
        End Property

        ''' <summary>
        ''' A group ID of 0 is left out of JSON on write and filled back in when missing on read.
        ''' </summary>
        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        <DefaultValue(False), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

        ''' <summary>
        ''' Not written to JSON; the bits are set again by the pages and by TriggerConfigured.
        ''' </summary>
        <JsonIgnore>
        Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal Value As UInteger)
                mvarTrigMISC = Value
            End Set
        End Property

        ''' <summary>
        ''' True when any of the given bits is set.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            Return (mvarTrigMISC And CheckMisc) <> 0
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

        ''' <summary>
        ''' The event that owns this trigger, Nothing when it is not (or no longer) stored.
        ''' </summary>
        Protected Function OwnerEvent() As EventClass
            Try
                If EventManager Is Nothing Then Return Nothing
                Return EventManager.GetEvent(mvarRef)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' False while the clock replays missed time (power-fail catch-up) for an event that is not
        ''' flagged INCLUDE_PF, as the time and timer triggers do.
        ''' </summary>
        Protected Function CatchUpAllows() As Boolean
            If Not gCatchingUp Then Return True
            Dim ev As EventClass = OwnerEvent()
            If ev Is Nothing Then Return True
            Return ev.MiscCheck(evMISC.INCLUDE_PF)
        End Function

        ''' <summary>
        ''' The fields of a settings post (the query string a page posts) that belong to this trigger:
        ''' control name (without its _G/_T part) to value. Fields of other triggers in the same post
        ''' and the "id" field are left out.
        ''' </summary>
        Protected Function PostFields(ByVal Data As String, ByVal TriggerID As Integer) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If StringIsNullOrEmpty(Data) Then Return d
            Dim nv As Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(Data)
            If nv Is Nothing Then Return d
            For i As Integer = 0 To nv.Count - 1
                Dim key As String = nv.GetKey(i)
                If StringIsNullOrEmpty(key) OrElse key.Trim = "id" Then Continue For
                Dim value As String = nv.Item(key)
                If value Is Nothing Then value = ""
                Dim info As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(key.Trim)
                If Not info.Decoded Then Continue For
                If info.EventTriggerGroupID <> mvarTriggerGroupID OrElse info.TriggerORActionID <> TriggerID Then Continue For
                d(info.Name_or_ID) = value.Trim
            Next
            Return d
        End Function

        ''' <summary>
        ''' Compares a value with a set one: 1 equal, 2 less than, 3 more than, 4 not equal.
        ''' </summary>
        Friend Shared Function CompareBy(ByVal CompareType As Integer, ByVal Value As Double, ByVal SetValue As Double) As Boolean
            Select Case CompareType
                Case 1 : Return Value = SetValue
                Case 2 : Return Value < SetValue
                Case 3 : Return Value > SetValue
                Case 4 : Return Value <> SetValue
            End Select
            Return False
        End Function

        ''' <summary>
        ''' The words of CompareBy's compare types, for the descriptions.
        ''' </summary>
        Friend Shared Function CompareText(ByVal CompareType As Integer) As String
            Select Case CompareType
                Case 1 : Return "equal to"
                Case 2 : Return "less than"
                Case 3 : Return "more than"
                Case 4 : Return "not equal to"
            End Select
            Return "(not yet set)"
        End Function

        ''' <summary>
        ''' A drop list of CompareBy's compare types.
        ''' </summary>
        Protected Shared Function CompareDropList(ByVal Name As String, ByVal Selected As Integer) As String
            Dim dl As New clsJQuery.jqDropList(Name, "Events", True)
            If Selected < 1 OrElse Selected > 4 Then dl.AddItem("(Select)", "", True)
            For i As Integer = 1 To 4
                dl.AddItem(CompareText(i), i.ToString, i = Selected)
            Next
            Return dl.Build
        End Function

    End Class

End Namespace
