' Defines a scheduler action that pauses, resumes, mutes or unmutes audio output, either on every
' speaker client or on a chosen list of them. The event page calls BuildUI to render a dropdown of
' the four audio events plus a speaker client picker. It then calls ProcessPostUI to read the
' posted form back into AudioEvent and SCList, and FormatUI to describe the saved choice in a
' sentence. Handle runs the action: it turns SCList into a comma-separated destination string, or
' "*:*" when the list is empty, and passes it to the matching gSpeech call. SCList and
' mvarAudioEvent are the state all of these read, while the Misc bit flags record whether the
' action counts as configured.
Imports System.Runtime.Serialization
Imports Scheduler.Classes

Namespace Classes
<Serializable()>
Public Class EvACT_CHANGE_AUDIO
    Implements EvAct_BASE

    ''' <summary>
    ''' Values start at 1, so a freshly created action holds 0, which is not a defined member.
    ''' BuildUI, ActionConfigured and FormatUI each handle that 0 case separately.
    ''' </summary>
    Friend Enum CHANGE_AUDIO_EVENT
        PAUSE_AUDIO = 1
        RESUME_AUDIO = 2
        MUTE_AUDIO = 3
        UNMUTE_AUDIO = 4
    End Enum

    ' Private Variables
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Int16 'Identifies the TriggerGroup associated with the trigger
    ''' <summary>
    ''' Marks SCList as added in a later serialized version, so binary deserialization of older
    ''' saved actions still succeeds and leaves the list Nothing. That is why most members test
    ''' SCList for Nothing before using it.
    ''' </summary>
    <OptionalField([VersionAdded]:=2)>
    Public SCList As List(Of clsSpeakerClientInfo)

    ''' <summary>
    ''' Holds evActMISC bit flags, combined with Or and tested with And by the Misc members below.
    ''' </summary>
    Private mvar_aMisc As UInt32 'mvar_tMisc is defined in the trigger specific implementation of the IPlugInAPI_trg class.
    Private mvarActionAdvanced As Boolean
    ''' <summary>
    ''' Declared as the enum, but it can still hold an undefined number when assigned through
    ''' audio_value.
    ''' </summary>
    Private mvarAudioEvent As CHANGE_AUDIO_EVENT
    ''' <summary>
    ''' Set True when AudioEvent or ProcessPostUI accept a defined event and False when they reject
    ''' one; a rejected value leaves mvarAudioEvent unchanged.
    ''' </summary>
    Private mvarAudioEventSet As Boolean = False
    Private mvarMessage As String = "" '// Will be set by DLL

    ''' <summary>
    ''' Excluded from JSON, so the UI text is not saved with the action.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            ' Normalises a Nothing, such as one left by deserialization, so callers always receive
            ' a string.
            If (mvarMessage Is Nothing) Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(ByVal value As String)
            If (value Is Nothing) Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Leaves SCList as an empty, non-Nothing list, either by creating it or by clearing the
    ''' existing one. An empty list makes Handle target every speaker client.
    ''' </summary>
    Public Sub SCListReset()
        Try
            If SCList Is Nothing Then
                SCList = New List(Of clsSpeakerClientInfo)
            Else
                SCList.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Default indexed property, so callers can write action(host, instance). It matches by joining
    ''' host and instance with ":" on both sides and comparing the resulting strings.
    ''' </summary>
    Default Public Property IsSpeakerSelected(host As String, instance As String) As Boolean
        Get
            '// Is the selected speaker client, the current instance in use?
            Try
                ' When SCList is Nothing the loop throws; the exception is swallowed and the
                ' getter falls through to False.
                For Each sc As clsSpeakerClientInfo In SCList
                    If sc.Host & ":" & sc.Instance = host & ":" & instance Then
                        Return True
                    End If
                Next
            Catch ex As Exception

            End Try
            Return False
        End Get
        Set(value As Boolean)
            '// Do Nothing
        End Set
    End Property

    ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName

        Get
            Return "Change the System's Audio Output"
        End Get
    End Property

    ''' <summary>
    ''' The And of the stored flags with the requested flag is nonzero only when that bit is set,
    ''' and VB converts that number to Boolean. Example: stored flags 5 checked against flag 4 give
    ''' 4, so the result is True.
    ''' </summary>
    Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        If (mvar_aMisc And CheckMisc) Then
            Return True
        Else
            Return False
        End If
    End Function

    Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or sets the requested bit without touching the others, so calling this twice has no
        ' further effect.
        mvar_aMisc = mvar_aMisc Or CLng(Misc)
    End Sub

    Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bit and keeps every other flag.
        mvar_aMisc = mvar_aMisc And Not CLng(Misc)
    End Sub

    Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            ' Assigning to the property name sets the getter's return value.
            evRef = mvarevref
        End Get
        Set(ByVal value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' T199-3 Display the action status for confguration
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            ' With DefaultValue 0 and IgnoreAndPopulate, Json.NET omits an order of 0 when writing
            ' and fills in 0 when the property is missing on read.
            Return mvaraction_order
        End Get
        Set(ByVal value As Integer)
            mvaraction_order = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed value that identifies this class as the change audio action.
    ''' </summary>
    ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type 'Must not be changed
        Get
            Return ACTION_TYPE.ACTION_CHANGE_AUDIO
        End Get
    End Property

    ''' <summary>
    ''' Always reports True and discards assignments, so BuildUI always renders the speaker client
    ''' picker.
    ''' </summary>
    Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Validates by range rather than with Enum.IsDefined; because the members are the contiguous
    ''' values 1 to 4, both tests agree. Reading this property also sets or clears the
    ''' ACTION_CONFIGURED bit in Misc to match. Example: a new action holding 0 returns False and
    ''' clears the bit, while after Mute (3) is chosen it returns True and sets the bit.
    ''' </summary>
    ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ok As Boolean = False

            '// Action Configured for one of the accepted values
            If (Me.mvarAudioEvent >= CHANGE_AUDIO_EVENT.PAUSE_AUDIO And Me.mvarAudioEvent <= CHANGE_AUDIO_EVENT.UNMUTE_AUDIO) Then
                ok = True
            End If

            If (ok = True) Then
                Me.Misc_Set(Classes.evActMISC.ACTION_CONFIGURED)
            Else
                Me.Misc_Clear(Classes.evActMISC.ACTION_CONFIGURED)
            End If

            Return ok
        End Get
    End Property

    ''' <summary>
    ''' Builds the editing HTML: a dropdown named AudioEventSelect plus sUnique, whose item values
    ''' are the enum numbers, followed by the speaker client list from GetSCList. ProcessPostUI
    ''' matches the decoded name AudioEventSelect, so the prefix here and the case label there must
    ''' stay in step.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI

        '//There are 3 parts to the change audio action:
        '// 1. Select the change audio event (pause output, resume output, mute output, unmute output)
        '// 2. Specify the destination (system, group, specific speaker client, default audio settings)
        '// 3. If group or specific speaker client then -->
        '//      specify the speaker client or instance?
        '//          A. Specific Speaker Client, with Hosted Instance
        '//          B. Specific Speaker Client, with HSTouch Instance (default if no other found)
        '//          C. Specific Speaker Client, with all instances
        '//      Suggest the listing of matching Speaker Client Devices


        Dim html As New Text.StringBuilder
        Dim ddSelect As clsJQuery.jqDropList = New clsJQuery.jqDropList("AudioEventSelect" & sUnique, "Events", True)
        Try
            Dim found As Boolean


            ' GetValues returns the members in numeric order, so the dropdown lists Pause, Resume,
            ' Mute and then Unmute.
            For Each ev As CHANGE_AUDIO_EVENT In System.Enum.GetValues(GetType(CHANGE_AUDIO_EVENT))
                found = False


                ' A stored value outside the enum, such as the 0 of a new action, preselects Mute
                ' so the dropdown always shows a choice.
                If (System.Enum.IsDefined(GetType(CHANGE_AUDIO_EVENT), Me.AudioEvent) = False) Then
                    If (ev = CHANGE_AUDIO_EVENT.MUTE_AUDIO) Then found = True
                End If

                ' Otherwise only the item equal to the stored event is marked selected.
                If (Me.AudioEvent = ev) Then found = True

                Select Case ev
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        ' Each item's value is the enum number as text, for example "3" for Mute,
                        ' which ProcessPostUI converts back to the enum.
                        ddSelect.AddItem("Mute Audio Output", CInt(ev).ToString, found)

                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        ddSelect.AddItem("Unmute Audio Output", CInt(ev).ToString, found)

                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        ddSelect.AddItem("Pause Audio Output", CInt(ev).ToString, found)

                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        ddSelect.AddItem("Resume Audio Output", CInt(ev).ToString, found)

                End Select
            Next
            html.Append(ddSelect.Build & vbCrLf)

            If (SCList IsNot Nothing AndAlso SCList.Count > 0) Then
                Me.ActionAdvancedMode = True 'Assume this as true
            End If

            '// Only one scope, the default setting.
            If (Me.ActionAdvancedMode = True) Then
                html.Append("<br>" & vbCrLf)
                ' The label appears only when no clients are selected yet.
                If (SCList Is Nothing OrElse (SCList.Count <= 0)) Then html.Append("Specific Speaker Clients: ")
                html.Append(Global_Utils.GetSCList(sUnique, True, SCList))
            Else
                html.Append("<br>" & vbCrLf)
                html.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", Me.ActionAdvancedMode, Me.evRef.ToString, True))
            End If

        Catch ex As Exception
            ' The error is logged and its text is also returned as the UI, so the page still
            ' renders something.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            html.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try

        Return html.ToString

    End Function

    ''' <summary>
    ''' Check web data for parameters
    ''' </summary>
    ''' <param name="Data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' An empty post returns an empty string and leaves the action unchanged.
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Collections.Specialized.NameValueCollection
        Dim stb As New Text.StringBuilder
        Dim devEvent As Object = Nothing
        Dim optMatch As Boolean
        Dim sHosts As String() = Nothing
        Dim sValue As String
        Dim sName As String
        Dim EventInfo As eventsPageBuilder.EventWebControlInfo
        Dim stringParts As String()
        Dim oSCL As New List(Of clsSpeakerClientInfo)
        Dim SC As clsSpeakerClientInfo

        Try
            ' Decodes the URL-encoded form body into name/value pairs.
            parts = System.Web.HttpUtility.ParseQueryString(Data)
            If (parts IsNot Nothing AndAlso parts.Count > 0) Then
                For ii As Integer = 0 To parts.Count - 1
                    '//get the name of the control assigned to the array
                    sName = parts.GetKey(ii)
                    sValue = parts(sName).Trim
                    optMatch = False
                    If (StringIsNullOrEmpty(sName) = False) Then
                        If (sName.Trim <> "id") Then  '//We don't care about the event id variable, because we have the information
                            EventInfo = eventsPageBuilder.Util_Get_Control_Info(sName.Trim)
                            ' Only keys that decode to a control of this same action are applied;
                            ' controls belonging to other actions in the same post are ignored.
                            If (EventInfo.Decoded = True AndAlso EventInfo.TriggerORActionID = ActionID) Then
                                Select Case EventInfo.Name_or_ID
                                    Case "SpeakerClients"
                                        If (sValue IsNot Nothing AndAlso (Not String.IsNullOrEmpty(sValue.Trim))) Then

                                            '//The list of speaker clients are delimited with a "|"
                                            '// Each speaker client is defined as: host:Instance:HSTouch (HSTouch is an optional parameter)
                                            stringParts = Strings.Split(sValue, "|")
                                            ' Entries are split on "|" and each is decoded by
                                            ' SCStringDecode, and entries it returns Nothing for
                                            ' are dropped. Example: "den:1|kitchen:2:HSTouch"
                                            ' yields two clients when both decode.
                                            If (stringParts IsNot Nothing AndAlso stringParts.Length > 0) Then
                                                For Each part In stringParts
                                                    SC = Global_Utils.SCStringDecode(part)
                                                    If (SC IsNot Nothing) Then
                                                        If (part.Contains(":")) Then
                                                            'If the SC has both the host and instance then it is a completed entry (meeting all the requirements)
                                                        End If

                                                        '//transfer it to the specific device client
                                                        oSCL.Add(SC)
                                                    End If
                                                Next
                                            End If
                                        End If

                                        ' The posted list replaces SCList rather than adding to
                                        ' it. An empty SpeakerClients value therefore clears every
                                        ' destination, and Handle then targets all clients.
                                        If (Me.SCList Is Nothing) Then
                                            Me.SCList = New List(Of clsSpeakerClientInfo)
                                        Else
                                            Me.SCList.Clear()
                                        End If

                                        For Each SC In oSCL
                                            If (SC IsNot Nothing) Then Me.SCList.Add(SC)
                                        Next

                                    Case "AudioEventSelect"
                                        ' Non-numeric values are ignored outright. Val and the
                                        ' IsDefined test then reject numbers outside 1 to 4; for
                                        ' example, "7" leaves the event unchanged and marks it
                                        ' unset.
                                        If (Global_Utils.StringIsNullOrEmpty(sValue) = False AndAlso IsNumeric(sValue)) Then
                                            Dim aEvent As Integer
                                            Try
                                                aEvent = CInt(Val(sValue.Trim))
                                            Catch ex As Exception
                                                aEvent = -1
                                            End Try
                                            If (System.Enum.IsDefined(GetType(CHANGE_AUDIO_EVENT), aEvent)) Then
                                                Me.AudioEvent = aEvent
                                                Me.mvarAudioEventSet = True
                                            Else
                                                Me.mvarAudioEventSet = False
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Change Audio Action)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Change Audio Action)/Process Post UI: " & ex.Message)
        End Try

        ' Returns an empty string on success; only an exception produces text.
        Return stb.ToString

    End Function

    Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' Returns the same text as FormatUI.
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Describes the saved action in one sentence. With clients selected, it writes the event's
    ''' phrase and then each non-null client via SCString, the first inline and each further one on
    ''' a new line. With no clients, it names all speaker clients.
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim html As New Text.StringBuilder
        Try
            Dim bOneFound As Boolean
            If (Me.SCList IsNot Nothing AndAlso Me.SCList.Count > 0) Then
                Select Case AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        html.Append("Mute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        html.Append("Unmute the audio on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        html.Append("Pause the audio output on speaker clients: ")
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        html.Append("Resume the audio output on speaker clients: ")
                    Case Else
                        ' An undefined event still lists the clients but flags the missing choice
                        ' in the error style.
                        html.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Error") & "(No Audio Control Action Selected)</font>")
                End Select

                bOneFound = False
                If (Me.SCList IsNot Nothing AndAlso Me.SCList.Count > 0) Then
                    For Each sc As clsSpeakerClientInfo In Me.SCList
                        If (sc IsNot Nothing) Then
                            If (bOneFound = False) Then
                                html.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                html.Append(Global_Utils.SCString(sc))
                                html.Append("</font>")
                                '//Do not add a <br> if this is the only instance.
                                bOneFound = True
                            Else
                                ' The 57 non-breaking spaces indent each later client below the
                                ' first.
                                html.Append("<br>" & vbCrLf & Web_UI_Util.AddNBSP(57))
                                html.Append(Web_UI_Util.HTML_Font("", "", "event_Txt_Selection"))
                                html.Append(Global_Utils.SCString(sc))
                                html.Append("</font>")
                            End If
                        End If
                    Next
                End If

            Else
                ' In this branch an undefined event matches no case and produces an empty string.
                Select Case Me.AudioEvent
                    Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                        html.Append("Mute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                        html.Append("Unmute the audio on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                        html.Append("Pause the audio output on all speaker clients." & vbCrLf)
                    Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                        html.Append("Resume the audio output on all speaker clients." & vbCrLf)
                End Select
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Change Audio Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            html.Append("Exception in (Change Audio Action)/Format UI: " & ex.Message)
        End Try

        Return html.ToString
    End Function

    ''' <summary>
    ''' Raw integer view of the event. The setter casts without checking and leaves
    ''' mvarAudioEventSet as it is; for example, 7 is stored and ActionConfigured then returns
    ''' False.
    ''' </summary>
    Property audio_value() As Int32
        Get
            Return CInt(Me.mvarAudioEvent)
        End Get
        Set(value As Int32)
            Me.mvarAudioEvent = CType(value, CHANGE_AUDIO_EVENT)
        End Set
    End Property

    Friend Property AudioEvent As CHANGE_AUDIO_EVENT
        Get
            Return Me.mvarAudioEvent
        End Get
        Set(value As CHANGE_AUDIO_EVENT)
            ' Undefined values are rejected: the previous event stays and only the set flag is
            ' cleared.
            If (System.Enum.IsDefined(GetType(CHANGE_AUDIO_EVENT), value)) Then
                Me.mvarAudioEvent = value
                mvarAudioEventSet = True
            Else
                Me.mvarAudioEventSet = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Executes the action. The destination is the SCString forms of the non-null clients joined by
    ''' commas, so clients a and b give SCString(a) &amp; "," &amp; SCString(b); an empty or Nothing
    ''' list sends "*:*" instead. An undefined event matches no case and still returns True, while
    ''' any exception is logged with the event name and returns False.
    ''' </summary>
    Function Handle() As Boolean
        Try

            '// Audio destination
            Dim dest As String = ""
            Dim found As Boolean = False

            If (Me.SCList IsNot Nothing AndAlso Me.SCList.Count > 0) Then
                For Each sc As clsSpeakerClientInfo In Me.SCList
                    If (sc IsNot Nothing) Then
                        If (found = False) Then
                            dest = Global_Utils.SCString(sc)
                            found = True
                        Else
                            dest &= "," & Global_Utils.SCString(sc)
                        End If
                    End If
                Next
            Else
                '// System
                dest = "*:*"
            End If

            Select Case Me.AudioEvent
                Case CHANGE_AUDIO_EVENT.MUTE_AUDIO
                    gSpeech.MuteAudio(dest)

                Case CHANGE_AUDIO_EVENT.UNMUTE_AUDIO
                    gSpeech.UnMuteAudio(dest)

                Case CHANGE_AUDIO_EVENT.PAUSE_AUDIO
                    gSpeech.PauseAudio(dest)

                Case CHANGE_AUDIO_EVENT.RESUME_AUDIO
                    gSpeech.UnPauseAudio(dest)

            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception with audio action (" & Me.Action_Type.ToString & ") type (" & AudioEvent.ToString & ") in " & Global_Utils.EventName(Me.evRef) & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Appends the client as given, without checking for Nothing or for duplicates.
    ''' </summary>
    Friend Sub AddDestination(sClient As clsSpeakerClientInfo)
        Try

            ' SCList is created on first use.
            If SCList Is Nothing Then SCList = New List(Of clsSpeakerClientInfo)
            SCList.Add(sClient)

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub AddDestination(ByVal sDest As String)
        Dim lDest As List(Of String)
        Dim oSCL As List(Of clsSpeakerClientInfo)
        Dim oSC As clsSpeakerClientInfo
        Dim delParts As String()
        Dim parts As String()
        Dim sDestination As String


        If (Not String.IsNullOrEmpty(sDest) AndAlso Not String.IsNullOrEmpty(sDest.Trim)) Then
            lDest = New List(Of String)
            If (sDest.Contains(",")) Then
                delParts = Split(sDest, ",")
                If (delParts Is Nothing) Then Exit Sub
                For Each s As String In delParts
                    If (s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.Trim)) Then lDest.Add(s)
                Next
            Else
                lDest.Add(sDest)
            End If

            If (lDest IsNot Nothing AndAlso lDest.Count >= 1) Then
                If (Me.SCList Is Nothing) Then Me.SCList = New List(Of clsSpeakerClientInfo)
                For Each sDestination In lDest
                    If (sDestination IsNot Nothing AndAlso Not String.IsNullOrEmpty(sDestination.Trim)) Then
                        '//Check for host: (speaker client)
                        If (sDestination.Contains(":")) Then
                            parts = Split(sDestination, ":")
                            If (parts.Length < 2) Then Exit Sub
                            oSC = New clsSpeakerClientInfo
                            ' Host and instance are trimmed individually, so " den : 2" still
                            ' yields host "den" and instance "2".
                            oSC.Host = parts(0).Trim
                            oSC.Instance = parts(1).Trim
                            If (parts.Length > 2 AndAlso parts(2).Trim.ToLower = "hst") Then oSC.HSTouch = True
                            Me.SCList.Add(oSC)
                        Else
                            'Assume this is host level and default to all
                            oSC = New clsSpeakerClientInfo
                            oSC.Host = sDestination.Trim
                            oSC.Instance = "*"
                            Me.SCList.Add(oSC)
                        End If
                    End If
                Next
            End If
        End If

    End Sub

End Class
End Namespace
