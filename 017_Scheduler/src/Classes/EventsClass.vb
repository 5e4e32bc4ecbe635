#Region "Imports"
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Text
Imports HomeSeerAPI
Imports System.Web
#End Region

Namespace Classes


    '========== VOICE REC =========================================================================
#Region "Trigger - Voice Recognition"
    <Serializable()>
    Friend Class EvTrig_VOICE_REC
        Implements EvTrig_BASE

        Private mvarMessage As String = ""
        Private mvarTriggerGroupID As Int16
        Private mvarCondition As Boolean
        Private mvarRef As Integer
        Private mvarTrigMISC As UInt32
        Private mvarTriggerSubType As Integer

        '====================================
        'Specific to the VR event...
        Public VoiceCommand As String = ""
        Public VoiceCommandType As Enums.enumVCMDType

        ''' <summary>
        ''' Used only by the specific-microphone subtype. Most callers guard against it being
        ''' Nothing.
        ''' </summary>
        Private SCList As New List(Of clsSpeakerClientInfo)

        ''' <summary>
        ''' The confirm setting lives in the iTrigMisc bits rather than in its own field.
        ''' </summary>
        Public Function VRConfirm() As Boolean
            Return Me.Misc(evTrigMISC.VOICE_CONFIRM)
        End Function
        Public Sub SetVRConfirm(value As Boolean)
            If value Then
                Misc_Set(evTrigMISC.VOICE_CONFIRM)
            Else
                Misc_Clear(evTrigMISC.VOICE_CONFIRM)
            End If
        End Sub


        ''' <summary>
        ''' Never returns Nothing; Nothing is stored as "". Excluded from JSON output.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()> Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        ReadOnly Property HasTriggers() As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                ' Reading the property folds a stored 2 or 3 to 1 and a stored 5 to 4, and writes
                ' the result back. No voice-command rebuild happens on this path.
                If mvarTriggerSubType = 2 Or mvarTriggerSubType = 3 Then
                    'There is no difference in these trigger subtypes any longer
                    mvarTriggerSubType = 1
                End If
                If mvarTriggerSubType = 5 Then
                    'Any phrase spoken in ...
                    mvarTriggerSubType = 4
                End If
                Return mvarTriggerSubType
            End Get
            Set(ByVal value As Integer)
                'save this off, in case the VR command changes - and rebuild the VR commands if needed.
                If value = 2 Or value = 3 Then
                    value = 1
                End If
                If value = 5 Then
                    'Any phrase spoken in ...
                    value = 4
                End If
                ' The new value is compared after 2/3 are folded to 1 and 5 is folded to 4, so a
                ' change between folded equivalents does not rebuild. The rebuild runs once the new
                ' subtype and phrase are stored. gSpeech may be Nothing, and any failure in the
                ' rebuild is ignored.
                Dim bRebuild As Boolean = (value <> mvarTriggerSubType)
                mvarTriggerSubType = value
                Select Case value
                    Case ScheduleClass.evSubVOICE.VOICE_COMMAND, ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC, ScheduleClass.evSubVOICE.VOICE_PHRASE_PARTIAL
                        Me.VoiceCommandType = Enums.enumVCMDType.Equals
                    ' Moving to this subtype discards the stored phrase.
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                        Me.VoiceCommandType = Enums.enumVCMDType.Equals
                        Me.VoiceCommand = ""
                End Select
                If bRebuild Then
                    Try
                        gSpeech?.CreateVoiceCommands()
                    Catch ex2 As Exception
                    End Try
                End If
            End Set
        End Property

        ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 4
            End Get
        End Property

        ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' -1 selects the stored subtype.
                Return SubTriggerName(-1)
            End Get
        End Property

        ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' This uses the stored field, not the folded TriggerSubType value.
                Select Case If(iSubTrig < 0, mvarTriggerSubType, iSubTrig)
                    Case ScheduleClass.evSubVOICE.VOICE_COMMAND             'Deprecated
                        Return ""
                    Case ScheduleClass.evSubVOICE.VOICE_CONFIRM             'Deprecated
                        Return ""
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_COMPLETE     'Deprecated
                        Return ""
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC
                        Return "A Specific Phrase was Recognized"
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                        Return "Any Phrase was Recognized Coming from a Specific Microphone"
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Reading this property also sets or clears the TRIGGER_CONFIGURED bit in iTrigMisc.
        ''' Phrase subtypes need a non-empty phrase, and the specific-microphone subtype needs at
        ''' least one listed client. Every other subtype reports unconfigured.
        ''' </summary>
        ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim bConfiged As Boolean = True
                If Not System.Enum.IsDefined(GetType(Enums.enumVCMDType), Me.VoiceCommandType) Then
                    bConfiged = False
                End If
                Select Case mvarTriggerSubType
                    Case ScheduleClass.evSubVOICE.VOICE_COMMAND, ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC, ScheduleClass.evSubVOICE.VOICE_PHRASE_PARTIAL
                        If StringIsNullOrEmpty(Me.VoiceCommand) Then
                            bConfiged = False
                        Else
                            bConfiged = True
                        End If
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                        If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                            bConfiged = True
                        Else
                            bConfiged = False
                        End If
                    Case ScheduleClass.evSubVOICE.VOICE_CONFIRM
                        bConfiged = False
                    Case Else
                        bConfiged = False
                End Select
                If bConfiged Then
                    Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return bConfiged
            End Get
        End Property

        ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Phrase Was Recognized"
            End Get
        End Property

        ''' <summary>
        ''' A group ID of 0 is left out of the JSON and filled back in as 0 on read.
        ''' </summary>
        <System.ComponentModel.DefaultValue(0)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(ByVal value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property

        Property evRef() As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property

        ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_VOICE_REC
            End Get
        End Property

        ''' <summary>
        ''' Excluded from JSON output by this attribute.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Public Property iTrigMisc() As UInt32 Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(ByVal Value As UInt32)
                mvarTrigMISC = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns True if any bit of CheckMisc is set, so a mask combining several flags tests for
        ''' "any", not "all".
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            Dim retval As Boolean

            If (mvarTrigMISC And CheckMisc) <> 0 Then
                retval = True
            Else
                retval = False
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Flags are bits in iTrigMisc. Setting or clearing one leaves the other bits unchanged.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = mvarTrigMISC Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = mvarTrigMISC And (Not Misc)
        End Sub

        ''' <summary>
        ''' Unknown subtypes return "". An exception returns whatever was built before it.
        ''' </summary>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI

            BuildUI = ""
            Dim stb As New System.Text.StringBuilder

            ' Normalized before being given to the text box.
            If VoiceCommand Is Nothing Then VoiceCommand = ""
            Dim jq_txtVoiceCmd As New clsJQuery.jqTextBox("Phrase" & sUnique, "text", Me.VoiceCommand, "Events", 40, True)
            jq_txtVoiceCmd.dialogCaption = "Enter Phrase"
            Try
                Select Case mvarTriggerSubType
                    Case ScheduleClass.evSubVOICE.VOICE_COMMAND, ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC, ScheduleClass.evSubVOICE.VOICE_PHRASE_PARTIAL
                        stb.Append("Phrase: " & jq_txtVoiceCmd.Build)

                        Dim jq_VCConfirm As New clsJQuery.jqCheckBox("Confirm" & sUnique, "", "Events", True, True)
                        jq_VCConfirm.checked = Me.Misc(evTrigMISC.VOICE_CONFIRM)
                        stb.Append(Web_UI_Util.AddNBSP(2) & "Confirm Voice Command" & jq_VCConfirm.Build)
                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                        stb.Append(GetSCList(sUnique, True, SCList))
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception

            End Try

            Return stb.ToString
        End Function

        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI

            Dim bSCListModified As Boolean = False
            Dim bNeedToBuildVoiceCommands As Boolean = False
            Dim retStr As String = ""
            ' An empty post changes nothing and returns "".
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim stb As New System.Text.StringBuilder
            Dim nv As NameValueCollection = Nothing
            Dim tmpSCList As New List(Of clsSpeakerClientInfo)

            Try
                nv = HttpUtility.ParseQueryString(Data)
                If nv IsNot Nothing AndAlso nv.Count > 0 Then
                    Dim sKeyName As String, sKeyValue As String
                    For i As Integer = 0 To nv.Count - 1
                        sKeyName = nv.GetKey(i)
                        sKeyValue = nv.Item(sKeyName).Trim

                        If StringIsNullOrEmpty(sKeyName) Then
                        Else
                            If sKeyName.Trim = "id" Then
                            Else
                                Dim ciInfo As eventsPageBuilder.EventWebControlInfo = eventsPageBuilder.Util_Get_Control_Info(sKeyName.Trim)
                                If ciInfo.Decoded Then
                                    ' The post data can hold controls for other triggers. Only
                                    ' controls whose decoded group and trigger IDs match this
                                    ' trigger are applied.
                                    If ciInfo.EventTriggerGroupID = Me.mvarTriggerGroupID And ciInfo.TriggerORActionID = TriggerID Then
                                        Select Case ciInfo.Name_or_ID
                                            Case "SpeakerClients"
                                                If (Not sKeyValue Is Nothing) AndAlso (Not String.IsNullOrEmpty(sKeyValue.Trim)) Then
                                                    Dim tmpSCArr() As String = Nothing
                                                    tmpSCArr = Split(sKeyValue, "|")
                                                    If tmpSCArr IsNot Nothing AndAlso tmpSCArr.Length > 0 Then
                                                        For Each sSCData As String In tmpSCArr
                                                            Dim sc As clsSpeakerClientInfo = SCStringDecode(sSCData)
                                                            If sc IsNot Nothing Then
                                                                ' An entry without ":" is still kept, but it sets
                                                                ' the flag that makes the returned text tell the
                                                                ' user their entries were converted to Host:Instance
                                                                ' form.
                                                                If Not sSCData.Contains(":") Then bSCListModified = True
                                                                tmpSCList.Add(sc)
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                                ' The posted list replaces SCList as a whole rather
                                                ' than merging into it. A posted empty value clears
                                                ' the list, and entries that fail to decode are
                                                ' dropped. If the key is absent, the list is left
                                                ' untouched.
                                                If SCList Is Nothing Then
                                                    SCList = New List(Of clsSpeakerClientInfo)
                                                Else
                                                    SCList.Clear()
                                                End If
                                                For Each sc As clsSpeakerClientInfo In tmpSCList
                                                    If sc IsNot Nothing Then
                                                        SCList.Add(sc)
                                                    End If
                                                Next
                                            Case "Phrase"
                                                If (sKeyValue Is Nothing) Then sKeyValue = ""
                                                If (VoiceCommand Is Nothing) Then VoiceCommand = ""
                                                If VoiceCommand <> sKeyValue Then bNeedToBuildVoiceCommands = True
                                                VoiceCommand = sKeyValue

                                            ' Any value other than "checked" or "unchecked" leaves
                                            ' the confirm flag as it was.
                                            Case "Confirm"
                                                'For some reason, this callback has the value of "checked" or "unchecked" for checked controls, instead of the normal value of "on")
                                                If sKeyValue.Trim.ToLower = "checked" Then
                                                    Me.Misc_Set(evTrigMISC.VOICE_CONFIRM)
                                                ElseIf sKeyValue.Trim.ToLower = "unchecked" Then
                                                    Me.Misc_Clear(evTrigMISC.VOICE_CONFIRM)
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Voice Rec Trigger/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Voice Rec Trigger/Process Post UI: " & ex.Message)
            End Try

            Try
                ' The rebuild runs once, after every posted field has been applied, and only when
                ' the phrase actually changed. Any failure is ignored.
                If bNeedToBuildVoiceCommands Then gSpeech.CreateVoiceCommands()
            Catch ex2 As Exception
            End Try

            retStr = stb.ToString
            If retStr Is Nothing Then retStr = ""
            ' The Host:Instance notice is shown only when no exception text is being returned.
            If String.IsNullOrEmpty(retStr) And bSCListModified Then
                retStr = "One or more of your Speaker client entries was modified to be in Host:Instance format."
            End If
            Return retStr

        End Function

        ''' <summary>
        ''' Unknown subtypes return "". An exception appends its message to the text built so far.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI

            Dim stb As New System.Text.StringBuilder

            Try
                Select Case mvarTriggerSubType
                    Case ScheduleClass.evSubVOICE.VOICE_COMMAND, ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC, ScheduleClass.evSubVOICE.VOICE_PHRASE_PARTIAL
                        stb.Append("The phrase ")
                        If String.IsNullOrEmpty(VoiceCommand) Then
                            stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error"))
                        Else
                            stb.Append("'")
                            stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                        End If
                        ' The phrase is HTML-encoded before it goes into the page.
                        stb.Append(IIf(String.IsNullOrEmpty(VoiceCommand), "(No Phrase Configured)", HttpUtility.HtmlEncode(VoiceCommand)))
                        stb.Append("</font>")
                        If Not String.IsNullOrEmpty(VoiceCommand) Then stb.Append("'")
                        stb.Append(" was recognized.")

                    Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                        stb.Append("Any phrase was recognized coming from speaker clients ")
                        If SCList IsNot Nothing AndAlso SCList.Count > 0 Then
                            Dim bFirstScAdded As Boolean = False
                            stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))

                            ' A single Nothing entry is shown as bad data. In a longer list,
                            ' Nothing entries are skipped without notice.
                            If SCList.Count = 1 Then
                                If SCList.Item(0) IsNot Nothing Then
                                    stb.Append(HttpUtility.HtmlEncode(SCString(SCList.Item(0))))
                                Else
                                    stb.Append("</font>" & Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(Bad Speaker Client Data)")
                                End If
                            Else
                                'Build the list of SCs
                                For Each sc As clsSpeakerClientInfo In SCList

                                    If sc IsNot Nothing Then
                                        If Not bFirstScAdded Then
                                            bFirstScAdded = True
                                            stb.Append(HttpUtility.HtmlEncode(SCString(sc)))
                                        Else
                                            stb.Append(", " & HttpUtility.HtmlEncode(SCString(sc)))
                                        End If
                                    End If
                                Next
                            End If

                            stb.Append("</font>")
                        Else
                            'Show a problem - no SCs were selected for this trigger.
                            stb.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Speaker Clients Selected)</font>")
                        End If

                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                stb.Append("Exception formatting display of voice recognition trigger: " & ex.Message)
            End Try

            FormatUI = stb.ToString
        End Function


        <System.ComponentModel.DefaultValue(False)>
        <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
        Property Condition() As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal value As Boolean)
                mvarCondition = value
            End Set
        End Property

#Region "Speaker Client Support"
        'For the ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC triggers, we need to build logic that
        'allows the user to specify various combinations of SCs to listen for, indicating any SC of interest.

        Public Sub ClearClientList()
            ' Creates the list if it is missing, so AddClient can add to it afterwards.
            If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
            SCList.Clear()
        End Sub
        Public Sub AddClient(ByVal sc As clsSpeakerClientInfo)
            ' Any failure, including SCList being Nothing, is ignored and the client is not added.
            Try
                SCList.Add(sc)
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' This is an exact, case-sensitive "host:instance" comparison with no "*" wildcard, unlike
        ''' TriggerTrue. Example: entry "*:Kitchen" is not reported as selected for "den",
        ''' "Kitchen". Any exception returns False.
        ''' </summary>
        Public Function IsSpeakerSelected(ByVal host As String, ByVal instance As String) As Boolean
            Try
                For Each sc As clsSpeakerClientInfo In SCList
                    If sc.Host & ":" & sc.Instance = host & ":" & instance Then Return True
                Next
            Catch ex2 As Exception
            End Try
            Return False
        End Function

