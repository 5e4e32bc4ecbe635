' Models a scheduler event and the small records that describe one trigger firing. EventClass
' holds an event's identity, its group link, cleaned display text, a bit-flag word, its trigger
' and action collections, and the data for the retrigger delay. Setting evRef pushes the number
' into both collections. The group is stored only as a number and is looked up through
' EventManager each time it is read. Each clsEventTriggerEval_ class reports one fixed
' TRIGGER_TYPE and carries the time, host, voice command and phone line common to
' clsEventTriggerEval_BASE, plus data for its own kind of trigger.
Namespace Classes
''' <summary>
'''     Represents a Scheduler Event
''' </summary>
<Serializable>
Public Class EventClass

    ''' <summary>
    ''' All starting values come from the field initializers, so this parameterless constructor has
    ''' nothing to do; Newtonsoft.Json can use it to create instances before filling them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the constant 1.2 for every instance, whatever data the event holds.
    ''' </summary>
    Public ReadOnly Property Version As Double
        Get
            Return 1.2
        End Get
    End Property


    'Event Properties
    Private mvarevRef As Integer

    ''' <summary>
    ''' Group number, where 0 means the event has no group. Assigning this public field directly
    ''' skips the existence check that SetEvGroup makes.
    ''' </summary>
    Public mvarGroupRef As Integer

    Private mvarName As String = ""

    Private mvarVoiceCommand As String = ""

    'Misc
    Private mvar_evMisc As UInt32

    Private RenumberNeeded As Boolean = False

    Private mvarUserAccess As String = "Any"

    ''' <summary>
    ''' With DefaultValue(True) and IgnoreAndPopulate, Newtonsoft.Json leaves Enabled out of the
    ''' output when it is True, and sets it to True when the property is missing on read. UserNote,
    ''' Retrigger_Delay, VoiceCommand, sType and Misc use the same pattern with their own defaults.
    ''' </summary>
    <ComponentModel.DefaultValue(True)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Enabled As Boolean = True
    <ComponentModel.DefaultValue("")>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public UserNote As String = ""

    ''' <summary>
    ''' Left out of JSON by JsonIgnore, but as a public field of a Serializable class it still takes
    ''' part in .NET binary serialization.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public IOMisc As String = ""

    'Last Trigger Times
    Public Last_Trigger_Time As Date = Nothing
    ''' <summary>
    ''' Minimum number of seconds between triggers, compared in RetriggerChkOK; 0 or a negative
    ''' value turns the check off.
    ''' </summary>
    <ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Retrigger_Delay As Integer

    ''' <summary>
    ''' JsonIgnore means this flag is not written to JSON and comes back False after a JSON load.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Triggered As Boolean

    'Trigger and Action Arrays
    Public Triggers As New clsTriggersInEvent(mvarevRef)
    ''' <summary>
    ''' Triggers and Actions are both built while mvarevRef is still 0, because field initializers
    ''' run before any evRef is assigned. Setting evRef later copies the real number into both
    ''' collections.
    ''' </summary>
    Public Actions As New clsActionsInEvent(mvarevRef)

    ''plugin specific info
    Private mvarPlugExtraData As HomeSeerAPI.PlugExtraData.clsPlugExtraData

    Friend ReassignGroupTextBoxMode As Boolean = False
    Friend ReassignTypeTextBoxMode As Boolean = False
    Friend UIExpanded As Boolean = False


    ''' <summary>
    ''' The setter keeps the event and its two collections on the same number; each collection is
    ''' updated only if it is not Nothing.
    ''' </summary>
    Public Property evRef() As Integer
        Get
            Return mvarevRef
        End Get
        Set(ByVal value As Integer)
            mvarevRef = value

            If Not Triggers Is Nothing Then Triggers.evRef = value
            If Not Actions Is Nothing Then Actions.evRef = value

        End Set
    End Property

    ''' <summary>
    ''' The getter turns a Nothing backing field into "" so callers never see Nothing. The setter
    ''' stores "" for null or empty input. Otherwise it passes the value through StripHTML(value,
    ''' False) and then removes every single and double quote, so a name can never hold either quote
    ''' character.
    ''' </summary>
    Public Property Name() As String
        Get
            If mvarName Is Nothing Then mvarName = ""
            Return mvarName
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                mvarName = ""
            Else
                mvarName = StripHTML(value, False).Replace("'", "").Replace("""", "") 'strip script tags, remove single quote and double quotes
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike Name and sType, non-empty input is stored exactly as given, with no StripHTML and no
    ''' quote removal; null or empty input becomes "".
    ''' </summary>
    <ComponentModel.DefaultValue("")>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property VoiceCommand() As String
        Get
            If mvarVoiceCommand Is Nothing Then mvarVoiceCommand = ""
            Return mvarVoiceCommand
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                mvarVoiceCommand = ""
            Else
                mvarVoiceCommand = value
            End If
        End Set
    End Property

    Private mvarType As String = ""
    ''' <summary>
    ''' Backing text for sType, which is cleaned the same way as Name: StripHTML first, then both
    ''' quote characters are removed.
    ''' </summary>
    <ComponentModel.DefaultValue("")>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property sType() As String
        Get
            If mvarType Is Nothing Then mvarType = ""
            Return mvarType
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                mvarType = ""
            Else
                mvarType = StripHTML(value, False).Replace("'", "").Replace("""", "") 'strip script tags, remove single quote and double quotes
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolved on every read instead of being cached, so it reflects the current state of
    ''' EventManager. A group number below 1 gives Nothing without any lookup, and so does a missing
    ''' EventManager. Otherwise the result is whatever GetEvGroup returns for mvarGroupRef.
    ''' </summary>
    Public ReadOnly Property EvGroup() As EventGroup
        Get

            'check for orphan
            If mvarGroupRef < 1 Then Return Nothing
            If EventManager IsNot Nothing Then
                Return EventManager.GetEvGroup(mvarGroupRef)
            Else
                Return Nothing
            End If

        End Get


    End Property


    ''' <summary>
    ''' A write-only setter with three outcomes: a value below 1 stores 0; with no EventManager the
    ''' value is stored unchecked; otherwise it is stored only if GetEvGroup finds that group, and 0
    ''' is stored if it does not.
    ''' </summary>
    Public WriteOnly Property SetEvGroup() As Integer
        Set(ByVal value As Integer)

            'a check needs to be done here to ensure the group is valid
            If value < 1 Then
                mvarGroupRef = 0
            Else
                'check to make sure the group exists
                'this check will come in handy on database import and for checking triggers and actions 
                'to make sure their group id's are valid

                If EventManager Is Nothing Then
                    mvarGroupRef = value
                Else
                    Dim Grp As EventGroup = Nothing
                    ' An exception from the lookup is treated like a missing group, so the setter
                    ' stores 0 and does not let the error through.
                    Try
                        Grp = EventManager.GetEvGroup(value)
                    Catch ex As Exception
                        Grp = Nothing
                    End Try


                    If Grp Is Nothing Then
                        'requested group doesnt exist
                        mvarGroupRef = 0
                    Else
                        mvarGroupRef = value
                    End If

                End If


            End If

        End Set

    End Property

    ''' <summary>
    ''' A bitwise And followed by a Boolean conversion, so any shared bit gives True. Example: with
    ''' mvar_evMisc = 5 (bits 1 and 4), checking 4 gives 4, so True; checking 2 gives 0, so False.
    ''' Passing several flags together returns True when at least one of them is set.
    ''' </summary>
    Public Function MiscCheck(ByVal CheckMisc As evMISC) As Boolean

        'return values

        If (mvar_evMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Or-ing adds bits and leaves the others as they were. Example: 1 Or 4 gives 5. Setting a flag
    ''' that is already set changes nothing.
    ''' </summary>
    Public Sub Misc_Set(ByVal Misc As evMISC)

        'to set one or more misc values
        mvar_evMisc = mvar_evMisc Or Misc

    End Sub
    ''' <summary>
    ''' And Not clears only the given bits. Example: 5 And Not 4 gives 1. Clearing a flag that is
    ''' not set has no effect.
    ''' </summary>
    Public Sub Misc_Clear(ByVal Misc As evMISC)

        'to clear one or more misc values
        mvar_evMisc = mvar_evMisc And Not Misc

    End Sub

    ''' <summary>
    ''' Raw access to the whole flag word, which lets JSON save and restore it; it is left out of
    ''' JSON when it is 0.
    ''' </summary>
    <ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Misc() As UInt32
        Get
            Return mvar_evMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_evMisc = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first read, so the getter never returns Nothing, and later reads return that same
    ''' instance.
    ''' </summary>
    Public ReadOnly Property PlugExtraData() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Get
            If mvarPlugExtraData Is Nothing Then
                mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            End If
            Return mvarPlugExtraData
        End Get
    End Property

    ''' <summary>
    ''' Friend-only replacement for the extra data. A Nothing value is turned into a new empty
    ''' instance, so the rule that PlugExtraData is never Nothing still holds.
    ''' </summary>
    Friend WriteOnly Property PlugExtraDataSET() As HomeSeerAPI.PlugExtraData.clsPlugExtraData
        Set(ByVal value As HomeSeerAPI.PlugExtraData.clsPlugExtraData)
            If value Is Nothing Then
                mvarPlugExtraData = New HomeSeerAPI.PlugExtraData.clsPlugExtraData
            Else
                mvarPlugExtraData = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Hands back whatever Actions.GetAll returns, covering only this event's own actions and not
    ''' its group's global actions.
    ''' </summary>
    Public Function GetEventActions() As EvAct_BASE()
        Return Actions.GetAll
    End Function

    ''' <summary>
    ''' Needs the event to belong to an existing group: EvGroup returns Nothing for a group number
    ''' below 1 or when EventManager is missing, and GlobalActions is then read from that result.
    ''' </summary>
    Public Function GetEventGlobalActions() As EvAct_BASE()
        Return EvGroup.GlobalActions.GetAll
    End Function

    ''' <summary>
    ''' Builds one array with the event's own actions first, then its group's global actions, and
    ''' drops Nothing entries from both lists. An event with no actions and no group gives an empty
    ''' array rather than Nothing.
    ''' </summary>
    Friend Function GetAllEventActionsForSearch() As EvAct_BASE()
        Dim y As New List(Of EvAct_BASE)

        Dim EvAct As EvAct_BASE
        If Me.Actions IsNot Nothing AndAlso Me.Actions.Count > 0 Then
            For Each EvAct In Me.Actions.GetAll
                If EvAct IsNot Nothing Then
                    y.Add(EvAct)
                End If
            Next
        End If

        ' Each mention of EvGroup here is a separate lookup through EventManager. The test checks
        ' for a group, a non-Nothing GlobalActions and a count above zero before the loop reads
        ' it.
        If EvGroup IsNot Nothing AndAlso EvGroup.GlobalActions IsNot Nothing AndAlso EvGroup.GlobalActions.Count > 0 Then
            For Each EvAct In Me.EvGroup.GlobalActions.GetAll
                If EvAct IsNot Nothing Then
                    y.Add(EvAct)
                End If
            Next
        End If

        Return y.ToArray
    End Function

    'variable to track which voice rec was fired on (when a device value is changed)
    Private mvarVRTag As Integer = 0
    ''' <summary>
    ''' Plain storage for the voice-recognition tag; nothing in this class reads it apart from the
    ''' getter.
    ''' </summary>
    Friend Property Voice_Rec_Tag As Integer
        Get
            Return mvarVRTag
        End Get
        Set(ByVal value As Integer)
            mvarVRTag = value
        End Set
    End Property

    Public Function VoiceRecConfirm() As Boolean

        'function returns true if this event is to be fired AND 
        'one of the voice_recognition triggers is set to confirm before completion
        'note: this should only be used in the GetCondTrigFalse

        'also note:  if this function returns TRUE and the voice is not what was expected, when event 
        'progress is monitored, this event will not be updated as a completion
        'the event can then be fired again by a different voice
        'we must make allowances if this case (ie only one process tag, if the tag doesnt exist
        'the process should be forgotten
        'or the system should make sure we are looking for more than one tag so a new tag can be 
        'added to the same event


        If Triggers Is Nothing Then Return False
        ' Returns on the first trigger that is a voice-recognition trigger and also has the
        ' VOICE_CONFIRM flag in its own Misc bits. Nothing entries from GetAll are skipped, and a
        ' voice trigger without that flag does not count.
        For Each T As EvTrig_BASE In Triggers.GetAll
            If T Is Nothing Then Continue For
            If T.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC AndAlso T.Misc(evTrigMISC.VOICE_CONFIRM) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' True as soon as any non-Nothing trigger has type TYPE_VOICE_REC, whether or not it asks for
    ''' confirmation; it is False when Triggers is Nothing or has no such trigger.
    ''' </summary>
    Public Function HasVoiceTrigger() As Boolean

        If Triggers Is Nothing Then Return False

        For Each T As EvTrig_BASE In Triggers.GetAll
            If T Is Nothing Then Continue For
            If T.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Refuses only when three things hold: a last trigger time is set, the delay is positive, and
    ''' fewer whole seconds than the delay have passed. Example: last trigger 10:00:00, delay 30,
    ''' now 10:00:20 gives a DateDiff of 20, and 20 &lt; 30, so False. At 10:00:30 the difference is
    ''' 30, which is not below 30, so True.
    ''' </summary>
    Public Function RetriggerChkOK(ByVal dateNtime As Date) As Boolean

        'function will validate if retrigger delay is met and return true
        'otherwise will return false

        'older events will not have a last trigger time but will have a new retrigger delay set by default
        'therefore if the last trigger time is nothing, just return true and let the event fire if all trigger and condition 
        'requirements are met
        'if we just upgraded from older version, do not use the retrigger delay on the first event run
        'the event will get a true retrigger LastTriggerTime upon successful completion
        Try
            ' Last_Trigger_Time is compared with Nothing, which for a Date is its default value,
            ' so an event that has never stored a trigger time passes at once. Both times go
            ' through DateTimeRound at second granularity before DateDiff counts whole seconds.
            If Me.Last_Trigger_Time <> Nothing AndAlso Me.Retrigger_Delay > 0 AndAlso DateDiff(DateInterval.Second, DateTimeRound(Me.Last_Trigger_Time, DateInterval.Second, True), DateTimeRound(dateNtime, DateInterval.Second, True)) < Me.Retrigger_Delay Then
                'too soon, return false here to exit this event
                Return False
            End If
        Catch ex As Exception
            ' Any exception in the check is logged through fDEBUG_EVENTS, and the method then
            ' returns True, as if the delay had been met.
            fDEBUG_EVENTS("Exception checking Retrigger time: " & ex.Message)
        End Try

        'otherwise return true
        Return True

    End Function

End Class


''' <summary>
''' Trigger record for TYPE_COUNTER. On top of the shared members it carries CounterName, which is
''' stored as "" whenever StringIsNullOrEmpty flags the input.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_COUNTER
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Each record class returns one hard-coded TRIGGER_TYPE, so the type cannot change after
    ''' creation; the record's class alone decides it.
    ''' </summary>
    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_COUNTER
        End Get
    End Property

    Private mvarTV As Date
    ''' <summary>
    ''' Plain storage with no checks; in every record class an unset TimeVal stays at the default
    ''' Date.
    ''' </summary>
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarName As String = ""
    ''' <summary>
    ''' Both the getter and the setter pass values through StringIsNullOrEmpty, so a value it flags
    ''' is both returned and stored as "".
    ''' </summary>
    Public Property CounterName() As String
        Get
            If StringIsNullOrEmpty(mvarName) Then
                Return ""
            Else
                Return mvarName
            End If
        End Get
        Set(ByVal value As String)
            If StringIsNullOrEmpty(value) Then
                mvarName = ""
            Else
                mvarName = value
            End If
        End Set
    End Property

    Private mvarHost As String = ""
    ''' <summary>
    ''' The value is assigned first and then a Nothing is replaced with "". The same pattern is used
    ''' for Host and Voice_CMD in all record classes except VOICEREC.
    ''' </summary>
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    ''' <summary>
    ''' Only Nothing is replaced; an empty string is stored as it is.
    ''' </summary>
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    ''' <summary>
    ''' Plain integer storage with no range check; it stays 0 unless set.
    ''' </summary>
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class

''' <summary>
''' Trigger record for TYPE_DATE_DAY, holding only the members shared through
''' clsEventTriggerEval_BASE.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_DATE_DAY
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_DATE_DAY
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class


''' <summary>
''' Trigger record for TYPE_MOON_PHASE, holding only the shared members.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_MOON_PHASE
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_MOON_PHASE
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class

''' <summary>
''' Trigger record for TYPE_TIMER; TimerName follows the same StringIsNullOrEmpty rule as
''' CounterName.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_TIMER
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_TIMER
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarName As String = ""

    ''' <summary>
    ''' Values that StringIsNullOrEmpty flags are returned and stored as "".
    ''' </summary>
    Public Property TimerName() As String
        Get
            If StringIsNullOrEmpty(mvarName) Then
                Return ""
            Else
                Return mvarName
            End If
        End Get
        Set(ByVal value As String)
            If StringIsNullOrEmpty(value) Then
                mvarName = ""
            Else
                mvarName = value
            End If
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class


''' <summary>
''' Trigger record for a device value change, reporting TYPE_VALUE_CHANGE. Besides the shared
''' members it carries the device number and the values before and after the change.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_DEVICE
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_VALUE_CHANGE
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    ''' <summary>
    ''' Public fields with no checks. Each Old_ value pairs with its New_ one, and the InvalidValue
    ''' flags go with the numeric values. The two strings start as "", but assigning Nothing to them
    ''' is not prevented.
    ''' </summary>
    Public dvRef As Integer
    Public Old_Value As Double
    Public New_Value As Double
    Public Old_String As String = ""
    Public New_String As String = ""
    Public Old_InvalidValue As Boolean
    Public New_InvalidValue As Boolean

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class
''' <summary>
''' Trigger record for TYPE_POP_MAIL, which can also carry an eMailEntry in the Friend field mEntry.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_EMAIL
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_POP_MAIL
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until the code that builds the record assigns an entry; it is visible only
    ''' inside this assembly.
    ''' </summary>
    Friend mEntry As eMailEntry = Nothing

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class


''' <summary>
''' Trigger record for TYPE_MANUAL. Its public evRef field is stored without any check against
''' existing events.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_MANUAL
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_MANUAL
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Public evRef As Integer

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class
''' <summary>
''' Trigger record for TYPE_PLUGIN. PlugName follows the StringIsNullOrEmpty rule, and PlugTrigger
''' holds the HomeSeerAPI trigger information without any checks.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_PLUGIN
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_PLUGIN
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarPlugin As String = ""
    Public Property PlugName() As String
        Get
            If StringIsNullOrEmpty(mvarPlugin) Then
                Return ""
            Else
                Return mvarPlugin
            End If
        End Get
        Set(ByVal value As String)
            If StringIsNullOrEmpty(value) Then
                mvarPlugin = ""
            Else
                mvarPlugin = value
            End If
        End Set
    End Property

    Private mvarTrigger As HomeSeerAPI.IPlugInAPI.strTrigActInfo
    ''' <summary>
    ''' Plain get and set of the HomeSeerAPI strTrigActInfo value, with no validation.
    ''' </summary>
    Public Property PlugTrigger() As HomeSeerAPI.IPlugInAPI.strTrigActInfo
        Get
            Return mvarTrigger
        End Get
        Set(value As HomeSeerAPI.IPlugInAPI.strTrigActInfo)
            mvarTrigger = value
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class

''' <summary>
''' Trigger record for TYPE_PHONE, holding only the shared members; the shared Phone_Line member
''' holds the line.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_PHONE
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_PHONE
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class

''' <summary>
''' Trigger record for TYPE_TIME. Assigning Nothing to mvarTV gives it the default Date, the same as
''' leaving it out.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_TIME
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_TIME
        End Get
    End Property

    Private mvarTV As Date = Nothing
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarHost As String = ""
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            Return mvarHost
        End Get
        Set(ByVal value As String)
            mvarHost = value
            If mvarHost Is Nothing Then mvarHost = ""
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class


''' <summary>
''' Trigger record for TYPE_VOICE_REC with the phrase, a recognition id and the source. Unlike the
''' other records, its Host also turns empty strings into "" through StringIsNullOrEmpty.
''' </summary>
<Serializable> _
Public Class clsEventTriggerEval_VOICEREC
    Implements clsEventTriggerEval_BASE

    Public Sub New()

    End Sub

    Public ReadOnly Property EventTriggerEvalType() As TRIGGER_TYPE Implements clsEventTriggerEval_BASE.EventTriggerEvalType
        Get
            Return TRIGGER_TYPE.TYPE_VOICE_REC
        End Get
    End Property

    Private mvarTV As Date
    Public Property TimeVal() As Date Implements clsEventTriggerEval_BASE.TimeVal
        Get
            Return mvarTV
        End Get
        Set(ByVal value As Date)
            mvarTV = value
        End Set
    End Property

    Private mvarPhrase As String = ""

    Public Property Phrase() As String
        Get
            If StringIsNullOrEmpty(mvarPhrase) Then
                Return ""
            Else
                Return mvarPhrase
            End If
        End Get
        Set(ByVal value As String)
            If StringIsNullOrEmpty(value) Then
                mvarPhrase = ""
            Else
                mvarPhrase = value
            End If
        End Set
    End Property

    Private mvarHost As String = ""

    Public RecID As Integer
    Public VRFrom As enumFrom
    ''' <summary>
    ''' The members start at 1, so a VRFrom left at its default value 0 matches neither Phone nor
    ''' Microphone.
    ''' </summary>
    Enum enumFrom
        Phone = 1
        Microphone = 2
    End Enum

    ''' <summary>
    ''' Both directions go through StringIsNullOrEmpty, so a Nothing or flagged value is returned
    ''' and stored as "".
    ''' </summary>
    Public Property Host() As String Implements clsEventTriggerEval_BASE.Host
        Get
            If StringIsNullOrEmpty(mvarHost) Then
                Return ""
            Else
                Return mvarHost
            End If
        End Get
        Set(ByVal value As String)
            If StringIsNullOrEmpty(value) Then
                mvarHost = ""
            Else
                mvarHost = value
            End If
        End Set
    End Property

    Private mvarVoice_CMD As String = ""
    Public Property Voice_CMD() As String Implements clsEventTriggerEval_BASE.Voice_CMD
        Get
            Return mvarVoice_CMD
        End Get
        Set(ByVal value As String)
            mvarVoice_CMD = value
            If mvarVoice_CMD Is Nothing Then mvarVoice_CMD = ""
        End Set
    End Property

    Private mvarPhone_Line As Integer
    Public Property Phone_Line() As Integer Implements clsEventTriggerEval_BASE.Phone_Line
        Get
            Return mvarPhone_Line
        End Get
        Set(ByVal value As Integer)
            mvarPhone_Line = value
        End Set
    End Property

End Class

''' <summary>
''' A value type that pairs a name with a value and a selected flag. Dim fields in a Structure are
''' Public, and copies are independent because it is a value type.
''' </summary>
<Serializable> _
Public Structure DVSPair

    Dim Name As String
    Dim Value As String
    Dim Selected As Boolean

    ''' <summary>
    ''' Copies the three arguments without any checks; Name and Value can be Nothing.
    ''' </summary>
    Public Sub New(ByVal _name As String, ByVal _value As String, ByVal _selected As Boolean)

        Name = _name
        Value = _value
        Selected = _selected

    End Sub

End Structure


End Namespace
