' Defines a scheduler event action that applies one operation to a named timer: start or restart,
' stop, resume, or set it to a chosen time span. BuildUI and its helper builders produce web
' controls for the timer name, the operation and, for a set operation, a time span picker.
' ProcessPostUI reads the posted form back, keeps only controls tagged with this action's ID, and
' updates the name, operation and span; it can also create or rename timers through EventManager.
' ActionConfigured decides whether enough has been chosen to run, FormatUI turns the settings into
' a sentence, and Handle looks up the timer, applies the operation at the current time and queues
' a trigger evaluation for that timer.
Option Strict Off
Option Explicit On

Namespace Classes
    <System.Serializable()> Public Class EvACT_TIMER
        Implements EvAct_BASE

#Region "Constructor"
        ''' <summary> Sets default properties and initializes variables </summary>
        Public Sub New()

            ' A new action starts with no message, no timer name and no chosen operation, so
            ' ActionConfigured reports False until a name and an operation are set.
            mvarMessage = ""

            mvarTName = ""

            mvarTASet = False
            ' Starts True so that a set operation with the default zero span counts as configured;
            ' it only turns False after a posted span fails to parse.
            mvarTimeSpanSet = True
        End Sub
#End Region

#Region "Variables"
        Private mvarevref As Integer ' Link to main data object that contains a reference to these conditions
        Private mvaraction_order As Integer
        Private mvarTriggerGroupID As Int16
        Private mvarMessage As String
        ''' <summary>
        ''' Bit flags of evActMISC values, combined with Or and tested with And by MiscCheck,
        ''' Misc_Set and Misc_Clear.
        ''' </summary>
        Private mvar_aMisc As UInt32 ' action misc commands'

        Private mvarActionAdvanced As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Excluded from JSON, so a message shown in the UI is never written out with the action.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                ' The getter never returns Nothing: a missing message is replaced by an empty
                ' string and stored.
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                    Exit Property
                End If
                mvarMessage = Value
            End Set
        End Property

        Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
            Get
                Return "Control a Timer"
            End Get
        End Property

        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            ' Any shared bit counts as a match; for example, with flags 5 (bits 1 and 4) and
            ' CheckMisc 4, 5 And 4 gives 4, which is not zero, so the result is True.
            If (mvar_aMisc And CheckMisc) <> 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            ' Or adds the given bits and leaves the others untouched; setting a flag that is
            ' already set changes nothing.
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            ' And Not removes only the given bits; with flags 5 and Misc 4, 5 And Not 4 leaves 1.
            mvar_aMisc = mvar_aMisc And Not Misc
        End Sub

        Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set(ByVal Value As UInt32)
                ' Replaces every flag at once, unlike Misc_Set and Misc_Clear, which change only
                ' the bits passed to them.
                mvar_aMisc = Value
            End Set
        End Property


        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                Return mvarevref
            End Get
            Set(ByVal Value As Integer)
                mvarevref = Value
            End Set
        End Property

        ''' <summary> INT32, not used YET, what this action should do in the order of actions for this event</summary>
        <System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Return mvaraction_order
            End Get
            Set(ByVal Value As Integer)

                mvaraction_order = Value

            End Set
        End Property

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_TIMER
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                ' The getter always returns True, and the setter discards whatever is assigned.
                Return True
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Checking this property has a side effect: for a set operation it also sets or clears the
        ''' ACTION_CONFIGURED misc flag to match the result; for other operations the flags are left
        ''' as they are.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements Classes.EvAct_BASE.ActionConfigured
            Get
                Dim bReturn As Boolean = True

                ' A name made only of spaces counts as missing, because it is trimmed before the
                ' check.
                If String.IsNullOrEmpty(TimerName.Trim) Then
                    bReturn = False
                End If

                If mvarTASet = False Then bReturn = False

                ' Only the set operation needs a valid time span; start, stop and resume need just
                ' a name and an operation.
                If mvarTASet And mvarTA = TIMER_ACTION_TYPE.ResetTo Then
                    If Not mvarTimeSpanSet Then bReturn = False

                    If bReturn Then
                        Misc_Set(evActMISC.ACTION_CONFIGURED)
                    Else
                        Misc_Clear(evActMISC.ACTION_CONFIGURED)
                    End If
                End If

                Return bReturn
            End Get
        End Property