#End Region

        ''' <summary>
        ''' Evaluates one recognition event against this trigger. Null strings are treated as empty.
        ''' </summary>
        Public Function TriggerTrue(ByVal Parsed_Phrase As String, ByVal Command_Phrase As String, ByVal VCID As Integer, ByVal FromHost As String,
                                                    ByVal FromDevice As clsEventTriggerEval_VOICEREC.enumFrom, ByVal Phone_Line As Integer) As Boolean

            If Parsed_Phrase Is Nothing Then Parsed_Phrase = "" 'Parsed_Phrase (e.g. "tell me what time it is") represents what the user said, in the user's own words.
            If Command_Phrase Is Nothing Then Command_Phrase = "" 'Command_Phrase (e.g. "What time is it") represents the actual voice command as registered into the Speaker Client.
            If FromHost Is Nothing Then FromHost = ""

            Select Case mvarTriggerSubType
                Case ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_SPECIFIC_SC
                    'Is the command coming from a mic in the list of approved mics?
                    If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Phone Then
                        'phone mic doesn't have a name - we can bypass the list in this case *always*
                        'things are getting sort of confusing here.  For Phone, the Name is actually the "LineName", while for a microphone the Name is the "Speaker Client Name"
                        Return True
                    Else
                        ' A source that SCStringDecode cannot turn into an entry never matches. An
                        ' empty or missing list never matches either.
                        Dim s As clsSpeakerClientInfo = SCStringDecode(FromHost)
                        If s Is Nothing Then Return False
                        If SCList Is Nothing Then Return False
                        If SCList.Count < 1 Then Return False
                        Dim sc As clsSpeakerClientInfo
                        For Each sc In SCList
                            ' Null Host or Instance on a stored entry is written back as "*" here,
                            ' so evaluating the trigger changes the entries in SCList and turns
                            ' them into wildcards.
                            If sc IsNot Nothing Then
                                'UPDATE MAY 2015 - HOST + INSTANCE
                                If sc.Host Is Nothing Then sc.Host = "*"
                                If sc.Instance Is Nothing Then sc.Instance = "*"

                                ' "*" is a wildcard for host or instance, and names compare
                                ' trimmed and case-insensitive. Example: entry "*:Kitchen" matches
                                ' a source of "den:kitchen", "Den:*" matches any instance on host
                                ' "den", and "*:*" matches every source.
                                If sc.Host.Trim = "*" Then
                                    If sc.Instance.Trim = "*" Then
                                        Return True
                                    Else
                                        If sc.Instance.Trim.ToLower = s.Instance.Trim.ToLower Then
                                            Return True
                                        Else
                                            Continue For
                                        End If
                                    End If
                                Else
                                    If sc.Host.Trim.ToLower = s.Host.Trim.ToLower Then
                                        If sc.Instance.Trim = "*" Then
                                            Return True
                                        Else
                                            If sc.Instance.Trim.ToLower = s.Instance.Trim.ToLower Then Return True
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        Return False
                    End If
                Case Else
                    ' Both sides are lowered, so the match is case-insensitive. It is made against
                    ' Command_Phrase, the registered command, not against Parsed_Phrase. Only a
                    ' source of Microphone fires these subtypes; a phone source never does.
                    If VR_Utilities.MatchedVRPhrase(VoiceCommand.ToLower, Command_Phrase.ToLower, 0) Then
                        Select Case mvarTriggerSubType
                            Case ScheduleClass.evSubVOICE.VOICE_COMMAND, ScheduleClass.evSubVOICE.VOICE_PHRASE_FROM_ANY_SC, ScheduleClass.evSubVOICE.VOICE_PHRASE_PARTIAL  'make sure it's coming from a microphone
                                If FromDevice = clsEventTriggerEval_VOICEREC.enumFrom.Microphone Then
                                    Return True
                                End If
                        End Select
                    End If
                    Return False
            End Select


        End Function


    End Class
#End Region

#Region "Counter Class"
    ''' <summary>
    ''' A named counter whose changes are staged in New_Value and mirrored to DeviceRef's device as
    ''' they are made. The device therefore sees the staged value before Value is committed.
    ''' </summary>
    <Serializable()>
    Public Class clsCOUNTER
#Region " Counter Class - original "
        'Fields
        Private mvarNew_Value As Double
        ''' <summary>
        ''' New_Value holds a change that is staged but not yet committed. New_Value_Set marks that
        ''' a change is pending.
        ''' </summary>
        Private mvarNew_Value_Set As Boolean

        'CHANGE Oct 9, 2010 - zeroed these out, so that they can be serialized
        '...it is going to be up to the event manager (eventsClass_Save.vb) to actually store the values in the counter objects.
        '...the names and counter exists test (etc) will rely on the object's local 'name' field until it has been hooked up to the 
        '...Event Manager's counter collection.
        Public mvarValue As Double
        Private mvarRef As Integer
        Public mvarName As String
        Private mvarNameSet As Boolean = False

        'Constructors and Destructors
        Public Sub New(ByVal CName As String)
            'Call this initializer to create a unique COUNTER trigger...you MUST specify a name here, and it has to be unique...
            'Note: we are using the Name field to allow Substitution Logic (i.e. %CounterName%) to access the counter's value.
            '...this is just like Devices (access via device NAME, which IS the name of the device...), rather than by ID.
            'NOTE: the name must be unique, because we plan to use it as a "category"/"feature" when persisting counter values.
            ' ...(to avoid adding a new field to the event schema table...).

            mvarName = "Not Named " & Now.ToLongTimeString

            mvarNameSet = False

            Dim bXformed As Boolean = False 'Use this to indicate whether we converted from "unnamed" to a valid counter name.

            ' Counters can only be created once EventManager exists, because name uniqueness and
            ' the "Unnamed" number both come from it.
            If EventManager Is Nothing Then
                Throw New Exception("A new COUNTER trigger cannot be created until the Event Manager is initialized.")
            End If

            ' A Nothing name keeps the "Not Named <time>" placeholder, with mvarNameSet False. A
            ' blank name throws instead.
            If CName Is Nothing Then
            Else
                If String.IsNullOrEmpty(CName.Trim) Then
                    Throw New Exception("A new COUNTER trigger requires a name to be provided to the initializer.")
                End If
                'If only "Unnamed" is passed in to the constructor,
                ' then append the current counter count to the name passed in, assuming that the name
                'passed in is unique at the moment.
                If CName.Trim.ToLower = "unnamed" Then
                    bXformed = True
                    ' Example: "unnamed" with 3 existing counters becomes "unnamed 3". The input's
                    ' casing is kept.
                    CName = CName.Trim & " " & EventManager.CounterCount.ToString
                    '...then fall through to the next steps below.

                End If
                ' Runs of "___" are collapsed before the uniqueness check, so "a___b" is rejected
                ' if "a_b" already exists. Four underscores become two, because Replace does not
                ' rescan what it has already replaced.
                If CName.Contains("___") Then CName = Replace(CName, "___", "_")
                If EventManager.CounterExists(CName) Then
                    Throw New Exception("A new COUNTER trigger requires a unique name to be provided to the initializer - this counter name already exists.")
                Else
                    ' The "Unnamed" path assigns the field directly, so mvarNameSet stays False.
                    ' Other names go through CounterName and set it True.
                    If bXformed Then
                        'Just assign the name to the Name field, since it's already been checked above for uniqueness.
                        mvarName = CName
                        Exit Sub
                    End If
                    Me.CounterName = CName
                End If

            End If
        End Sub

        'Properties
        Public ReadOnly Property Version() As Double
            Get
                Return CDbl(1)
            End Get
        End Property

        Public ReadOnly Property Value() As Double
            Get
                Return mvarValue
            End Get
        End Property

        Public ReadOnly Property New_Value() As Double
            Get
                Return mvarNew_Value
            End Get
        End Property

        Public ReadOnly Property New_Value_Set() As Boolean
            Get
                Return mvarNew_Value_Set
            End Get
        End Property

        ''' <summary>
        ''' The setter does not check uniqueness. Nothing or blank gives "Unnamed &lt;count&gt;", or
        ''' "Unnamed 999" when EventManager is Nothing.
        ''' </summary>
        Public Property CounterName() As String
            Get
                Return mvarName
            End Get
            Set(Value As String)
                If Value Is Nothing Then
                    mvarNameSet = False
                    mvarName = "Unnamed " & IIf(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999")
                    Exit Property
                Else
                    If String.IsNullOrEmpty(Value.Trim) Then
                        mvarNameSet = False
                        mvarName = "Unnamed " & IIf(EventManager IsNot Nothing, EventManager.CounterCount.ToString, "999")
                        Exit Property
                    End If
                End If
                ' Example: "a___b" becomes "a_b".
                If Value.Contains("___") Then
                    Value = Replace(Value, "___", "_")
                End If
                mvarName = Value
                mvarNameSet = True
            End Set
        End Property

        Public Property DeviceRef() As Integer
            Get
                Return mvarRef
            End Get
            Set(ByVal Value As Integer)
                mvarRef = Value
            End Set
        End Property
#End Region 'Original

#Region "Counter Methods"

        ''' <summary>
        ''' Only one staged change is allowed per cycle, and the first call wins. Example: with
        ''' Value 5, Increment then Decrement leaves New_Value at 6. Further calls do nothing until
        ''' Clear_New_Value_Set commits the staged value.
        ''' </summary>
        Public Sub Increment()

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = mvarValue + 1.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        ''' <summary>
        ''' This ignores any staged change and always starts from the committed value. Example: with
        ''' Value 5, calling IncrementAlways twice gives New_Value 6, not 7.
        ''' </summary>
        Public Sub IncrementAlways()

            mvarNew_Value = mvarValue + 1.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        ''' <summary>
        ''' Amount has no range check, so a negative Amount lowers the value.
        ''' </summary>
        Public Sub Increment(ByVal Amount As Double)

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = mvarValue + Amount
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        Public Sub Decrement()

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = mvarValue - 1.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        Public Sub DecrementAlways()

            mvarNew_Value = mvarValue - 1.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        Public Sub Decrement(ByVal Amount As Double)

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = mvarValue - Amount
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        ''' <summary>
        ''' Resets to 0.0 only when no change is pending this cycle.
        ''' </summary>
        Public Sub Reset()

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = 0.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        ''' <summary>
        ''' Overwrites any pending change with 0.0.
        ''' </summary>
        Public Sub ResetAlways()

            mvarNew_Value = 0.0#
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

        ''' <summary>
        ''' The guard applies here too; a pending change blocks the reset.
        ''' </summary>
        Public Sub Reset(ByVal ToValue As Double)

            'If New_Value_Set is True, then don't change the value any furhter.
            If Me.New_Value_Set Then Exit Sub
            mvarNew_Value = ToValue
            mvarNew_Value_Set = True

            'minor change - use the central static routine.  If there is an actual device referenced (Me.DeviceRef > 0)
            'then the counter will be reflected into that device...
            SetDevValue(Me.DeviceRef, mvarNew_Value, True)

            Exit Sub

        End Sub

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' This commits New_Value into Value and reopens the counter for the guarded methods. If it
        ''' is never called, Value never changes and every non-"Always" method stays a no-op.
        ''' </summary>
        Friend Sub Clear_New_Value_Set()
            'this allows the "reflumxe" process to kick off the new value to the actual value once the new value has been processed through the system
            If mvarNew_Value_Set Then
                mvarValue = Me.New_Value
                mvarNew_Value_Set = False
            End If
        End Sub

#End Region

    End Class

#End Region 'Counter

End Namespace
