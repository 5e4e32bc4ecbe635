' An event trigger or condition that compares the value of a named timer with a stored TimeSpan,
' in one of three sub-types: equals, less than or more than. The trigger keeps only the timer's
' name, and mvarTIMER looks it up through EventManager on every access, so a name that does not
' resolve makes the trigger unconfigured and false. BuildUI renders a timer dropdown and a time
' picker. ProcessPostUI reads the posted controls back into the name and the time, creating or
' renaming timers on request. FormatUI gives the readable summary, and TriggerTrue evaluates the
' trigger at a given moment.
Imports System.ComponentModel
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json

Namespace Classes
    <Serializable()>
    Friend Class EvTrig_TIMER

#Region "Implements"

        Implements EvTrig_BASE


#End Region

        Private mvarMessage As String = ""
        Private mvarTriggerGroupID As Short
        Private mvarRef As Integer

#Region "Trigger Properties"

        ''' <summary>
        ''' Excluded from JSON, and never Nothing: the getter and the setter both turn Nothing into
        ''' an empty string.
        ''' </summary>
        <JsonIgnore>
        Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns True whatever TriggerNumber is passed.
        ''' </summary>
        Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(ByVal value As Integer)
                mvarTriggerSubType = value
            End Set
        End Property

        ''' <summary>
        ''' Only the values 1 to 3 are recognised by the naming, configuration, UI and evaluation
        ''' code; any other sub-type yields empty text or False.
        ''' </summary>
        Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                'for triggers / conditions... the number of ways you can trigger this thing
                '[1] = Timer equals
                '[2] = Timer less than
                '[3] = Timer more than
                Return 3
            End Get
        End Property

        ''' <summary>
        ''' Passes -1, which the indexed overload reads as "use the current mvarTriggerSubType".
        ''' </summary>
        Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property

        Public ReadOnly Property SubTriggerName(iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim sTrigger As String
                Dim iTrig As Integer
                ' Any negative argument falls back to the current sub-type. For example, with
                ' sub-type 2, SubTriggerName(-1) gives the less-than text, while an argument of 0
                ' or 4 gives an empty string.
                If iSubTrig < 0 Then
                    iTrig = mvarTriggerSubType
                Else
                    iTrig = iSubTrig
                End If
                Select Case iTrig
                    Case 1
                        sTrigger = "A Timer's Value Becomes..."
                    Case 2
                        sTrigger = "A Timer's Value is Less than..."
                    Case 3
                        sTrigger = "A Timer's Value is More than..."
                    Case Else
                        sTrigger = ""
                End Select
                Return sTrigger
            End Get
        End Property

        ''' <summary>
        ''' Reading this property has a side effect: it sets or clears the TRIGGER_CONFIGURED bit in
        ''' mvarTrigMISC to match the result it returns.
        ''' </summary>
        Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim bResult As Boolean = True
                Select Case mvarTriggerSubType
                    Case 1, 2, 3
                        If mvarTIMER Is Nothing Then bResult = False
                        ' A zero TimeSpan counts as not set, matching FormatUI's "(not yet set)",
                        ' so a comparison against exactly 0 seconds can never be configured.
                        If mvarTrigger.TotalSeconds = 0 Then bResult = False
                    Case Else
                        bResult = False
                End Select
                If bResult Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return bResult
            End Get
        End Property

        Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Timer's Value is..."
            End Get
        End Property

        Public ReadOnly Property Version() As Double
            Get
                Return 2.0
            End Get
        End Property

        ''' <summary>
        ''' With IgnoreAndPopulate, Json.NET leaves the value out when it equals 0 and fills in 0
        ''' when it is absent on read.
        ''' </summary>
        <DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal Value As Short)
                mvarTriggerGroupID = Value
            End Set
        End Property

        Public Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_TIMER
            End Get
        End Property

        ''' <summary>
        ''' The flag bits are kept out of JSON; TriggerConfigured recomputes TRIGGER_CONFIGURED
        ''' whenever it is read.
        ''' </summary>
        <JsonIgnore>
        Public Property iTrigMisc() As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property
        ''' <summary>
        ''' True if any bit of CheckMisc is set, so a mask of several flags tests for at least one
        ''' of them.
        ''' </summary>
        Public Function Misc(CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If (mvarTrigMISC And CheckMisc) <> 0 Then Return True
            Return False
        End Function
        ''' <summary>
        ''' ORs the given bits in; bits that are already set stay set.
        ''' </summary>
        Public Sub Misc_Set(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub
        ''' <summary>
        ''' Clears only the given bits. For example, flags 0b101 cleared with 0b100 leave 0b001.
        ''' </summary>
        Public Sub Misc_Clear(Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And Not Misc
        End Sub

#End Region

#Region "Trigger BuildUI interface"

        ''' <summary>
        ''' Returns markup only for sub-types 1 to 3: the timer chooser, then a time picker
        ''' preloaded with mvarTrigger. The control ids get sUnique appended, and ProcessPostUI
        ''' later reads them back as TimerValue and TimerNameSelect. Exceptions are returned as text
        ''' inside the markup rather than thrown.
        ''' </summary>
        Friend Overloads Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim sb As New StringBuilder()
            Try
                Select Case mvarTriggerSubType
                    Case 1, 2, 3
                        sb.Append(BuildTimerNameSelect(sUnique))

                        Dim p As clsJQuery.jqTimeSpanPicker = New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "Time:", "Events", False)
                        p.showSeconds = True
                        p.showDays = True
                        p.defaultTimeSpan = mvarTrigger
                        p.width = 3
                        p.submitForm = True
                        sb.Append(p.Build)
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                sb.Append("Error building Timer UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Appends the timer overlay. When any timers exist, it also appends a dropdown of their
        ''' trimmed names in SortedList key order, with the trigger's current timer preselected.
        ''' </summary>
        Friend Function BuildTimerNameSelect(ByVal sUnique As String) As String
            Dim sVariable As String = ""
            ' Keyed by trimmed name. A second timer with the same trimmed name makes Add throw,
            ' and the catch below keeps only the first one.
            Dim sList As New SortedList 'list of existing timers for dropdown
            Dim bvarFound As Boolean = False
            Dim timers() As clsTIMER
            Dim sb As New StringBuilder

            Dim sTimer As String = ""
            Try
                If mvarTIMER IsNot Nothing Then
                    sTimer = mvarTIMER.TimerName
                End If
                If sTimer Is Nothing Then sTimer = ""

                'build a list of existing Timers
                timers = EventManager.GetTimers
                If (timers IsNot Nothing AndAlso timers.Count > 0) Then
                    For Each oTimer In timers
                        If oTimer IsNot Nothing Then
                            Try
                                sList.Add(oTimer.TimerName.Trim, oTimer.TimerName.Trim)
                                ' This found-check is exact and case-sensitive on trimmed names,
                                ' while the preselection below compares case-insensitively. So a
                                ' current timer "Porch" listed only as "porch" leaves the
                                ' placeholder selected.
                                If Not String.IsNullOrEmpty(sTimer.Trim) Then
                                    If oTimer.TimerName.Trim = sTimer.Trim Then bvarFound = True
                                End If
                            Catch ex As Exception
                                'don't actually add it, probably a dup
                            End Try
                        End If
                    Next
                End If

                sb.Append(Web_UI_Util.TimerOverlay(sUnique, sTimer, "events", False))

                ' The overlay above is appended either way; the dropdown is emitted only when at
                ' least one name was collected.
                If sList.Count > 0 Then
                    sb.Append("Timer:")
                    Dim JSdl As clsJQuery.jqDropList = New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)
                    ' The placeholder has an empty value, which ProcessPostUI skips, so submitting
                    ' it leaves the timer choice unchanged.
                    If bvarFound = False Then
                        JSdl.AddItem("(Select A Timer)", "", True)
                    End If
                    sVariable = ""
                    For t As Integer = 0 To sList.Count - 1
                        sVariable = CStr(sList.GetByIndex(t))
                        If Not StringIsNullOrEmpty(sVariable) Then
                            If bvarFound And (sVariable.Trim.ToLower = sTimer.Trim.ToLower) Then
                                JSdl.AddItem(sVariable, sVariable, True)
                            Else
                                JSdl.AddItem(sVariable, sVariable, False)
                            End If
                        End If
                    Next
                    sb.Append(JSdl.Build)
                End If

            Catch ex As Exception
                sb.Append("Error building Timer UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

#End Region

#Region "Trigger ProcessPostUI"

        'take the POST command from the web server and do whatever is needed
        'with the controls.  Returns a blank string if all OK, otherwise any
        'error message to be displayed.
        Friend Overloads Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            ' Null or empty Data is a no-op. A key is acted on only when it is not "id", its
            ' control info decodes, and that info carries this trigger's group ID and the given
            ' TriggerID.
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim PostData As Specialized.NameValueCollection
            Dim sb As New StringBuilder
            Dim sKey As String
            Dim sValue As String
            Dim eWebCtrlInfo As eventsPageBuilder.EventWebControlInfo 'info about a web control
            Dim bvarOkayToSave As Boolean = True
            Dim sNewTimerName As String = ""
            Dim bvarNewTIMER As Boolean = False
            Dim theNewTIMER As clsTIMER = Nothing
            Dim sTempTimerName As String = ""
            Dim sTIMERName As String = ""
            Dim bvarSetTempAsChosen As Boolean = False

            Try

                PostData = HttpUtility.ParseQueryString(Data)
                If PostData IsNot Nothing AndAlso PostData.Count > 0 Then
                    For nIndex As Integer = 0 To PostData.Count - 1
                        sKey = PostData.GetKey(nIndex)
                        sValue = PostData(sKey).Trim
                        If sValue Is Nothing Then sValue = ""

                        If Not StringIsNullOrEmpty(sKey) Then
                            If sKey.Trim <> "id" Then
                                eWebCtrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                If eWebCtrlInfo.Decoded = True Then
                                    If eWebCtrlInfo.EventTriggerGroupID = mvarTriggerGroupID And eWebCtrlInfo.TriggerORActionID = TriggerID Then
                                        Select Case eWebCtrlInfo.Name_or_ID
                                            ' SaveTimers only sets a flag. The choice it confirms
                                            ' is applied after the loop, once every key has been
                                            ' read, so its position in the post does not matter.
                                            Case "SaveTimers"
                                                bvarSetTempAsChosen = True
                                            Case "TimerValue"
                                                If StringIsNullOrEmpty(sValue.Trim) = False Then
                                                    ' Parses straight into mvarTrigger; for example,
                                                    ' "1:30:00" is 90 minutes and "2.03:00:00" is 2 days
                                                    ' 3 hours. On failure TryParse leaves mvarTrigger at
                                                    ' TimeSpan.Zero, so the trigger also becomes
                                                    ' unconfigured, besides the error text being
                                                    ' returned.
                                                    If TimeSpan.TryParse(sValue.Trim, Me.mvarTrigger) = False Then
                                                        sb.Append("The time value " & sValue & " was not understood.")
                                                    End If
                                                End If
                                            ' Selections are only recorded here, and only when the
                                            ' name resolves to an existing timer: TimerNameSelect
                                            ' goes into sTempTimerName and TimerNameSelectTOO into
                                            ' sTIMERName. Values containing "(" are ignored, and
                                            ' once NewTimer has created a timer earlier in this
                                            ' post, later selections are not recorded.
                                            Case "TimerNameSelect", "TimerNameSelectTOO"
                                                If StringIsNullOrEmpty(sValue.Trim) = False Then
                                                    If bvarNewTIMER = False Then
                                                        If sValue.Contains("(") = False Then
                                                            theNewTIMER = Nothing
                                                            Try
                                                                theNewTIMER = EventManager.TimerGet(sValue.Trim)
                                                            Catch ex As Exception
                                                                theNewTIMER = Nothing
                                                            End Try
                                                            If theNewTIMER IsNot Nothing Then
                                                                If eWebCtrlInfo.Name_or_ID = "TimerNameSelect" Then
                                                                    sTempTimerName = theNewTIMER.TimerName
                                                                Else
                                                                    sTIMERName = theNewTIMER.TimerName
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            ' Held until after the loop; the rename runs only if
                                            ' no NewTimer value was submitted in the same post.
                                            Case "TimerRename"
                                                If StringIsNullOrEmpty(sValue.Trim) = False Then
                                                    If sValue.Contains("(") = False Then
                                                        sNewTimerName = sValue
                                                    End If
                                                End If
                                            Case "NewTimer"
                                                If StringIsNullOrEmpty(sValue.Trim) = False Then
                                                    If sValue.Contains("(") = False Then
                                                        ' Any non-empty NewTimer value without "(" cancels
                                                        ' the rename step for this post, whether or not the
                                                        ' creation succeeds.
                                                        bvarOkayToSave = False
                                                        Try
                                                            If EventManager.TimerExists(sValue.Trim) Then
                                                                sb.Append("The new timer name provided (" & sValue.Trim & ") already exists as a timer.  Please choose another.")
                                                            Else
                                                                theNewTIMER = New clsTIMER(sValue.Trim)
                                                                If EventManager.AddTimer(theNewTIMER) Then
                                                                    ' On success, the trigger points at the new timer by
                                                                    ' name straight away.
                                                                    mvarTIMERName = theNewTIMER.TimerName
                                                                    bvarNewTIMER = True
                                                                Else
                                                                    sb.Append("Failed to add the new timer to the system.  Please try again.")
                                                                End If
                                                            End If
                                                        Catch ex As Exception
                                                            sb.Append("Exception processing new timer: " & ex.Message)
                                                        End Try
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next

                    'if a save timers was hit, then we need to set the name as the chosen value
                    If bvarSetTempAsChosen And Not String.IsNullOrEmpty(sTIMERName) Then
                        ' After the loop, a SaveTimers post with a resolvable TimerNameSelectTOO
                        ' choice takes precedence. Otherwise a resolvable TimerNameSelect choice
                        ' is used. Either one overwrites any name set during the loop, including
                        ' one set by NewTimer.
                        theNewTIMER = Nothing
                        Try
                            theNewTIMER = EventManager.TimerGet(sTIMERName.Trim)
                        Catch ex As Exception
                            theNewTIMER = Nothing
                        End Try
                        If theNewTIMER IsNot Nothing Then
                            mvarTIMERName = theNewTIMER.TimerName
                        End If
                    ElseIf Not String.IsNullOrEmpty(sTempTimerName) Then
                        theNewTIMER = Nothing
                        Try
                            theNewTIMER = EventManager.TimerGet(sTempTimerName.Trim)
                        Catch ex As Exception
                            theNewTIMER = Nothing
                        End Try
                        If theNewTIMER IsNot Nothing Then
                            mvarTIMERName = theNewTIMER.TimerName
                        End If
                    End If

                    If bvarOkayToSave Then
                        'If the user wants to rename the timer
                        If Not StringIsNullOrEmpty(sNewTimerName) Then
                            Try
                                ' A name already in use is rejected with a message. Otherwise the
                                ' timer that the trigger currently resolves to is renamed; if it
                                ' does not resolve, nothing is renamed and no error is added.
                                If EventManager.TimerExists(sNewTimerName.Trim) Then
                                    sb.Append("The timer name " & sNewTimerName.Trim & " already exists.  Please choose another.")
                                Else
                                    Dim sOldTimerName As String = ""
                                    If mvarTIMER IsNot Nothing Then
                                        sOldTimerName = mvarTIMER.TimerName
                                        If Not StringIsNullOrEmpty(sOldTimerName) Then
                                            EventManager.TimerRename(sOldTimerName.Trim, sNewTimerName.Trim)
                                            theNewTIMER = Nothing
                                            Try
                                                ' mvarTIMERName is updated only if the timer can be
                                                ' fetched under the new trimmed name; otherwise it
                                                ' keeps the old name.
                                                theNewTIMER = EventManager.TimerGet(sNewTimerName.Trim)
                                            Catch ex As Exception
                                                theNewTIMER = Nothing
                                            End Try
                                            If theNewTIMER IsNot Nothing Then
                                                mvarTIMERName = theNewTIMER.TimerName
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                sb.Append("Exception processing timer rename: " & ex.Message)
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
                sb.Append("Error processing timer UI post: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

#End Region

#Region "Format for UI"

        ''' <summary>
        ''' Builds a one-line summary. For example, sub-type 2 with timer "Porch" and 90 minutes
        ''' gives "Timer Porch's value is less than " followed by FormatTimeSpan's text. An
        ''' unresolved timer shows as "A timer" and a zero time as "(not yet set)"; the
        ''' StringBuilder collects only exception text.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Dim sb As New StringBuilder

            Dim sTimer As String = ""
            If mvarTIMER IsNot Nothing Then
                sTimer = mvarTIMER.TimerName
            Else
                sTimer = "A timer"
            End If
            Dim stime As String = ""
            If mvarTrigger.TotalSeconds = 0 Then
                stime = "(not yet set)"
            Else
                stime = FormatTimeSpan(mvarTrigger, True, True, False)
            End If

            Try
                Select Case mvarTriggerSubType
                    Case 1
                        Return "Timer " & sTimer & "'s value becomes " & stime
                    Case 2
                        Return "Timer " & sTimer & "'s value is less than " & stime
                    Case 3
                        Return "Timer " & sTimer & "'s value is more than " & stime
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                sb.Append("Error formatting Timer trigger UI: " & ex.Message)
            End Try
            Return sb.ToString
        End Function

#End Region

#Region "Trigger Properties"

        Private mvarCondition As Boolean

        ''' <summary>
        ''' Uses the same Json.NET default handling as TriggerGroupID: False is omitted on write and
        ''' restored when the value is absent.
        ''' </summary>
        <DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal Value As Boolean)
                mvarCondition = Value
            End Set
        End Property

        ''' <summary>
        ''' GetTimerTimespan, SetTimerTimespan and Trigger_Time all read or write the single
        ''' mvarTrigger field.
        ''' </summary>
        Public Function GetTimerTimespan() As TimeSpan
            Return mvarTrigger
        End Function

        Public Sub SetTimerTimespan(ByVal ts As TimeSpan)
            mvarTrigger = ts
        End Sub

        ''' <summary>
        ''' Stores the name unchecked. mvarTIMER resolves it on use, so an unknown name just leaves
        ''' the trigger unconfigured and false.
        ''' </summary>
        Public Sub SetTimerName(ByVal name As String)
            mvarTIMERName = name
        End Sub

#End Region

#Region "Timer trigger data"

        ''' <summary>
        ''' Looks the timer up by name on every access, with no caching. A missing EventManager, a
        ''' blank name or a lookup exception all yield Nothing, which callers treat as not
        ''' configured or not true.
        ''' </summary>
        Private ReadOnly Property mvarTIMER() As clsTIMER
            Get
                If EventManager Is Nothing Then Return Nothing
                If mvarTIMERName Is Nothing Then Return Nothing
                If String.IsNullOrEmpty(mvarTIMERName.Trim) Then Return Nothing
                Dim T As clsTIMER = Nothing
                Try
                    T = EventManager.TimerGet(mvarTIMERName)
                Catch ex As Exception
                    T = Nothing
                End Try
                Return T
            End Get
        End Property

        ''' <summary>
        ''' Never returns Nothing, unlike the public mvarTIMERName field it reads.
        ''' </summary>
        Public ReadOnly Property TimerName() As String
            Get
                If mvarTIMERName Is Nothing Then Return ""
                Return mvarTIMERName
            End Get
        End Property
        Public Property Trigger_Time() As TimeSpan
            Get
                Return mvarTrigger
            End Get
            Set(ByVal Value As TimeSpan)
                mvarTrigger = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns False when the owning event, found by evRef, cannot be loaded, when catching up
        ''' and the event lacks INCLUDE_PF, or when the timer does not resolve. Each mvarTIMER
        ''' reference below performs its own fresh lookup.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            Dim ev As EventClass = Nothing
            Try
                ev = EventManager.GetEvent(evRef)
            Catch
                ev = Nothing
            End Try
            If ev Is Nothing Then Return False
            If gCatchingUp Then
                If Not ev.MiscCheck(evMISC.INCLUDE_PF) Then Return False
            End If
            If mvarTIMER Is Nothing Then Return False

            Select Case mvarTriggerSubType
                Case 1 'timer equals
                    ' Only the equals case requires the timer to be running; less-than and
                    ' more-than compare whatever value the timer gives for TimeVal.
                    If mvarTIMER.Running = False Then Return False
                    ' Both sides are rounded to whole seconds with CInt, which rounds halves to
                    ' even. So a timer at 59.6 s matches a 60 s trigger, and so does one at 60.5
                    ' s, which rounds down to 60.
                    If CInt(mvarTIMER(TimeVal).TotalSeconds) = CInt(mvarTrigger.TotalSeconds) Then
                        Return True
                    Else
                        Return False
                    End If
                Case 2 'time less than
                    If (CInt(mvarTIMER(TimeVal).TotalSeconds) < CInt(mvarTrigger.TotalSeconds)) Then
                        Return True
                    Else
                        Return False
                    End If
                Case 3 'time more than
                    If (CInt(mvarTIMER(TimeVal).TotalSeconds) > CInt(mvarTrigger.TotalSeconds)) Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
            Return False
        End Function

        Private mvarTriggered As Boolean 'flag that indicates that the trigger was already triggered for the given minute.
        Private mvarTriggerSubType As Integer
        Private mvarTrigMISC As UInteger 'various misc bits to signify things, check before using, may not always be accurate.

        Dim mvarLast_Trigger_Time As Date
        Private mvarlasttriggertimevalid As Boolean 'flag to indicate the last triger time is accurate and is really the last time it was triggered

        Private mvarTrigger As TimeSpan

        ''' <summary>
        ''' The trigger's only link to its timer; mvarTIMER and TimerName both derive from this
        ''' field.
        ''' </summary>
        Public mvarTIMERName As String = ""

#End Region

    End Class

End Namespace