#End Region


#Region "Action Specific Properties"
        ''' <summary>
        ''' Public field that is also reached through TimerName; code that uses the field directly
        ''' can see Nothing, while the property returns an empty string instead.
        ''' </summary>
        Public mvarTName As String

        ''' <summary>
        ''' Stays 0 until something assigns it; 0 is not an enum member, so BuildTimerActionSelect
        ''' shows its placeholder and FormatUI produces no text.
        ''' </summary>
        Private mvarTA As TIMER_ACTION_TYPE
        Private mvarTASet As Boolean
        Private mvarTimeSpanSet As Boolean
        ''' <summary>
        ''' Span used by the set operation; ProcessPostUI writes into it directly through
        ''' TimeSpan.TryParse, so a failed parse leaves it at TimeSpan.Zero.
        ''' </summary>
        Public TimerActionResetTo As TimeSpan

        ''' <summary>
        ''' The numeric values are what the operation dropdown posts back, and ProcessPostUI
        ''' converts them back to members with Enum.IsDefined.
        ''' </summary>
        <Serializable()> Enum TIMER_ACTION_TYPE As Integer
            ResetTo = 1
            StartOrRestart = 2
            sStop = 3
            rResume = 4
        End Enum

#End Region

#Region "Public Functions"

        ''' <summary>
        ''' sUnique is added to each control ID so that ProcessPostUI can match the posted keys back
        ''' to this action.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String
            Dim stb As New System.Text.StringBuilder

            Try
                stb.Append(BuildTimerNameSelect(sUnique) & vbCrLf)

                Dim allTimers As clsTIMER() = EventManager.GetTimers()
                ' The operation dropdown and the span picker appear only when at least one timer
                ' exists; otherwise only the name section is shown.
                If allTimers IsNot Nothing AndAlso allTimers.Count > 0 Then

                    stb.Append(BuildTimerActionSelect(sUnique) & vbCrLf)

                    If mvarTA = TIMER_ACTION_TYPE.ResetTo Then
                        stb.Append("Time value: ")
                        ' The ID prefix "TimerValue" is the name that ProcessPostUI matches when
                        ' it reads the posted span.
                        Dim jqTSPicker As New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "", "Events", False)
                        jqTSPicker.defaultTimeSpan = TimerActionResetTo
                        jqTSPicker.showDays = True
                        jqTSPicker.showSeconds = True
                        ' Posts the form whenever the span changes, so ProcessPostUI stores the
                        ' new value right away.
                        jqTSPicker.submitForm = True
                        stb.Append(jqTSPicker.Build & vbCrLf)
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Timer Action)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                ' An error is logged and also placed into the returned markup, so the page shows
                ' it in place of the controls.
                stb.Append("Exception in (Timer Action)/Build UI: " & ex.Message)
            End Try

            Return stb.ToString

        End Function

        Private Function EvAct_BASE_BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Return Me.BuildUI(sUnique)
        End Function


        ''' <summary>
        ''' Produces a dropdown with one entry per enum member, in enum value order: Set, Restart,
        ''' Stop, Resume; each entry's value is the member's number as text, such as "3" for stop.
        ''' </summary>
        Friend Function BuildTimerActionSelect(ByVal sUnique As String) As String

            Dim ddReturn As New clsJQuery.jqDropList("TimerActionSelect" & sUnique, "Events", True)

            ' Shown only while the stored operation is not a valid member, for example the initial
            ' 0; its value "0" is rejected by ProcessPostUI, so the operation stays unset.
            If Not System.Enum.IsDefined(GetType(TIMER_ACTION_TYPE), mvarTA) Then
                ddReturn.AddItem("(Select Action)", "0", True)
            End If

            Dim itemSelected As Boolean
            For Each tActionType As TIMER_ACTION_TYPE In System.Enum.GetValues(GetType(TIMER_ACTION_TYPE))

                itemSelected = False

                If mvarTA = tActionType Then
                    itemSelected = True
                End If

                Select Case tActionType

                    Case TIMER_ACTION_TYPE.ResetTo


                        ddReturn.AddItem("Set Timer", Convert.ToInt32(tActionType).ToString, itemSelected)
                    Case TIMER_ACTION_TYPE.StartOrRestart

                        ddReturn.AddItem("Restart Timer", Convert.ToInt32(tActionType).ToString, itemSelected)
                    Case TIMER_ACTION_TYPE.rResume

                        ddReturn.AddItem("Resume Timer", Convert.ToInt32(tActionType).ToString, itemSelected)
                    Case TIMER_ACTION_TYPE.sStop

                        ddReturn.AddItem("Stop Timer", Convert.ToInt32(tActionType).ToString, itemSelected)

                End Select
            Next

            Return ddReturn.Build

        End Function

        Friend Function BuildTimerNameSelect(ByVal sUnique As String) As String
            Dim allTimers() As clsTIMER
            ' A SortedList keyed by trimmed name lists the timers in name order, and the duplicate
            ' key causes Add to fail, so a repeated name is added only once.
            Dim sl As New SortedList
            Dim itemSelected As Boolean = False
            Dim stb As New System.Text.StringBuilder

            ' Normalizes the name before it is trimmed and compared below.
            If TimerName Is Nothing Then
                TimerName = ""
            End If

            Try
                allTimers = EventManager.GetTimers()
                If allTimers IsNot Nothing AndAlso allTimers.Count > 0 Then

                    For Each aTimer In allTimers

                        If aTimer IsNot Nothing Then
                            Try

                                ' If a duplicate name makes Add throw, the inner Catch drops only
                                ' that timer, so the selection check below is skipped for the
                                ' duplicate but was already done for its first occurrence.
                                sl.Add(aTimer.TimerName.Trim, aTimer.TimerName.Trim)

                                If Not (mvarTName Is Nothing) Then
                                    ' The match is case sensitive on trimmed names; it only
                                    ' decides whether the placeholder entry is needed.
                                    If aTimer.TimerName.Trim = TimerName.Trim Then
                                        itemSelected = True
                                    End If
                                End If

                            Catch
                            End Try
                        End If
                    Next

                End If

                ' The overlay is always added, even when no timers exist and no dropdown follows.
                stb.Append(Web_UI_Util.TimerOverlay(sUnique, TimerName, "events", False))

                If sl.Count > 0 Then

                    stb.Append("Timer:")

                    Dim jqdd As New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)

                    ' With no matching timer, a placeholder with an empty value is selected;
                    ' because ProcessPostUI ignores empty values and values containing "(",
                    ' posting it changes nothing.
                    If Not itemSelected Then
                        'add the default
                        jqdd.AddItem("(Select A Timer)", "", True)
                    End If

                    Dim sValue As String = ""
                    For i As Integer = 0 To sl.Count - 1

                        sValue = CStr(sl.GetByIndex(i))

                        If Not StringIsNullOrEmpty(sValue) Then
                            ' Marks the current timer as selected using a case-insensitive
                            ' comparison of trimmed names.
                            If itemSelected And sValue.Trim.ToLower = TimerName.Trim.ToLower Then
                                jqdd.AddItem(sValue, sValue, True)
                            Else
                                jqdd.AddItem(sValue, sValue, False)
                            End If
                        End If
                    Next i

                    stb.Append(jqdd.Build)

                End If

            Catch ex As Exception
                stb.Append("Error building Timer UI: " & ex.Message)
            End Try

            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns the combined user messages from this post; an empty string means nothing needed
        ''' reporting, including when Data is empty.
        ''' </summary>
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim stb As New System.Text.StringBuilder

            Dim parts As Specialized.NameValueCollection
            Dim PostStringKey As String
            Dim PostStringValue As String
            Dim bNoTimerAdd As Boolean = True
            Dim tmrPickerInfo As eventsPageBuilder.EventWebControlInfo
            Dim bSaveTimers As Boolean = False
            Dim sTimerNameSelect As String = ""
            Dim sTimerNameSelectTOO As String = ""
            Dim sNewTimerRename As String = ""
            Dim bTimerNameSelectADDED_this_pass As Boolean = False

            Try

                ' Data is an encoded query string; each key is the ID of a posted control and each
                ' value is its content.
                parts = System.Web.HttpUtility.ParseQueryString(Data)
                'If we have controls, store them in our collection
                If parts IsNot Nothing AndAlso parts.Count > 0 Then

                    'go through each control
                    For i As Integer = 0 To parts.Count - 1

                        PostStringKey = parts.GetKey(i)
                        PostStringValue = parts(PostStringKey).Trim

                        If PostStringValue Is Nothing Then PostStringValue = ""

                        If StringIsNullOrEmpty(PostStringKey) Then Continue For
                        If PostStringKey.Trim = "id" Then Continue For

                        ' Decodes a control key into its control name and the ID of the trigger or
                        ' action that owns it; only keys that decode and belong to ActionID are
                        ' handled.
                        tmrPickerInfo = eventsPageBuilder.Util_Get_Control_Info(PostStringKey.Trim)

                        If tmrPickerInfo.Decoded AndAlso tmrPickerInfo.TriggerORActionID = ActionID Then

                            Select Case tmrPickerInfo.Name_or_ID

                                Case "SaveTimers"
                                    bSaveTimers = True

                                Case "TimerActionSelect"

                                    If Not StringIsNullOrEmpty(PostStringValue) Then

                                        ' Cleared first so that a posted value that is not a valid
                                        ' member, such as the placeholder "0", leaves the action
                                        ' without a chosen operation.
                                        mvarTASet = False

                                        If IsNumeric(PostStringValue.Trim) Then

                                            Dim newActionNum As Integer
                                            Try
                                                ' Val reads the leading number, so "2" becomes 2,
                                                ' and IsDefined then maps it to StartOrRestart; a
                                                ' conversion failure becomes -1, which no member
                                                ' matches.
                                                newActionNum = Convert.ToInt32(Val(PostStringValue.Trim))
                                            Catch ex As Exception
                                                newActionNum = -1
                                            End Try

                                            If System.Enum.IsDefined(GetType(TIMER_ACTION_TYPE), newActionNum) Then
                                                mvarTA = CType(newActionNum, TIMER_ACTION_TYPE)
                                                mvarTASet = True
                                            End If

                                        End If

                                    End If

                                Case "TimerValue"

                                    If Not StringIsNullOrEmpty(PostStringValue.Trim) Then

                                        ' Accepts the standard TimeSpan text forms, for example
                                        ' "1.02:03:04" for 1 day, 2 hours, 3 minutes and 4
                                        ' seconds; on failure the span becomes zero and the action
                                        ' counts as unconfigured for a set operation.
                                        If TimeSpan.TryParse(PostStringValue.Trim, TimerActionResetTo) Then
                                            mvarTimeSpanSet = True
                                        Else
                                            mvarTimeSpanSet = False
                                            stb.Append("The timer timespan value " & PostStringValue & " was not understood.")
                                        End If

                                    End If

                                Case "TimerNameSelect", "TimerNameSelectTOO"

                                    'it's the name of an existing timer
                                    If Not StringIsNullOrEmpty(PostStringValue.Trim) AndAlso PostStringValue.Contains("(") = False AndAlso bTimerNameSelectADDED_this_pass = False Then

                                        Dim aTimer As clsTIMER = Nothing
                                        Try
                                            aTimer = EventManager.TimerGet(PostStringValue.Trim)
                                        Catch ex As Exception
                                            aTimer = Nothing
                                        End Try

                                        If aTimer IsNot Nothing Then

                                            If tmrPickerInfo.Name_or_ID = "TimerNameSelect" Then
                                                ' Stores the name as EventManager holds it, not the
                                                ' posted text, so case and spacing follow the
                                                ' existing timer.
                                                sTimerNameSelect = aTimer.TimerName
                                            Else
                                                sTimerNameSelectTOO = aTimer.TimerName
                                            End If

                                        End If

                                    End If


                                Case "TimerRename"

                                    'it's the new name for the current timer
                                    If Not StringIsNullOrEmpty(PostStringValue.Trim) AndAlso PostStringValue.Contains("(") = False Then

                                        sNewTimerRename = PostStringValue

                                    End If

                                Case "NewTimer"
                                    'it's the name of a new timer
                                    If Not StringIsNullOrEmpty(PostStringValue.Trim) AndAlso PostStringValue.Contains("(") = False Then

                                        ' Any usable NewTimer value turns off the rename step
                                        ' below, even if creating the timer then fails.
                                        bNoTimerAdd = False

                                        Try
                                            ' An existing name is rejected with a message rather
                                            ' than reused, so a timer is never added twice.
                                            If EventManager.TimerExists(PostStringValue.Trim) Then
                                                stb.Append("The new timer name provided (" & PostStringValue.Trim & ") already exists as a timer.  Please choose another.")
                                            Else
                                                Dim tmpTimer As New clsTIMER(PostStringValue.Trim)
                                                If EventManager.AddTimer(tmpTimer) Then
                                                    Me.TimerName = tmpTimer.TimerName
                                                    ' Stops later name selections in this pass from
                                                    ' replacing the newly created timer.
                                                    bTimerNameSelectADDED_this_pass = True
                                                Else
                                                    stb.Append("Failed to add the new timer to the system.  Please try again.")
                                                End If
                                            End If
                                        Catch
                                        End Try

                                    End If

                            End Select
                        End If
                    Next

                    'process sTimerNameSelect / sTimerNameSelectTOO
                    If bSaveTimers And Not String.IsNullOrEmpty(sTimerNameSelectTOO) Then
                        ' The second selector wins only when SaveTimers was also posted; otherwise
                        ' the main selector applies. Because this runs after the loop, it replaces
                        ' any name set earlier in the loop, including one from NewTimer.
                        Me.TimerName = sTimerNameSelectTOO
                    ElseIf Not String.IsNullOrEmpty(sTimerNameSelect) Then
                        Me.TimerName = sTimerNameSelect
                    End If

                    'process input for changing the name
                    If bNoTimerAdd Then
                        If Not StringIsNullOrEmpty(sNewTimerRename) Then
                            Try
                                ' Rejecting a name that is already taken keeps timer names unique.
                                If EventManager.TimerExists(sNewTimerRename.Trim) Then
                                    stb.Append("The timer name " & sNewTimerRename.Trim & " already exists.  Please choose another.")
                                Else

                                    Dim sOLD_Name As String = ""

                                    If Not mvarTName Is Nothing Then

                                        sOLD_Name = Me.TimerName

                                        If Not StringIsNullOrEmpty(sOLD_Name) Then

                                            ' Renames the timer currently linked to this action;
                                            ' with no current name there is nothing to rename, and
                                            ' nothing happens.
                                            EventManager.TimerRename(sOLD_Name.Trim, sNewTimerRename.Trim)

                                            Dim aTimer As clsTIMER = Nothing
                                            Try
                                                ' The timer is read again under its new name so that
                                                ' this action stores the name exactly as
                                                ' EventManager keeps it; if it cannot be found, the
                                                ' old name is kept.
                                                aTimer = EventManager.TimerGet(sNewTimerRename.Trim)
                                            Catch ex As Exception
                                                aTimer = Nothing
                                            End Try

                                            If aTimer IsNot Nothing Then
                                                Me.TimerName = aTimer.TimerName.Trim
                                            End If

                                        End If
                                    End If

                                End If
                            Catch ex As Exception
                                stb.Append("Exception processing timer rename: " & ex.Message)
                            End Try
                        End If
                    End If

                End If

            Catch ex As Exception
                stb.Append("Error processing timer action UI post: " & ex.Message)
            End Try


            Return stb.ToString

        End Function

        Private Function EvAct_BASE_ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            Return Me.ProcessPostUI(Data, ActionID)
        End Function

        ''' <summary>
        ''' Returns the same text as FormatUI.
        ''' </summary>
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS

            Return FormatUI()

        End Function

        ''' <summary> Return a clear english(ish) description of what is done in this action </summary>
        Friend Function FormatUI() As String
            Dim stb As New System.Text.StringBuilder

            Try

                ' An operation that is not a member, such as the unset value 0, matches no case
                ' and gives an empty description.
                Select Case Me.TimerAction

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart

                        stb.Append("Start Timer " & TimerName)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.sStop

                        stb.Append("Stop Timer " & TimerName)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.rResume

                        stb.Append("Resume Timer " & TimerName)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.ResetTo

                        ' For example, a set operation on timer Porch with a span of 1 hour 30
                        ' minutes gives "Set Timer Porch to time " followed by the text that
                        ' FormatTimeSpan makes from that span.
                        stb.Append("Set Timer " & TimerName & " to time " & FormatTimeSpan(Me.TimerActionResetTo, True, True, True))

                End Select

            Catch ex As Exception
                WriteMon("Error", "Exception in (Timer Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Timer Action)/Format UI: " & ex.Message)
            End Try

            Return stb.ToString

        End Function

        Private Function EvAct_BASE_FormatUI() As String Implements EvAct_BASE.FormatUI
            Return Me.FormatUI()
        End Function

        Public Property TimerName() As String
            Get
                ' Never returns Nothing, so callers can call Trim and compare without a null
                ' check.
                If StringIsNullOrEmpty(mvarTName) Then Return ""
                Return mvarTName
            End Get
            Set(ByVal Value As String)
                If StringIsNullOrEmpty(Value) Then Value = ""
                mvarTName = Value
            End Set
        End Property

        Public Property TimerAction() As TIMER_ACTION_TYPE
            Get
                Return mvarTA
            End Get
            Set(ByVal Value As TIMER_ACTION_TYPE)

                ' Only a valid member marks the operation as chosen; an invalid value is still
                ' stored but does not clear an earlier mark, so ActionConfigured can still be
                ' True.
                If System.Enum.IsDefined(GetType(TIMER_ACTION_TYPE), Value) Then
                    mvarTASet = True
                End If

                mvarTA = Value

            End Set
        End Property

        ''' <summary> Performs the timer action this object represents </summary>
        ''' <returns>True on success</returns>
        Public Function Handle(ByVal TimeVal As DateTime) As Boolean

            Dim targetTimer As clsTIMER = Nothing
            Try
                ' The timer is found by this action's current name; a lookup that throws is
                ' treated the same as a missing timer.
                targetTimer = EventManager.TimerGet(Me.TimerName)
            Catch ex As Exception
                targetTimer = Nothing
            End Try

            If targetTimer Is Nothing Then
                WriteMon("Error", "in TIMER ACTION performing action " & Me.TimerAction.ToString & " on timer " & Me.TimerName & " the timer specified in the action does not exist or could not be found.", "", 0, "HomeSeer", 0, True)
                Return False
            End If

            ' The passed TimeVal is replaced by the current time, so the timer change and the
            ' trigger evaluation both use the moment of handling.
            TimeVal = Date.Now
            Dim bResult As Boolean = True

            Try
                Select Case Me.TimerAction
                    Case EvACT_TIMER.TIMER_ACTION_TYPE.ResetTo

                        targetTimer.T_ResetTo(Me.TimerActionResetTo, TimeVal)
                        ' Every successful operation queues an evaluation so that triggers on this
                        ' timer react to its new state.
                        TriggerEval(TimeVal)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.rResume

                        targetTimer.T_Resume(TimeVal)
                        TriggerEval(TimeVal)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.sStop

                        targetTimer.T_Stop(TimeVal)
                        TriggerEval(TimeVal)

                    Case EvACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart

                        targetTimer.T_Start_Restart(TimeVal)
                        TriggerEval(TimeVal)

                    Case Else
                        ' Reached when the stored operation is not a member, for example the
                        ' initial 0; the problem is logged with the event name, and False is
                        ' returned.
                        WriteMon("Warning", "Invalid/Unknown TIMER ACTION for timer " & Me.TimerName & " in event " & Global_Utils.EventName(evRef), "", 0, "HomeSeer", 0, True)

                        bResult = False

                End Select

            Catch ex As Exception
                ' Any failure inside a timer operation is logged and reported as False, so Handle
                ' does not throw to its caller.
                WriteMon("Error", "Exception in TIMER ACTION performing action " & Me.TimerAction.ToString & " on timer " & Me.TimerName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                bResult = False
            End Try

            Return bResult

        End Function

#End Region

#Region "Private Functions"

        ''' <summary> Queue an evaluation of the triggers for this timer </summary>
        ''' <param name="TimeVal">Time of the timer change</param>
        Private Sub TriggerEval(ByVal TimeVal As Date)

            ' Builds an evaluation request from the timer name and the time of the change, then
            ' places it on the trigger queue rather than evaluating the triggers here.
            Dim etqt As New clsEventTriggerEval_TIMER

            etqt.TimeVal = TimeVal
            etqt.TimerName = TimerName

            Trigger.TriggerEvalEnqueue(etqt, False)

        End Sub

#End Region

    End Class
End Namespace
